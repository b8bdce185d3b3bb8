<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImport.aspx.vb" Inherits="mailing.ListImport" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import subscribers</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import subscribers</h1>
  <table class="Form">
    <tr><td>into the list</td><td><asp:DropDownList id="DdList" runat="server" /></td></tr>
    <tr><td>file format</td><td><asp:DropDownList id="DdFormat" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="enter" runat="server" Text="next" /></td></tr>
  </table>
  <p><asp:Label id="Label1" runat="server" CssClass="DesErr" /></p>
  <p><asp:HyperLink id="HlAdd" runat="server" NavigateUrl="ListImportOLE.aspx">advanced import: Access, SQL Server or any OLE DB source</asp:HyperLink></p>
</div>
</form>
</body>
</html>
