<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListEdit.aspx.vb" Inherits="mailing.ListEdit" validateRequest="false" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>edit a list</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="11"/>
<div class="Content">
  <h1>edit a list</h1>
  <p><asp:Button id="GroupUpdate" runat="server" Text="save" /></p>
  <p><asp:Label id="ErrDes" runat="server" CssClass="DesErr" /></p>
  <table class="Form">
    <tr><td>list name</td><td><asp:TextBox id="TxtName" runat="server" CssClass="inputz" Columns="40" MaxLength="100" /></td></tr>
    <tr><td>description</td><td><asp:TextBox id="TxtDes" runat="server" CssClass="inputz" TextMode="MultiLine" Rows="3" Columns="50" /></td></tr>
    <tr><td>reply-to address</td><td><asp:TextBox id="TxtReplyTo" runat="server" CssClass="inputz" Columns="40" /></td></tr>
    <tr><td>email format</td><td><asp:DropDownList id="DdEmailFormat" runat="server" /></td></tr>
    <tr><td>after subscribing go to (URL)</td><td><asp:TextBox id="TxtInUrl" runat="server" CssClass="inputz" Columns="50" /></td></tr>
    <tr><td>after unsubscribing go to (URL)</td><td><asp:TextBox id="TxtOutUrl" runat="server" CssClass="inputz" Columns="50" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="UseConfirmText" runat="server" AutoPostBack="True" Text="send a confirmation mail to new subscribers" /></td></tr>
    <tr id="TrDblOptin" runat="server"><td></td><td><asp:CheckBox id="DoubleOptin" runat="server" AutoPostBack="True" Text="double opt-in: the subscriber must confirm" /> <asp:Label id="DblOptinText" runat="server" CssClass="DesErr" /></td></tr>
    <tr id="trDblOptinUrl" runat="server"><td>after the sign-up form go to (URL)</td><td><asp:TextBox id="TxtDblOptinUrl" runat="server" CssClass="inputz" Columns="50" /></td></tr>
    <tr id="TrConfirmTextSubject" runat="server"><td>confirmation subject</td><td><asp:TextBox id="TxtConfirmTextSubject" runat="server" CssClass="inputz" Columns="50" /></td></tr>
    <tr id="TrConfirmText" runat="server"><td>confirmation text</td><td><asp:TextBox id="TxtConfirmText" runat="server" CssClass="inputz" TextMode="MultiLine" Rows="6" Columns="50" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="UseEmail" runat="server" AutoPostBack="True" Text="unsubscribe by mail through a POP mailbox" /></td></tr>
    <tr id="TrResponder" runat="server"><td>reply to the unsubscriber</td><td><asp:TextBox id="TxtResponder" runat="server" CssClass="inputz" TextMode="MultiLine" Rows="4" Columns="50" /></td></tr>
    <tr id="TrPopServer" runat="server"><td>POP server</td><td><asp:TextBox id="TxtPopServer" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr id="TrPopUser" runat="server"><td>POP user</td><td><asp:TextBox id="TxtPopUser" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr id="TrPopPass" runat="server"><td>POP password</td><td><asp:TextBox id="TxtPopPass" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="AutoBounced" runat="server" Text="remove bounced addresses automatically" /></td></tr>
  </table>
  <p><asp:Button id="GroupUpudate2" runat="server" Text="save" /></p>
</div>
<script type="text/javascript" src="textarea.js"></script>
<script type="text/javascript">dropIndent(['TxtConfirmText', 'TxtResponder']);</script>
</form>
</body>
</html>
