<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterEdit.aspx.vb" Inherits="mailing.NewsletterEdit" validateRequest="false" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<%@ Register TagPrefix="zen" Namespace="ZENTEFEN.Controls.Web" Assembly="ZENTEFENControlsWeb" %>
<html>
<head><title>edit newsletter</title><link rel="stylesheet" href="style.css">
<%-- the editor gives other browsers a text area of Height rows (265 by default) --%>
<style type="text/css">textarea#UEditor1 { height: 300px; }</style>
</head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="31"/>
<div class="Content">
<h1>edit newsletter</h1>
<table class="Form">
  <tr><td colspan="2"><asp:Button id="CampaignUpdate" runat="server" Text="update newsletter"/></td></tr>
  <tr><td colspan="2"><asp:Label id="LbWarning" runat="server"/><br><asp:Label id="ErrDes" runat="server" CssClass="DesErr"/></td></tr>
  <tr><td>newsletter name</td><td><asp:TextBox id="TxtName" runat="server" CssClass="inputz" Columns="50"/></td></tr>
  <tr><td>list</td><td><asp:DropDownList id="DdList" runat="server"/></td></tr>
  <tr><td>email subject</td><td><asp:TextBox id="TxtSubject" runat="server" CssClass="inputz" Columns="70"/></td></tr>
  <tr><td></td><td><asp:CheckBox id="CkUseEditor" runat="server" AutoPostBack="True" Text="use the html editor"/></td></tr>
  <tr id="trHtmlBody" runat="server"><td valign="top">html body</td>
    <td><asp:TextBox id="TxtHtmlBody" runat="server" TextMode="MultiLine" Rows="18" Columns="90"/></td></tr>
  <tr id="trEditor" runat="server"><td valign="top">html body</td>
    <td><zen:uEditor id="UEditor1" runat="server" FormName="Form1"/></td></tr>
  <tr><td valign="top">text body</td>
    <td><asp:TextBox id="TxtTextBody" runat="server" TextMode="MultiLine" Rows="14" Columns="90"/><br>
    <asp:Button id="butGetText" runat="server" Text="get text from html body"/></td></tr>
  <tr><td colspan="2">merge fields: ##EmailAddress## ##FirstName## ##LastName## ##Company## ##Address## ##PostCode## ##City## ##Country## ##OtherInfo1## ##OtherInfo2## ##Unsubscribe##</td></tr>
  <tr><td colspan="2"><asp:Button id="CampaignUpdate2" runat="server" Text="update newsletter"/></td></tr>
</table>
<script type="text/javascript" src="textarea.js"></script>
<script type="text/javascript">dropIndent(['TxtHtmlBody', 'UEditor1']);</script>
</div>
</form>
</body>
</html>
