<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="../uc_Preferences.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.uc_Preferences" %>
<div class="nc_preferences">
  <h3><asp:Literal ID="lblPrefHead" runat="server" /></h3>
  <p><asp:Literal ID="lblLocales" runat="server" /></p>
  <asp:RadioButtonList ID="rblShowLocales" runat="server">
    <asp:ListItem Value="enabled" />
    <asp:ListItem Value="all" />
  </asp:RadioButtonList>
  <p><asp:Literal ID="lblFallbackLocalePref" runat="server" /> <asp:DropDownList ID="drpFallbackLocalePref" runat="server" /></p>
  <p><asp:LinkButton ID="cmdUpdatePreferences" runat="server" CssClass="CommandButton" /> <asp:Literal ID="lblResult" runat="server" /></p>
</div>
