<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuTests.SessionUserPage" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Rules</title></head>
<body>
<form runat="server">
<bellevia:UltimateMenu id="umAll" runat="server" MenuSource="Rules.xml" />
<bellevia:UltimateMenu id="umAlice" runat="server" MenuSource="Rules.xml" CurrentUser="alice" />
<bellevia:UltimateMenu id="umSession" runat="server" MenuSource="Rules.xml" CurrentUserSessionVar="User" />
<bellevia:UltimateMenu id="umBase" runat="server" MenuSource="Rules.xml" BaseURL="http://example.com/docs" />
</form>
</body>
</html>
