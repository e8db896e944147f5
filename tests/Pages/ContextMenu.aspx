<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Context menu</title></head>
<body>
<form runat="server">
<div id="area" style="width:300px;height:200px;border:1px solid #999">Right-click here.</div>
<div id="outside" style="width:300px;height:100px">Not here.</div>
<bellevia:UltimateMenu id="umCM" runat="server" MenuSource="ContextMenu.xml" />
</form>
</body>
</html>
