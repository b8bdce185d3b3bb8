<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Setting.aspx.vb" Inherits="mailing.Setting" %>
