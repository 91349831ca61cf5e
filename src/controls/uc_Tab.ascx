<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="../uc_Tab.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.uc_Tab" %>
<li class="nc_tab"><asp:HyperLink ID="lnkTab" runat="server"><asp:Literal ID="lblText" runat="server" /></asp:HyperLink></li>
