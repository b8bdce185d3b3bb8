<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportSubscription.aspx.vb" Inherits="mailing.ReportSubscription" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>subscription report</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="42"/>
<div class="Content">
<h1>subscription report</h1>
<table class="Form">
  <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server"/></td></tr>
  <tr><td>from (yyyy/m/d)</td><td><asp:TextBox id="TxtFromDate" runat="server" CssClass="inputz" Columns="12"/></td></tr>
  <tr><td>to (yyyy/m/d)</td><td><asp:TextBox id="TxtToDate" runat="server" CssClass="inputz" Columns="12"/></td></tr>
  <tr><td></td><td><asp:Button id="Search" runat="server" Text="view report"/></td></tr>
  <tr id="trReport" runat="server"><td colspan="2">
    <table class="Grid">
      <tr><td>list</td><td><asp:Label id="LbListName" runat="server"/></td></tr>
      <tr><td>subscribed</td><td><asp:LinkButton id="LbutSub" runat="server"/></td></tr>
      <tr><td>unsubscribed</td><td><asp:LinkButton id="LbutUnSub" runat="server"/></td></tr>
      <tr><td>bounced</td><td><asp:LinkButton id="LbutBounce" runat="server"/></td></tr>
      <tr><td>net gain</td><td><asp:Label id="LbNetGain" runat="server"/></td></tr>
    </table>
  </td></tr>
</table>
<p><asp:Label id="LbInfo" runat="server"/><asp:Label id="LbNote" runat="server"/></p>
<asp:DataGrid id="dgDetail" runat="server" CssClass="Grid" ><HeaderStyle CssClass="GridHead"></HeaderStyle></asp:DataGrid>
</div>
</form>
</body>
</html>
