<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MultiColor" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Multi colour</title></head>
<body>
<form runat="server">
<h3>Multi colour</h3>
<bellevia:UltimateMenu id="umMC" runat="server" MenuSource="MultiColor.xml" />
<p>Each group and item can have its own classes.</p>
</form>
</body>
</html>
