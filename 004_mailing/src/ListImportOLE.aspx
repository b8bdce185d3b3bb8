<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportOLE.aspx.vb" Inherits="mailing.ListImportOLE" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>advanced import</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>advanced import</h1>
  <p>Import subscribers from a database through the OLE DB providers of Windows:</p>
  <ul>
    <li><a href="ListImportAccess.aspx">an Access database (.mdb)</a></li>
    <li><a href="ListImportSql.aspx">a SQL Server database</a></li>
    <li><a href="ListImportAdd.aspx">any OLE DB source, by its connection string</a></li>
  </ul>
</div>
</form>
</body>
</html>
