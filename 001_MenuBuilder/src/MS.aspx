<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MS" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>MS look</title></head>
<body>
<form runat="server">
<h3>MS look</h3>
<bellevia:UltimateMenu id="umMS" runat="server" MenuSource="MS.xml" />
</form>
</body>
</html>
