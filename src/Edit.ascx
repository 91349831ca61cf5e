<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="Edit.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.Edit" %>
<%@ Register TagPrefix="nc" TagName="Preferences" Src="controls/uc_Preferences.ascx" %>
<%@ Register TagPrefix="nc" TagName="Options" Src="controls/uc_Options.ascx" %>
<asp:UpdatePanel ID="ctlAjax" runat="server">
  <ContentTemplate>
    <div class="nc_tabs">
      <ul class="nc_tablist"><asp:PlaceHolder ID="plhTabs" runat="server" /></ul>
      <asp:PlaceHolder ID="plhEditors" runat="server" />
      <div id="tab_nc_Preferences"><nc:Preferences ID="ucPreferences" runat="server" /></div>
      <div id="tab_nc_Options"><nc:Options ID="ucOptions" runat="server" /></div>
    </div>
    <div class="nc_fallback">
      <asp:Literal ID="lblModuleFallback" runat="server" />
      <asp:DropDownList ID="drpFallbackLocale" runat="server" />
    </div>
    <div class="nc_commands">
      <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton"><asp:Literal ID="lblUpdateButton" runat="server" /></asp:LinkButton>
      <asp:LinkButton ID="cmdUpdateExit" runat="server" CssClass="CommandButton"><asp:Literal ID="lblUpdateExitButton" runat="server" Text="Update &amp; Exit" /></asp:LinkButton>
      <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton"><asp:Literal ID="lblCancelButton" runat="server" /></asp:LinkButton>
      <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton"><asp:Literal ID="lblDeleteButton" runat="server" /></asp:LinkButton>
    </div>
    <asp:TextBox ID="txtSelectedTab" runat="server" CssClass="nc_selectedtab" />
  </ContentTemplate>
</asp:UpdatePanel>
<asp:UpdateProgress ID="ctlUpdateProgress" runat="server" AssociatedUpdatePanelID="ctlAjax">
  <ProgressTemplate><div class="nc_progress">...</div></ProgressTemplate>
</asp:UpdateProgress>
