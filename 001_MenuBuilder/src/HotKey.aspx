<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.HotKey" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Hot keys</title></head>
<body>
<form runat="server">
<h3>Hot keys</h3>
<bellevia:UltimateMenu id="umHK" runat="server" MenuSource="HotKey.xml" />
<p>Press the key shown in brackets (or F1) to run its item without the mouse.</p>
<span id="lblPostBackValue" runat="server"></span>
</form>
</body>
</html>
