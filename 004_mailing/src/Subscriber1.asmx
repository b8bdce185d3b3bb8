<%@ WebService Language="vb" Codebehind="Subscriber1.asmx.vb" Class="mailing.Subscriber1" %>
