<%@ Application Codebehind="Global.asax.vb" Inherits="mailing.Global" %>
