<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportClickDetail.aspx.vb" Inherits="mailing.ReportClickDetail" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>clicks of one link</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="41"/>
<div class="Content">
<h1>clicks of one link</h1>
<asp:DataGrid id="dgClick" runat="server" CssClass="Grid" AutoGenerateColumns="False"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <Columns>
    <asp:BoundColumn DataField="EmailAddress" HeaderText="email"></asp:BoundColumn>
    <asp:BoundColumn DataField="ClickTime" HeaderText="time"></asp:BoundColumn>
  </Columns>
</asp:DataGrid>
</div>
</form>
</body>
</html>
