<%@ Control Language="vb" AutoEventWireup="false" Codebehind="header.ascx.vb" Inherits="mailing.header" %>
<div class="Header">
  <div class="MainMenu">
    <asp:DataList id="MainMenu" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" EnableViewState="False" OnItemCreated="MainItem_Created">
      <ItemTemplate><asp:HyperLink id="MainHlLink" runat="server" /></ItemTemplate>
    </asp:DataList>
    <a class="MenuTagLink SignOut" href="Logout.aspx">sign out</a>
  </div>
  <div class="SubMenu">
    <asp:DataList id="SubMenu" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" EnableViewState="False" OnItemCreated="Item_Created">
      <ItemTemplate><asp:HyperLink id="HlSub" runat="server" /></ItemTemplate>
    </asp:DataList>
  </div>
</div>
