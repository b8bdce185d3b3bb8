<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AuthError.aspx.vb" Inherits="mailing.AuthError" %>
<html>
<head><title>Access denied</title><link rel="stylesheet" href="style.css"></head>
<body>
<div class="Content">
  <h1>Access denied</h1>
  <p class="DesErr">Your role does not allow you to open this page.</p>
  <p><a href="start.aspx">Back to your start page</a> &nbsp; <a href="Logout.aspx">Sign out</a></p>
</div>
</body>
</html>
