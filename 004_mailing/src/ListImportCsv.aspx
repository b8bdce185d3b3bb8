<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportCsv.aspx.vb" Inherits="mailing.ListImportCsv" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import a csv/txt file</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import a csv/txt file</h1>
  <p>list: <b><asp:Label id="LbGroupName" runat="server" /></b></p>
  <p>One e-mail address per line; lines that are not a valid address are skipped.</p>
  <table class="Form">
    <tr><td>file</td><td><input type="file" id="File1" runat="server" size="40"></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkSubCategory" runat="server" AutoPostBack="True" Text="put the addresses in a category" /></td></tr>
    <tr id="TrReplace" runat="server"><td></td><td><asp:CheckBox id="CkReplace" runat="server" Text="replace the category of addresses already in the list" /></td></tr>
    <tr id="TrCategory" runat="server"><td>category id</td><td><asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" /></td></tr>
    <tr><td></td><td><input type="submit" id="upload" runat="server" value="import"></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
