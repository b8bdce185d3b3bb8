<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberGroupDel.aspx.vb" Inherits="mailing.MemberGroupDel" %>
