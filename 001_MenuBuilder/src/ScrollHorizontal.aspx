<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.ScrollHorizontal" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Horizontal scrolling</title></head>
<body>
<form runat="server">
<h3>Horizontal scrolling</h3>
<bellevia:UltimateMenu id="umSH" runat="server" MenuSource="ScrollHorizontal.xml" />
<p>Rest the mouse on an arrow to scroll the submenu.</p>
</form>
</body>
</html>
