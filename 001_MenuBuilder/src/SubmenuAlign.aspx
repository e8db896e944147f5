<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.SubmenuAlign" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Submenu alignment</title></head>
<body>
<form runat="server">
<h3>Submenu alignment</h3>
<div style="padding-left:150px">
<bellevia:UltimateMenu id="umAV" runat="server" MenuSource="SubmenuAlign.xml" />
</div>
<p>Submenus align left, centre or right under their items, and top, middle or bottom beside them.</p>
</form>
</body>
</html>
