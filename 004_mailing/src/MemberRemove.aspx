<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MemberRemove.aspx.vb" Inherits="mailing.MemberRemove" %>
