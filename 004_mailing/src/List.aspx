<%@ Page Language="vb" AutoEventWireup="false" Codebehind="List.aspx.vb" Inherits="mailing.List" %>
