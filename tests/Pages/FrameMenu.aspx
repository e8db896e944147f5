<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Menu</title></head>
<body>
<form runat="server">
<div style="padding-left:100px">
<bellevia:UltimateMenu id="umFM" runat="server" MenuSource="FrameMenu.xml" />
</div>
</form>
</body>
</html>
