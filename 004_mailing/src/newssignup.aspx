<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsSignUp.aspx.vb" Inherits="mailing.newssignup" %>
