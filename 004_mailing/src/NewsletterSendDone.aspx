<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterSendDone.aspx.vb" Inherits="mailing.NewsletterSendDone" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>send newsletter</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="Form1" method="post" runat="server">
<uc1:header id="Header1" runat="server" TagId="3" SubTagId="33"/>
<div class="Content">
<h1>send newsletter</h1>
<p>The newsletter has been queued. The sending service sends it out at the time you chose.</p>
<p><a href="NewsletterView.aspx">back to the newsletters</a></p>
</div>
</form>
</body>
</html>
