<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportClick.aspx.vb" Inherits="mailing.ReportClick" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>clicks</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="41"/>
<div class="Content">
<h1>clicks</h1>
<p>newsletter: <asp:Label id="CamName" runat="server"/></p>
<asp:DataGrid id="dgSentLog" runat="server" CssClass="Grid" AutoGenerateColumns="False"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <Columns>
    <asp:BoundColumn DataField="FullUrl" HeaderText="link"></asp:BoundColumn>
    <asp:HyperLinkColumn HeaderText="clicks" DataTextField="ClickTime" DataNavigateUrlField="LinkGuid" DataNavigateUrlFormatString="ReportClickDetail.aspx?id={0}"></asp:HyperLinkColumn>
  </Columns>
</asp:DataGrid>
</div>
</form>
</body>
</html>
