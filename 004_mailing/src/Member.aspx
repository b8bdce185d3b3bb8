<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Member.aspx.vb" Inherits="mailing.Member" %>
