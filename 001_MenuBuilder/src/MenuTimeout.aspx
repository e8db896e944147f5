<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MenuTimeout" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Menu timeout</title></head>
<body>
<form runat="server">
<h3>Menu timeout</h3>
<bellevia:UltimateMenu id="umMT" runat="server" MenuSource="MenuTimeout.xml" />
<p>HideTimeout (ms): <asp:TextBox id="txtHideTimeout" runat="server" Text="1000" />
ShowTimeout (ms): <asp:TextBox id="txtShowTimeout" runat="server" Text="100" />
<asp:Button id="btnUpdateTimeout" runat="server" Text="Apply" /></p>
</form>
</body>
</html>
