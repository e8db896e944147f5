<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.OpenOnClick" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Open on click</title></head>
<body>
<form runat="server">
<h3>Open on click</h3>
<bellevia:UltimateMenu id="umOC" runat="server" MenuSource="OpenOnClick.xml" />
<p>Click a top item to open the menu; click again to close it.</p>
</form>
</body>
</html>
