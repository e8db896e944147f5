<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.ShadowImages" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Shadow images</title></head>
<body>
<form runat="server">
<h3>Shadow images</h3>
<bellevia:UltimateMenu id="umSI" runat="server" MenuSource="ShadowImages.xml" />
<p>Image items change their image under the mouse.</p>
</form>
</body>
</html>
