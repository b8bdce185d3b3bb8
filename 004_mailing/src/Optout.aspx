<%@ Page Language="vb" AutoEventWireup="false" Codebehind="optout.aspx.vb" Inherits="mailing.Optout" %>
