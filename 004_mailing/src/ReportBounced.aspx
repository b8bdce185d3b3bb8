<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportBounced.aspx.vb" Inherits="mailing.ReportBounced" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>bounced report</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="43"/>
<div class="Content">
<h1>bounced report</h1>
<p>list <asp:DropDownList id="DdList" runat="server"/> <asp:Button id="Search" runat="server" Text="view report"/></p>
<table class="Grid">
  <tr id="trReport" runat="server"><td>bounced emails in <asp:Label id="LbListName" runat="server"/></td><td><asp:LinkButton id="LbBounced" runat="server"/></td></tr>
</table>
<p><asp:Label id="LbInfo" runat="server"/></p>
<asp:DataGrid id="dgDetail" runat="server" CssClass="Grid" AutoGenerateColumns="False" >
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <Columns>
    <asp:BoundColumn DataField="EmailAddress" HeaderText="email"></asp:BoundColumn>
  </Columns>
</asp:DataGrid>
</div>
</form>
</body>
</html>
