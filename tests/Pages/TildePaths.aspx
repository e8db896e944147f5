<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Paths from the application root</title></head>
<body>
<form runat="server">
<bellevia:UltimateMenu id="umTP" runat="server" MenuSource="TabView.xml" ScriptPath="~/Scripts" ImagePath="~/Images/UltimateMenu" CssFile="~/BelleviaMenuStyles.css" />
</form>
</body>
</html>
