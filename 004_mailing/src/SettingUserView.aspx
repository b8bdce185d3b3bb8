<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingUserView.aspx.vb" Inherits="mailing.SettingUserView" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Users</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="54" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Users</h1>
  <p><a href="SettingUserAdd.aspx">Add a user</a></p>
  <asp:DataGrid id="UserList" runat="server" AutoGenerateColumns="False" CssClass="Grid" HeaderStyle-CssClass="GridHead">
    <Columns>
      <asp:BoundColumn DataField="UserName" HeaderText="User name" />
      <asp:BoundColumn DataField="FirstName" HeaderText="First name" />
      <asp:BoundColumn DataField="LastName" HeaderText="Last name" />
      <asp:BoundColumn DataField="Company" HeaderText="Company" />
      <asp:BoundColumn DataField="FromEmail" HeaderText="From email" />
      <asp:BoundColumn DataField="RoleName" HeaderText="Role" />
      <asp:HyperLinkColumn Text="edit" DataNavigateUrlField="UserId" DataNavigateUrlFormatString="SettingProfile.aspx?uid={0}" />
      <asp:TemplateColumn><ItemTemplate><a href="SettingUserDel.aspx?uid=<%# DataBinder.Eval(Container.DataItem, "UserId") %>" onclick="return confirm('Delete this user?');">delete</a></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
