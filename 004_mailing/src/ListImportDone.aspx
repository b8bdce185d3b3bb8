<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportDone.aspx.vb" Inherits="mailing.ListImportDone" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import started</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import started</h1>
  <p>The import is running in the background. The addresses appear in the list within a few moments;
  lines that are not a valid e-mail address are skipped.</p>
  <p><a href="ListView.aspx">back to the lists</a> &nbsp; <a href="ListImport.aspx">import another file</a></p>
</div>
</form>
</body>
</html>
