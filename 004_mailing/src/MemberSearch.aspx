<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberSearch.aspx.vb" Inherits="mailing.MemberSearch" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>search subscribers</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="2" SubTagId="21"/>
<div class="Content">
  <h1>search subscribers</h1>
  <table class="Form">
    <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server" AutoPostBack="True" /></td>
        <td>category</td><td><asp:DropDownList id="DdCategory" runat="server" /></td></tr>
    <tr><td>search by</td><td><asp:DropDownList id="DdSearchBy" runat="server" /></td>
        <td>keyword</td><td><asp:TextBox id="TxtKeyword" runat="server" CssClass="inputz" Columns="25" />
        <asp:Button id="Search" runat="server" Text="search" /></td></tr>
  </table>
  <asp:DataGrid id="TableList" runat="server" CssClass="Grid" AutoGenerateColumns="False">
    <HeaderStyle CssClass="GridHead"></HeaderStyle>
    <Columns>
      <asp:BoundColumn DataField="EmailAddress" HeaderText="e-mail address"></asp:BoundColumn>
      <asp:TemplateColumn HeaderText="name">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "FirstName") %> <%# DataBinder.Eval(Container.DataItem, "LastName") %></ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="CategoryId" HeaderText="category"></asp:BoundColumn>
      <asp:TemplateColumn>
        <ItemTemplate><a href="MemberEdit.aspx?id=<%# Encrypt(DataBinder.Eval(Container.DataItem, "EmailId")) %>">edit</a></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn>
        <ItemTemplate><a href="MemberRemove.aspx?id=<%# Encrypt(DataBinder.Eval(Container.DataItem, "EmailId")) %><%# QueryString %>" onclick="return confirm('Remove this address from the list?');">remove</a></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p><asp:Label id="Pager" runat="server" /></p>
  <p><a href="MemberAdd.aspx">add a subscriber</a></p>
</div>
</form>
</body>
</html>
