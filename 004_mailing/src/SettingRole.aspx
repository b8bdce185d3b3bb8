<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingRole.aspx.vb" Inherits="mailing.SettingRole" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Roles</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="53" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Roles</h1>
  <asp:DataGrid id="RoleTable" runat="server" AutoGenerateColumns="False" CssClass="Grid" HeaderStyle-CssClass="GridHead">
    <Columns>
      <asp:BoundColumn DataField="RoleName" HeaderText="Role" />
      <asp:HyperLinkColumn Text="permissions" DataNavigateUrlField="RoleId" DataNavigateUrlFormatString="SettingRoleAction.aspx?id={0}" />
      <asp:HyperLinkColumn Text="delete" DataNavigateUrlField="RoleId" DataNavigateUrlFormatString="SettingRoleDel.aspx?id={0}" />
    </Columns>
  </asp:DataGrid>
  <p>New role: <asp:TextBox id="TxtNew" runat="server" CssClass="inputz" /> <asp:Button id="AddNewRole" runat="server" Text="Add" /> <asp:Label id="ErrMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
