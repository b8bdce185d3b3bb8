<%@ Page Language="vb" AutoEventWireup="false" Codebehind="index.aspx.vb" Inherits="mailing._default" %>
