<%@ Page Language="vb" AutoEventWireup="false" Codebehind="NewsSignUpConfirm.aspx.vb" Inherits="mailing.NewsSignUpConfirm" %>
