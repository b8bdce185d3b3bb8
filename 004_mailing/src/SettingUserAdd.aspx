<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingUserAdd.aspx.vb" Inherits="mailing.SettingUserAdd" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Add user</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="54" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Add a user</h1>
  <p><asp:Button id="UserAdd2" runat="server" Text="Add" /></p>
  <table class="Form">
    <tr><td>User name</td><td><asp:TextBox id="TxtUserName" runat="server" CssClass="inputz" /> <asp:Label id="ErrName" runat="server" CssClass="DesErr" /></td></tr>
    <tr><td>Password</td><td><asp:TextBox id="TxtPassword" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>First name</td><td><asp:TextBox id="TxtFirstName" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>Last name</td><td><asp:TextBox id="TxtLastName" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>Company</td><td><asp:TextBox id="TxtCompany" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>From name</td><td><asp:TextBox id="TxtFromName" runat="server" CssClass="inputz" /></td></tr>
    <tr><td>From email</td><td><asp:TextBox id="TxtFromEmail" runat="server" CssClass="inputz" /> <asp:Label id="ErrEmail" runat="server" CssClass="DesErr" /></td></tr>
    <tr><td>Default URL</td><td><asp:TextBox id="TxtDefaultUrl" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>Tracking</td><td><asp:CheckBox id="CkClickTracking" runat="server" Text="click tracking" /> <asp:CheckBox id="CkOpenDetection" runat="server" Text="open detection" /></td></tr>
    <tr><td>Role</td><td><asp:DropDownList id="DdRole" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="UserAdd" runat="server" Text="Add" /></td></tr>
  </table>
</div>
</form>
</body>
</html>
