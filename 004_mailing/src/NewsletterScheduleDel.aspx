<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsletterScheduleDel.aspx.vb" Inherits="mailing.NewsletterScheduleDel" %>
