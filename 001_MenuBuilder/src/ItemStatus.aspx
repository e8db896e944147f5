<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.ItemStatus" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Item status</title></head>
<body>
<form runat="server">
<h3>Item status</h3>
<bellevia:UltimateMenu id="umIS" runat="server" MenuSource="ItemStatus.xml" />
<p>Each item shows its own text in the status bar while the mouse is over it.</p>
</form>
</body>
</html>
