<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Tab view</title></head>
<body>
<form runat="server">
<bellevia:UltimateMenu id="umTV" runat="server" MenuSource="TabView.xml" />
<p id="content">Page content.</p>
</form>
</body>
</html>
