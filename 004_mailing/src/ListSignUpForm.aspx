<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListSignUpForm.aspx.vb" Inherits="mailing.ListSignUpForm" validateRequest="false" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>sign-up form</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="15"/>
<div class="Content">
  <h1>sign-up form</h1>
  <p>Make the HTML of a form for your web site; visitors who fill it in are added to the list.</p>
  <table class="Form">
    <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server" /></td></tr>
    <tr><td>fields besides the e-mail address<br>(hold Ctrl to choose several)</td><td><asp:ListBox id="Fields" runat="server" SelectionMode="Multiple" Rows="9" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkReplace" runat="server" Text="update the details of a visitor who is already in the list" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkSubCategory" runat="server" AutoPostBack="True" Text="put sign-ups in a category" /></td></tr>
    <tr id="TrCategory" runat="server"><td>category id</td><td><asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" /></td></tr>
    <tr><td></td><td><asp:Button id="generate" runat="server" Text="generate" /></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
  <p>Copy this HTML into your web page:<br>
  <asp:TextBox id="TxtCode" runat="server" CssClass="inputz" TextMode="MultiLine" Rows="16" Columns="90" /></p>
</div>
</form>
</body>
</html>
