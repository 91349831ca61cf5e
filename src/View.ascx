<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="View.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.View" %>
<asp:PlaceHolder ID="plhControls" runat="server" />
