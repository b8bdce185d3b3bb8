<%@ Page Language="vb" AutoEventWireup="false" Codebehind="login.aspx.vb" Inherits="mailing.login" %>
<html>
<head><title>Sign in</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<div class="Login">
  <h1>Sign in</h1>
  <table class="Form">
    <tr><td>User name</td><td><asp:TextBox id="txtUser" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>Password</td><td><asp:TextBox id="txtPass" runat="server" CssClass="inputz" TextMode="Password" /></td></tr>
    <tr><td></td><td><asp:Button id="Button1" runat="server" Text="Sign in" /></td></tr>
  </table>
  <asp:Label id="Label1" runat="server" CssClass="DesErr" />
</div>
</form>
</body>
</html>
