<%@ Page Language="vb" AutoEventWireup="false" Codebehind="img.vb" Inherits="mailing.img" %>
