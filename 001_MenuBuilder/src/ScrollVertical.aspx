<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.ScrollVertical" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Vertical scrolling</title></head>
<body>
<form runat="server">
<h3>Vertical scrolling</h3>
<bellevia:UltimateMenu id="umSV" runat="server" MenuSource="ScrollVertical.xml" />
<p>Rest the mouse on an arrow to scroll the submenu.</p>
</form>
</body>
</html>
