<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportSql.aspx.vb" Inherits="mailing.ListImportSql" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import from a SQL Server database</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import from a SQL Server database</h1>
  <table class="Form">
    <tr><td>server</td><td><asp:TextBox id="TxtServer" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>database</td><td><asp:TextBox id="TxtDatabase" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>user id</td><td><asp:TextBox id="TxtUserId" runat="server" CssClass="inputz" Columns="30" /></td></tr>
    <tr><td>password</td><td><asp:TextBox id="TxtPass" runat="server" CssClass="inputz" Columns="30" TextMode="Password" /></td></tr>
    <tr><td></td><td><input type="submit" id="upload" runat="server" value="next"></td></tr>
  </table>
  <p><asp:Label id="LbMsg" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
