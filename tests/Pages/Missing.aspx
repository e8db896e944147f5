<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Missing files</title></head>
<body>
<form runat="server">
<bellevia:UltimateMenu id="umNoFile" runat="server" MenuSource="NoSuchMenu.xml" />
<bellevia:UltimateMenu id="umNoScript" runat="server" MenuSource="Rules.xml" ScriptPath="~/NoScripts" />
<bellevia:UltimateMenu id="umNoCss" runat="server" MenuSource="Rules.xml" CssFile="~/NoSuchStyles.css" />
</form>
</body>
</html>
