<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportActivity.aspx.vb" Inherits="mailing.ReportActivity" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>campaign activity</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="41"/>
<div class="Content">
<h1>campaign activity</h1>
<p>newsletter <asp:DropDownList id="DdCampaign" runat="server"/> <asp:Button id="ViewReport" runat="server" Text="view report"/></p>
<table id="TbReport" runat="server" cellpadding="3" cellspacing="0" border="0" width="100%">
  <tr id="trActivity" runat="server"><td>
    <table class="Grid">
      <tr><td>total emails</td><td><asp:Label id="LbTotalEmail" runat="server"/></td><td></td></tr>
      <tr><td>sent</td><td><asp:Label id="LbSent" runat="server"/></td><td><asp:Label id="LbSentPercent" runat="server"/></td></tr>
      <tr><td>bounced</td><td><asp:Label id="LbBounce" runat="server"/></td><td><asp:Label id="LbBouncePercent" runat="server"/></td></tr>
      <tr><td>opens (unique)</td><td><asp:HyperLink id="HLOpen" runat="server"/> (<asp:HyperLink id="HLOpenUnique" runat="server"/>)</td><td><asp:Label id="LbOpenPercent" runat="server"/></td></tr>
      <tr><td>clicks (unique)</td><td><asp:HyperLink id="HLClick" runat="server"/> (<asp:HyperLink id="HLClickUnique" runat="server"/>)</td><td><asp:Label id="LbClickPercent" runat="server"/></td></tr>
    </table>
  </td></tr>
  <tr id="trLog" runat="server"><td>
    <b>sending log</b>
    <asp:DataGrid id="dgSentLog" runat="server" CssClass="Grid" AutoGenerateColumns="False"  Width="100%">
  <HeaderStyle CssClass="GridHead"></HeaderStyle>
      <Columns>
        <asp:BoundColumn DataField="SentTime" HeaderText="time"></asp:BoundColumn>
        <asp:BoundColumn DataField="GroupName" HeaderText="list"></asp:BoundColumn>
        <asp:BoundColumn DataField="CategoryWhere" HeaderText="category"></asp:BoundColumn>
        <asp:BoundColumn DataField="TotalEmails" HeaderText="emails"></asp:BoundColumn>
        <asp:BoundColumn DataField="NrOfSuccessful" HeaderText="sent"></asp:BoundColumn>
        <asp:BoundColumn DataField="NrOfBadEmail" HeaderText="failed"></asp:BoundColumn>
        <asp:BoundColumn DataField="StatusName" HeaderText="status"></asp:BoundColumn>
      </Columns>
    </asp:DataGrid>
  </td></tr>
</table>
</div>
</form>
</body>
</html>
