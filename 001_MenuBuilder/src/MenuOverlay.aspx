<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MenuOverlay" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Menu overlay</title></head>
<body>
<form runat="server">
<h3>Menu overlay</h3>
<bellevia:UltimateMenu id="umMO" runat="server" MenuSource="MenuOverlay.xml" />
<p><asp:DropDownList id="ddl" runat="server" AutoPostBack="True" />
<select><option>A select box under the submenus</option></select></p>
<p>With MenuOverlay on, each open submenu has a frame beneath it that covers select boxes.</p>
</form>
</body>
</html>
