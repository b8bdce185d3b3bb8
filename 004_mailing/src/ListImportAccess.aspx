<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportAccess.aspx.vb" Inherits="mailing.ListImportAccess" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import from an Access database</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import from an Access database</h1>
  <p>Upload an .mdb file, or give the path of one on the server.</p>
  <table class="Form">
    <tr><td>file</td><td><input type="file" id="File1" runat="server" size="40"></td></tr>
    <tr><td>or path on the server</td><td><asp:TextBox id="TxtPath" runat="server" CssClass="inputz" Columns="50" /></td></tr>
    <tr><td></td><td><input type="submit" id="upload" runat="server" value="next"></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
