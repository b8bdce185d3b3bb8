<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportExcel.aspx.vb" Inherits="mailing.ListImportExcel" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import an Excel file</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import an Excel file</h1>
  <p>list: <b><asp:Label id="LbGroupName" runat="server" /></b></p>
  <p>The first sheet (Sheet1) needs the columns FirstName, LastName, Company, Address, PostCode, City, Country,
  OtherInfo1, OtherInfo2, EmailAddress, ReceiveHtml and Sex. Excel files are read through the Jet OLE DB provider of Windows.</p>
  <table class="Form">
    <tr><td>file</td><td><input type="file" id="File1" runat="server" size="40"></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkReplace" runat="server" Text="replace the details of addresses already in the list" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="CkSubCategory" runat="server" AutoPostBack="True" Text="put the addresses in a category" /></td></tr>
    <tr id="TrCategory" runat="server"><td>category id</td><td><asp:TextBox id="TxtCategory" runat="server" CssClass="inputz" Columns="6" /></td></tr>
    <tr><td></td><td><input type="submit" id="upload" runat="server" value="import"></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
