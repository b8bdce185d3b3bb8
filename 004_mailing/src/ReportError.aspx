<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ReportError.aspx.vb" Inherits="mailing.ReportError" %>
<%@ Register TagPrefix="uc1" TagName="header" Src="header.ascx" %>
<html>
<head><title>Error log</title><link rel="stylesheet" href="style.css"></head>
<body>
<uc1:header id="Header1" runat="server" TagId="4" SubTagId="44" />
<form id="Form1" method="post" runat="server">
<div class="Content">
  <h1>Error log</h1>
  <asp:DataGrid id="dgErrLog" runat="server" AutoGenerateColumns="False" CssClass="Grid" HeaderStyle-CssClass="GridHead">
    <Columns>
      <asp:BoundColumn DataField="ErrTime" HeaderText="Time" />
      <asp:BoundColumn DataField="ErrDes" HeaderText="Error" />
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
