<%@ Control Language="vb" AutoEventWireup="true" %>
<%@ Import Namespace="DotNetNuke.Entities.Modules" %>
<%@ Import Namespace="DotNetNuke.Security" %>
<script runat="server">
    ' Stand-in for a host container: the module's title and, as links, the actions
    ' (IActionable) that the current user may use.
    Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs)
        Dim m As PortalModuleBase = CType(ModulePane.Controls(0), PortalModuleBase)
        lblTitle.Text = Server.HtmlEncode(m.ModuleConfiguration.ModuleTitle)
        If TypeOf m Is IActionable Then
            For Each a As Actions.ModuleAction In CType(m, IActionable).ModuleActions
                If a.Visible AndAlso PortalSecurity.HasNecessaryPermission(a.Secure, m.PortalSettings, m.ModuleConfiguration, m.UserInfo.Username) Then
                    Actions.Controls.Add(New HyperLink With {.Text = a.Title, .NavigateUrl = a.Url, .CssClass = "ModuleAction"})
                End If
            Next
        End If
    End Sub
</script>
<div class="Container">
  <h2 class="Title"><asp:Literal ID="lblTitle" runat="server" /></h2>
  <div class="Actions"><asp:PlaceHolder ID="Actions" runat="server" /></div>
  <asp:PlaceHolder ID="ModulePane" runat="server" />
</div>
