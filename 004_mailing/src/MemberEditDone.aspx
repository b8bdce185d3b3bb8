<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberEditDone.aspx.vb" Inherits="mailing.MemberEditDone" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>subscriber saved</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="2" SubTagId="21"/>
<div class="Content">
  <h1>subscriber saved</h1>
  <p>The subscriber's details have been saved.</p>
  <p><a href="MemberSearch.aspx">search subscribers</a></p>
</div>
</form>
</body>
</html>
