<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.Lufthansa" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Lufthansa look</title></head>
<body>
<form runat="server">
<h3>Lufthansa look</h3>
<bellevia:UltimateMenu id="umLU" runat="server" MenuSource="Lufthansa.xml" />
<p><asp:Label id="lblSelection" runat="server" /></p>
</form>
</body>
</html>
