<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberAddDone.aspx.vb" Inherits="mailing.MemberAddDone" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>subscriber added</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="2" SubTagId="22"/>
<div class="Content">
  <h1>subscriber added</h1>
  <p>The subscriber has been added to the list.</p>
  <p><a href="MemberAdd.aspx">add another subscriber</a> &nbsp; <a href="MemberSearch.aspx">search subscribers</a></p>
</div>
</form>
</body>
</html>
