<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SettingUserDel.aspx.vb" Inherits="mailing.SettingUserDel" %>
