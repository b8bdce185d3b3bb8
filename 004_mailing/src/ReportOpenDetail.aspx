<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportOpenDetail.aspx.vb" Inherits="mailing.ReportOpenDetail" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>opens of one day</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="41"/>
<div class="Content">
<h1>opens of one day</h1>
<p><asp:Label id="ErrMsg" runat="server" CssClass="DesErr"/></p>
<asp:DataGrid id="dgOpen" runat="server" CssClass="Grid" AutoGenerateColumns="False"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <Columns>
    <asp:BoundColumn DataField="EmailAddress" HeaderText="email"></asp:BoundColumn>
    <asp:BoundColumn DataField="OpenTime" HeaderText="time"></asp:BoundColumn>
    <asp:BoundColumn DataField="OpenIp" HeaderText="ip"></asp:BoundColumn>
  </Columns>
</asp:DataGrid>
</div>
</form>
</body>
</html>
