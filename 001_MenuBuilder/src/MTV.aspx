<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.MTV" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>MTV look</title></head>
<body>
<form runat="server">
<h3>MTV look</h3>
<bellevia:UltimateMenu id="umMT" runat="server" MenuSource="MTV.xml" />
</form>
</body>
</html>
