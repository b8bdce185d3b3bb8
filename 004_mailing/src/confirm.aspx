<%@ Page Language="vb" AutoEventWireup="false" Codebehind="confirm.aspx.vb" Inherits="mailing.Cofirm" %>
<html>
<head><title>Thank you</title><link rel="stylesheet" href="style.css"></head>
<body>
<div class="Content">
  <h1>Thank you</h1>
  <p>Your subscription has been received. If the list asks for confirmation, a mail is on its way to you:
  please click the link in it to confirm your subscription.</p>
</div>
</body>
</html>
