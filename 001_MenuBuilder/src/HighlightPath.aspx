<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.HighlightPath" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Highlight path</title></head>
<body>
<form runat="server">
<h3>Highlight path</h3>
<bellevia:UltimateMenu id="umHP" runat="server" MenuSource="HighlightPath.xml" />
<p>The item of the current page and the items on its path stand out.</p>
<span id="lblPostBackValue" runat="server"></span>
</form>
</body>
</html>
