<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.RoundImages" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Round images</title></head>
<body>
<form runat="server">
<h3>Round images</h3>
<bellevia:UltimateMenu id="umRI" runat="server" MenuSource="RoundImages.xml" />
<p>Image items change their image under the mouse.</p>
</form>
</body>
</html>
