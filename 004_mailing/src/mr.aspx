<%@ Page Language="vb" AutoEventWireup="false" Codebehind="mr.aspx.vb" Inherits="mailing.mr" %>
