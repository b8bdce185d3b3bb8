<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberAdd.aspx.vb" Inherits="mailing.MemberAdd" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>add a subscriber</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="2" SubTagId="22"/>
<div class="Content">
  <h1>add a subscriber</h1>
  <p><asp:Button id="MemberAdd" runat="server" Text="add" /></p>
  <p><asp:Label id="ErrDes" runat="server" CssClass="DesErr" /></p>
  <table class="Form">
    <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server" /></td></tr>
    <tr><td>e-mail address</td><td><asp:TextBox id="TxtEmail" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>first name</td><td><asp:TextBox id="TxtFirstName" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>last name</td><td><asp:TextBox id="TxtLastName" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>sex</td><td><asp:RadioButton id="IsFemale" runat="server" GroupName="Sex" Text="female" />
      <asp:RadioButton id="IsMale" runat="server" GroupName="Sex" Text="male" />
      <asp:RadioButton id="isUnknown" runat="server" GroupName="Sex" Text="unknown" Checked="True" /></td></tr>
    <tr><td>company</td><td><asp:TextBox id="TxtCompany" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>address</td><td><asp:TextBox id="TxtAddress" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>post code</td><td><asp:TextBox id="TxtPostCode" runat="server" CssClass="inputz" Columns="10" /></td></tr>
    <tr><td>city</td><td><asp:TextBox id="TxtCity" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>country</td><td><asp:TextBox id="TxtCountry" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>other info 1</td><td><asp:TextBox id="TxtOtherInfo1" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>other info 2</td><td><asp:TextBox id="TxtOtherInfo2" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="BolisHtml" runat="server" Checked="True" Text="receives html mail" /></td></tr>
    <tr><td>category id</td><td><asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" /> (optional, a number &gt;= 1)</td></tr>
  </table>
  <p><asp:Button id="MemberAdd2" runat="server" Text="add" /></p>
</div>
</form>
</body>
</html>
