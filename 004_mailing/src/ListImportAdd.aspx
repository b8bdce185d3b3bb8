<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportAdd.aspx.vb" Inherits="mailing.ListImportAdd" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import from an OLE DB source</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import from an OLE DB source</h1>
  <table class="Form">
    <tr><td></td><td><asp:CheckBox id="CkStrConnect" runat="server" AutoPostBack="True" Text="I have an OLE DB connection string" /></td></tr>
    <tr id="TrConnection" runat="server"><td>connection string</td><td><asp:TextBox id="TxtConnect" runat="server" CssClass="inputz" TextMode="MultiLine" Rows="3" Columns="60" /></td></tr>
    <tr id="TrNext" runat="server"><td></td><td><asp:Button id="enter" runat="server" Text="next" /></td></tr>
  </table>
  <p><asp:Label id="Label1" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
