<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterSend3.aspx.vb" Inherits="mailing.NewsletterSend3" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>send newsletter</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="33"/>
<div class="Content">
<h1>send newsletter: step 3 of 3</h1>
<table class="Form">
  <tr><td>newsletter</td><td><asp:Label id="LbCamName" runat="server"/></td></tr>
  <tr><td>send</td><td><asp:Label id="LbDateTime" runat="server"/></td></tr>
  <tr><td>list</td><td><asp:Label id="LbListName" runat="server"/></td></tr>
  <tr><td>category</td><td><asp:Label id="LbCategory" runat="server"/></td></tr>
  <tr><td>number of emails</td><td><asp:Label id="LbEmailNr" runat="server"/></td></tr>
  <tr><td colspan="2"><asp:Label id="Label1" runat="server" CssClass="DesErr"/></td></tr>
  <tr><td colspan="2"><asp:Button id="enter" runat="server" Text="send"/> <asp:Button id="Cancel" runat="server" Text="cancel"/></td></tr>
</table>
</div>
</form>
</body>
</html>
