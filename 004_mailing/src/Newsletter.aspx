<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Newsletter.aspx.vb" Inherits="mailing.Newsletter" %>
