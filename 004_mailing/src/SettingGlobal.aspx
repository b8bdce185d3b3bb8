<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingGlobal.aspx.vb" Inherits="mailing.SettingGlobal" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Global settings</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="52" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Global settings</h1>
  <p><asp:Button id="update2" runat="server" Text="Update" /></p>
  <asp:Label id="ErrDes" runat="server" CssClass="DesErr" /><asp:Label id="UpdateStatus" runat="server" CssClass="Status" />
  <table class="Form">
    <tr><td colspan="2"><b>Sending (SMTP)</b></td></tr>
    <tr><td>SMTP server</td><td><asp:TextBox id="TxtSmtpServer" runat="server" CssClass="inputz" /></td></tr>
    <tr id="TrUserName" runat="server"><td>SMTP user</td><td><asp:TextBox id="TxtSmtpUser" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>SMTP password</td><td><asp:TextBox id="TxtSmtpPass" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>Application URL</td><td><asp:TextBox id="TxtApplicationUrl" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkMultiThreads" runat="server" Text="send with several threads" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkDirectSend" runat="server" Text="direct sending (to each domain's mail server)" /></td></tr>
    <tr><td colspan="2"><b>Returned mail</b></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkAutoBounced" runat="server" Text="handle bounced mail automatically" AutoPostBack="True" /></td></tr>
    <asp:PlaceHolder id="PHBounce" runat="server">
    <tr><td>Catch-all domain</td><td><asp:TextBox id="TxtCatchAll" runat="server" CssClass="inputz" /> (e.g. @example.com)</td></tr>
    <tr><td>Soft returns before removal</td><td><asp:TextBox id="TxtSoftReturn" runat="server" CssClass="inputz" Columns="4" /></td></tr>
    <tr><td>POP3 server</td><td><asp:TextBox id="TxtPopServer" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>POP3 user</td><td><asp:TextBox id="TxtPopUser" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>POP3 password</td><td><asp:TextBox id="TxtPopPass" runat="server" CssClass="inputz" /></td></tr>
    </asp:PlaceHolder>
    <tr><td></td><td><asp:Button id="Update1" runat="server" Text="Update" /></td></tr>
  </table>
</div>
</form>
</body>
</html>
