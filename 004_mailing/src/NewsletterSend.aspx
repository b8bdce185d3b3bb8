<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterSend.aspx.vb" Inherits="mailing.NewsletterSend" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>send newsletter</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="33"/>
<div class="Content">
<h1>send newsletter: step 1 of 3</h1>
<table class="Form">
  <tr><td>newsletter</td><td><asp:DropDownList id="DdCampaign" runat="server" AutoPostBack="True"/></td></tr>
  <tr><td>send to list</td><td><asp:DropDownList id="DdList" runat="server"/></td></tr>
  <tr><td></td><td><asp:CheckBox id="CkCategory" runat="server" AutoPostBack="True" Text="only subscribers of a category"/></td></tr>
  <tr id="TrCategory" runat="server"><td>category id</td>
    <td><asp:DropDownList id="DdWhere" runat="server"/> <asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="8"/></td></tr>
  <tr><td></td><td><asp:Button id="enter" runat="server" Text="next &gt;&gt;"/><asp:Label id="LbErr" runat="server" CssClass="DesErr"/></td></tr>
</table>
</div>
</form>
</body>
</html>
