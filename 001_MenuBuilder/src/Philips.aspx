<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.Philips" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Philips look</title></head>
<body>
<form runat="server">
<h3>Philips look</h3>
<bellevia:UltimateMenu id="umPH" runat="server" MenuSource="Philips.xml" />
</form>
</body>
</html>
