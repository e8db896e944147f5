<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MouseOver" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Mouse over</title></head>
<body>
<form runat="server">
<h3>Mouse over</h3>
<bellevia:UltimateMenu id="umMO" runat="server" MenuSource="MouseOver.xml" />
<p>Submenus open as the mouse passes over their items; a click posts the item back.</p>
<span id="lblPostBackValue" runat="server"></span>
</form>
</body>
</html>
