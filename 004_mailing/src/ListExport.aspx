<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListExport.aspx.vb" Inherits="mailing.ListExport" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>export subscribers</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="14"/>
<div class="Content">
  <h1>export subscribers</h1>
  <table class="Form">
    <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server" /></td></tr>
    <tr><td>members</td><td>
      <asp:CheckBox id="NormalUser" runat="server" Checked="True" Text="subscribed" /><br>
      <asp:CheckBox id="UnSub" runat="server" Text="unsubscribed" /><br>
      <asp:CheckBox id="Bounced" runat="server" Text="bounced" /><br>
      <asp:CheckBox id="BadEmail" runat="server" Text="bad e-mail address" /></td></tr>
    <tr><td></td><td><asp:Button id="generate" runat="server" Text="export to Excel" /></td></tr>
  </table>
  <p><asp:Label id="ErrDes" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
