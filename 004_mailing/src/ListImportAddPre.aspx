<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportAddPre.aspx.vb" Inherits="mailing.ListImportAddPre" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import: choose the list</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import: choose the list</h1>
  <table class="Form">
    <tr><td>into the list</td><td><asp:DropDownList id="DdList" runat="server" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkReplace" runat="server" Text="replace the details of addresses already in the list" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkSubCategory" runat="server" AutoPostBack="True" Text="put the addresses in a category" /></td></tr>
    <tr id="TrCategory" runat="server"><td>category id</td><td><asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" /></td></tr>
    <tr><td></td><td><asp:Button id="ButNext" runat="server" Text="next" /></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
