<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Start.aspx.vb" Inherits="mailing.start" %>
