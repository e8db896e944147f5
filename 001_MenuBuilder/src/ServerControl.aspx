<%@ Page Language="C#" AutoEventWireup="false" Inherits="MenuBuilder.ServerControl" %>
<%@ Register TagPrefix="bellevia" Namespace="Bellevia.WebControls" Assembly="Bellevia.WebControls" %>
<html>
<head><title>Server controls</title></head>
<body>
<form runat="server">
<h3>Server controls</h3>
<bellevia:UltimateMenu id="umSC" runat="server" MenuSource="ServerControl.xml">
<asp:CheckBox id="cbMath" runat="server" Text="Math" AutoPostBack="True" OnCheckedChanged="CheckSelection" />
<asp:CheckBox id="cbScience" runat="server" Text="Science" AutoPostBack="True" OnCheckedChanged="CheckSelection" />
<asp:CheckBox id="cbOptional" runat="server" Text="Optional:" AutoPostBack="True" OnCheckedChanged="CheckSelection" />
<asp:TextBox id="txtOptional" runat="server" Text="Art" AutoPostBack="True" OnTextChanged="GetOptionalCourse" />
</bellevia:UltimateMenu>
<p>The courses submenu holds server controls.</p>
<asp:Label id="lblSelection" runat="server" />
</form>
</body>
</html>
