<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.Overlay" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Overlay</title></head>
<body>
<form runat="server">
<h3>Overlay</h3>
<bellevia:UltimateMenu id="umOL" runat="server" MenuSource="Overlay.xml" />
<p><asp:DropDownList id="ddl" runat="server" /></p>
<p>The submenus open over the select box.</p>
</form>
</body>
</html>
