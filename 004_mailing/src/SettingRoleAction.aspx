<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingRoleAction.aspx.vb" Inherits="mailing.SettingRoleAction" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Role permissions</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="53" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Permissions of the role <%= strRoleName %></h1>
  <asp:Label id="Label1" runat="server" CssClass="DesErr" />
  <table class="Form">
    <tr><td>Allowed</td><td></td><td>Not allowed</td></tr>
    <tr>
      <td><asp:ListBox id="Assigned" runat="server" SelectionMode="Multiple" Rows="16" /></td>
      <td><asp:Button id="Button2" runat="server" Text="&lt;&lt; allow" /><br><br><asp:Button id="Button1" runat="server" Text="deny &gt;&gt;" /></td>
      <td><asp:ListBox id="Available" runat="server" SelectionMode="Multiple" Rows="16" /></td>
    </tr>
  </table>
  <p><a href="SettingRole.aspx">Back to the roles</a></p>
</div>
</form>
</body>
</html>
