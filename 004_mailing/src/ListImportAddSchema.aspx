<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ListImportAddSchema.aspx.vb" Inherits="mailing.ListImportAddSchema" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>import: map the columns</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="1" SubTagId="13"/>
<div class="Content">
  <h1>import: map the columns</h1>
  <table class="Form">
    <tr><td>table or view</td><td><asp:DropDownList id="DdTable" runat="server" /> <asp:Button id="ButShow" runat="server" Text="show columns" /></td></tr>
  </table>
  <asp:PlaceHolder id="PHMap" runat="server">
  <table class="Form">
    <tr><td>e-mail address</td><td><asp:DropDownList id="DdEmailAddress" runat="server" /></td></tr>
    <tr><td>first name</td><td><asp:DropDownList id="DdFirstName" runat="server" /></td></tr>
    <tr><td>last name</td><td><asp:DropDownList id="DdLastName" runat="server" /></td></tr>
    <tr><td>sex</td><td><asp:DropDownList id="DdSex" runat="server" /></td></tr>
    <tr><td>company</td><td><asp:DropDownList id="DdCompany" runat="server" /></td></tr>
    <tr><td>address</td><td><asp:DropDownList id="DdAddress" runat="server" /></td></tr>
    <tr><td>post code</td><td><asp:DropDownList id="DdPostCode" runat="server" /></td></tr>
    <tr><td>city</td><td><asp:DropDownList id="DdCity" runat="server" /></td></tr>
    <tr><td>country</td><td><asp:DropDownList id="DdCountry" runat="server" /></td></tr>
    <tr><td>other info 1</td><td><asp:DropDownList id="DdOtherInfo1" runat="server" /></td></tr>
    <tr><td>other info 2</td><td><asp:DropDownList id="DdOtherInfo2" runat="server" /></td></tr>
    <tr><td>receive html</td><td><asp:DropDownList id="DdisHtml" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="ButStart" runat="server" Text="start import" /></td></tr>
  </table>
  </asp:PlaceHolder>
  <p><asp:Label id="LbErr" runat="server" CssClass="DesErr" /></p>
</div>
</form>
</body>
</html>
