<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingRoleDel.aspx.vb" Inherits="mailing.SettingRoleDel" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Delete role</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="5" SubTagId="53" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Delete the role <%= strRoleName %></h1>
  <p>Move its users to the role <asp:DropDownList id="DdRole" runat="server" /> <asp:Button id="RemoveRole" runat="server" Text="Delete role" /></p>
  <p><a href="SettingRole.aspx">Back to the roles</a></p>
</div>
</form>
</body>
</html>
