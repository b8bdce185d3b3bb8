<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Report.aspx.vb" Inherits="mailing.Report" %>
