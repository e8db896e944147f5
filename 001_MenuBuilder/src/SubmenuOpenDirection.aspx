<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.SubmenuOpenDirection" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Submenu open direction</title></head>
<body>
<form runat="server">
<h3>Submenu open direction</h3>
<div style="padding:150px">
<bellevia:UltimateMenu id="umAV" runat="server" MenuSource="SubmenuOpenDirection.xml" />
</div>
<p>Submenus open up or down, and left or right.</p>
</form>
</body>
</html>
