<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterSend2.aspx.vb" Inherits="mailing.NewsletterSend2" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>send newsletter</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="33"/>
<div class="Content">
<h1>send newsletter: step 2 of 3</h1>
<table class="Form">
  <tr><td colspan="2"><asp:Label id="Label1" runat="server" CssClass="DesErr"/></td></tr>
  <tr><td colspan="2"><asp:RadioButton id="rbImmediately" runat="server" GroupName="when" AutoPostBack="True" Checked="True" Text="send now"/></td></tr>
  <tr><td colspan="2"><asp:RadioButton id="rbSchedule" runat="server" GroupName="when" AutoPostBack="True" Text="send later"/></td></tr>
  <tr id="trDate" runat="server"><td>date (yyyy/mm/dd, <%= strFromDate %> to <%= strToDate %>)</td><td><asp:TextBox id="TxtDate" runat="server" CssClass="inputz" Columns="12"/></td></tr>
  <tr id="trHour" runat="server"><td>hour</td><td><asp:DropDownList id="DdHour" runat="server"/></td></tr>
  <tr id="TrTime" runat="server"><td>server time now</td><td><asp:Label id="LbTime" runat="server"/></td></tr>
  <tr><td colspan="2"><asp:Button id="enter" runat="server" Text="next &gt;&gt;"/></td></tr>
</table>
</div>
</form>
</body>
</html>
