<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListView.aspx.vb" Inherits="mailing.ListView" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>lists</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="11"/>
<div class="Content">
  <h1>recipient lists</h1>
  <asp:DataGrid id="TableList" runat="server" CssClass="Grid" AutoGenerateColumns="False"
    AllowSorting="True" OnSortCommand="SortOrder" AllowPaging="True" PageSize="20" OnPageIndexChanged="PageChange">
    <HeaderStyle CssClass="GridHead"></HeaderStyle>
    <PagerStyle Mode="NumericPages"></PagerStyle>
    <Columns>
      <asp:BoundColumn DataField="GroupName" SortExpression="GroupName" HeaderText="list name"></asp:BoundColumn>
      <asp:BoundColumn DataField="GroupDescription" HeaderText="description"></asp:BoundColumn>
      <asp:BoundColumn DataField="OwnerName" SortExpression="OwnerName" HeaderText="owner"></asp:BoundColumn>
      <asp:BoundColumn DataField="DoubleOptin" SortExpression="DoubleOptin" HeaderText="double opt-in"></asp:BoundColumn>
      <asp:BoundColumn DataField="EmailNr" SortExpression="EmailNr" HeaderText="subscribers"></asp:BoundColumn>
      <asp:HyperLinkColumn Text="members" DataNavigateUrlField="GroupGUID" DataNavigateUrlFormatString="MemberSearch.aspx?g={0}&s=EmailAddress&p=1&k=&c="></asp:HyperLinkColumn>
      <asp:HyperLinkColumn Text="edit" DataNavigateUrlField="GroupGUID" DataNavigateUrlFormatString="ListEdit.aspx?id={0}"></asp:HyperLinkColumn>
      <asp:HyperLinkColumn Text="import" DataNavigateUrlField="GroupGUID" DataNavigateUrlFormatString="ListImportCsv.aspx?id={0}"></asp:HyperLinkColumn>
    </Columns>
  </asp:DataGrid>
  <p><a href="ListAdd.aspx">add a list</a></p>
</div>
</form>
</body>
</html>
