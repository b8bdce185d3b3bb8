<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberEdit.aspx.vb" Inherits="mailing.MemberEdit" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>edit a subscriber</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="2" SubTagId="21"/>
<div class="Content">
  <h1>edit a subscriber</h1>
  <p><asp:Button id="MemberUpdate" runat="server" Text="save" /></p>
  <table class="Form">
    <tr><td>e-mail address</td><td><asp:TextBox id="TxtEmail" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>first name</td><td><asp:TextBox id="TxtFirstName" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>last name</td><td><asp:TextBox id="TxtLastName" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>sex</td><td><asp:RadioButton id="IsFemale" runat="server" GroupName="Sex" Text="female" />
      <asp:RadioButton id="IsMale" runat="server" GroupName="Sex" Text="male" />
      <asp:RadioButton id="isUnknown" runat="server" GroupName="Sex" Text="unknown" /></td></tr>
    <tr><td>company</td><td><asp:TextBox id="TxtCompany" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>address</td><td><asp:TextBox id="TxtAddress" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>post code</td><td><asp:TextBox id="TxtPostCode" runat="server" CssClass="inputz" Columns="10" /></td></tr>
    <tr><td>city</td><td><asp:TextBox id="TxtCity" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>country</td><td><asp:TextBox id="TxtCountry" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>other info 1</td><td><asp:TextBox id="TxtOtherInfo1" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>other info 2</td><td><asp:TextBox id="TxtOtherInfo2" runat="server" CssClass="inputz" Columns="40" /></td></tr>
  </table>
  <p><asp:Button id="MemberUpdate2" runat="server" Text="save" /></p>
  <h1>lists</h1>
  <asp:DataGrid id="DgExists" runat="server" CssClass="Grid" AutoGenerateColumns="False">
    <HeaderStyle CssClass="GridHead"></HeaderStyle>
    <Columns>
      <asp:BoundColumn DataField="GroupName" HeaderText="list"></asp:BoundColumn>
      <asp:BoundColumn DataField="isHtml" HeaderText="html"></asp:BoundColumn>
      <asp:BoundColumn DataField="CategoryId" HeaderText="category"></asp:BoundColumn>
      <asp:TemplateColumn>
        <ItemTemplate><a href="MemberGroupDel.aspx?e=<%# EncryptEmailId %>&g=<%# DataBinder.Eval(Container.DataItem, "GroupGuid") %>" onclick="return confirm('Remove this address from the list?');">remove from list</a></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table class="Form">
    <tr><td>add to the list</td><td><asp:DropDownList id="DdAvailable" runat="server" />
      <asp:CheckBox id="BolisHtml" runat="server" Checked="True" Text="html" />
      category id <asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" />
      <asp:Button id="AddNew" runat="server" Text="add" /></td></tr>
  </table>
  <p><asp:Label id="LbErr" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
