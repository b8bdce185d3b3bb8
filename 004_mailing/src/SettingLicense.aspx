<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Setting_license.aspx.vb" Inherits="mailing.SettingLicense" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>License</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="55" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>License</h1>
  <table class="Form">
    <tr><td>Product key</td><td><asp:Label id="LbKey" runat="server" /></td></tr>
    <tr><td>Edition</td><td><asp:Label id="LbEdition" runat="server" /></td></tr>
    <tr><td>Limits</td><td><asp:Label id="LbLimitation" runat="server" /></td></tr>
    <tr><td>New product key</td><td><asp:TextBox id="TxtKey" runat="server" CssClass="inputz" Columns="40" /> <asp:Button id="ButUpgrade" runat="server" Text="Upgrade" /></td></tr>
  </table>
  <asp:Label id="ErrMsg" runat="server" CssClass="DesErr" />
</div>
</form>
</body>
</html>
