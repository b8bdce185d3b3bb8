<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportOpen.aspx.vb" Inherits="mailing.ReportOpen" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>opens</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="41"/>
<div class="Content">
<h1>opens</h1>
<p>newsletter: <asp:Label id="CamName" runat="server"/></p>
<asp:DataGrid id="dgOpen" runat="server" CssClass="Grid" AutoGenerateColumns="False"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
  <Columns>
    <asp:TemplateColumn HeaderText="day">
      <ItemTemplate><asp:HyperLink runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "OpenDate") %>' NavigateUrl='<%# "ReportOpenDetail.aspx?Id=" & Server.UrlEncode(Request.QueryString("id")) & "&OpenDate=" & Server.UrlEncode(DataBinder.Eval(Container.DataItem, "OpenDate")) %>'/></ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="OpenNr" HeaderText="opens"></asp:BoundColumn>
    <asp:BoundColumn DataField="UniqueOpenNr" HeaderText="unique opens"></asp:BoundColumn>
  </Columns>
</asp:DataGrid>
<p><asp:Label id="NavLabel" runat="server"/></p>
</div>
</form>
</body>
</html>
