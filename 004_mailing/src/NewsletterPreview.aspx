<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterPreview.aspx.vb" Inherits="mailing.NewsletterPreview" %>
