<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterView.aspx.vb" Inherits="mailing.NewsletterView" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>newsletters</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="31"/>
<div class="Content">
<h1>newsletters</h1>
<asp:DataGrid id="NewsletterList" runat="server" CssClass="Grid" AutoGenerateColumns="False" AllowPaging="True" PageSize="20"
  OnPageIndexChanged="PageChange"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <PagerStyle Mode="NumericPages"></PagerStyle>
  <Columns>
    <asp:BoundColumn DataField="CamName" HeaderText="newsletter"></asp:BoundColumn>
    <asp:BoundColumn DataField="GroupName" HeaderText="list"></asp:BoundColumn>
    <asp:BoundColumn DataField="DateAdd" HeaderText="created" DataFormatString="{0:yyyy/MM/dd HH:mm}"></asp:BoundColumn>
    <asp:HyperLinkColumn Text="preview" DataNavigateUrlField="CamGuid" DataNavigateUrlFormatString="NewsletterPreview.aspx?id={0}" Target="_blank"></asp:HyperLinkColumn>
    <asp:HyperLinkColumn Text="edit" DataNavigateUrlField="CamGuid" DataNavigateUrlFormatString="NewsletterEdit.aspx?id={0}"></asp:HyperLinkColumn>
    <asp:HyperLinkColumn Text="send" DataNavigateUrlField="CamGuid" DataNavigateUrlFormatString="NewsletterSend.aspx?id={0}"></asp:HyperLinkColumn>
    <asp:HyperLinkColumn Text="report" DataNavigateUrlField="CamGuid" DataNavigateUrlFormatString="ReportActivity.aspx?id={0}"></asp:HyperLinkColumn>
    <asp:TemplateColumn HeaderText="schedule">
      <ItemTemplate><%# ShowSchedule(DataBinder.Eval(Container.DataItem, "Schedule"), DataBinder.Eval(Container.DataItem, "CamGuid")) %></ItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
</div>
</form>
</body>
</html>
