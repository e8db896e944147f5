<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.DefaultError" %>
<html>
<head><title>Error</title></head>
<body>
<form runat="server">
<asp:Image id="imgBellevia" runat="server" ImageUrl="Images/Bellevia.gif" AlternateText="Bellevia" />
<asp:Label id="lblError" runat="server">The page you asked for could not be shown.</asp:Label>
</form>
</body>
</html>
