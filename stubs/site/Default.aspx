<%@ Page Language="vb" AutoEventWireup="true" Inherits="DotNetNuke.Framework.PageBase" ValidateRequest="false" %>
<%@ Import Namespace="DotNetNuke.Entities.Modules" %>
<%@ Import Namespace="DotNetNuke.Entities.Users" %>
<%@ Import Namespace="DotNetNuke.Security" %>
<%@ Import Namespace="DotNetNuke.Services.Search" %>
<script runat="server">
    ' Stand-in for the CMS host's page. ?user= signs in that user (kept in a cookie; empty
    ' signs out), ?language= sets the page culture (kept likewise; default en-US), ?mid= names
    ' the module (default 1) and ?ctl= its control: "" View, "Edit" Edit (editors only), and
    ' for administrators the host's calls of the business controller: Export, Import, Search,
    ' Upgrade (&version=).
    Const ModulePath As String = "~/Desktopmodules/Nuntio.Content/"

    Private Function Remembered(ByVal name As String, ByVal fallback As String) As String
        Dim value As String = Request.QueryString(name)
        If value IsNot Nothing Then
            Response.Cookies.Add(New HttpCookie(name, value) With {.Expires = If(value = "", Date.Now.AddDays(-1), Date.Now.AddDays(1))})
        ElseIf Request.Cookies(name) IsNot Nothing Then
            value = Request.Cookies(name).Value
        End If
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function

    Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs)
        Dim settings As New DotNetNuke.Entities.Portals.PortalSettings
        Dim user As UserInfo = UserController.GetUserByName(settings.PortalId, Remembered("user", ""))
        If user IsNot Nothing Then Context.Items("UserInfo") = user
        user = UserController.GetCurrentUserInfo()
        PageCulture = New Globalization.CultureInfo(Remembered("language", "en-US"))
        Threading.Thread.CurrentThread.CurrentCulture = PageCulture
        Threading.Thread.CurrentThread.CurrentUICulture = PageCulture

        Dim info As New ModuleInfo With {.ModuleID = CInt(If(Request.QueryString("mid"), "1")), .TabID = settings.ActiveTab.TabID, .PortalID = settings.PortalId, .ModuleTitle = "Content"}
        Dim ctl As String = If(Request.QueryString("ctl"), "")
        Dim canEdit As Boolean = PortalSecurity.HasNecessaryPermission(SecurityAccessLevel.Edit, settings, info, user.Username)
        Dim controller As Object = Activator.CreateInstance(Type.GetType(ConfigurationManager.AppSettings("BusinessControllerClass")))
        Select Case ctl
            Case ""
                Show(info, "View.ascx")
            Case "Edit"
                If canEdit Then Show(info, "Edit.ascx")
            Case "Export", "Import", "Search", "Upgrade"
                If PortalSecurity.HasNecessaryPermission(SecurityAccessLevel.Admin, settings, info, user.Username) Then
                    pnlHost.Visible = True
                    Select Case ctl
                        Case "Export"
                            litHost.Text = Server.HtmlEncode(CType(controller, IPortable).ExportModule(info.ModuleID))
                        Case "Import"
                            pnlImport.Visible = True
                        Case "Search"
                            For Each item As SearchItemInfo In CType(controller, ISearchable).GetSearchItems(info)
                                litHost.Text &= Server.HtmlEncode(item.SearchKey & ": " & item.Title & ": " & item.Description) & vbLf
                            Next
                        Case "Upgrade"
                            litHost.Text = Server.HtmlEncode(CType(controller, IUpgradeable).UpgradeModule(Request.QueryString("version")))
                    End Select
                End If
        End Select
    End Sub

    Sub cmdImport_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim controller As IPortable = CType(Activator.CreateInstance(Type.GetType(ConfigurationManager.AppSettings("BusinessControllerClass"))), IPortable)
        controller.ImportModule(CInt(If(Request.QueryString("mid"), "1")), txtImport.Text, "04.02.01", UserController.GetCurrentUserInfo().UserID)
        litHost.Text = "Imported"
    End Sub

    Private Sub Show(ByVal info As ModuleInfo, ByVal file As String)
        Dim control As PortalModuleBase = CType(LoadControl(ModulePath & file), PortalModuleBase)
        control.ModuleConfiguration = info
        control.ID = "ModuleControl"
        Dim container As Control = LoadControl("~/Container.ascx")
        container.FindControl("ModulePane").Controls.Add(control)
        ContentPane.Controls.Add(container)
    End Sub
</script>
<!DOCTYPE html>
<html>
<head runat="server"><title>Nuntio Content</title></head>
<body>
  <form id="Form" runat="server">
    <asp:ScriptManager ID="ScriptManager" runat="server" />
    <asp:PlaceHolder ID="ContentPane" runat="server" />
    <asp:Panel ID="pnlHost" runat="server" Visible="false">
      <asp:Panel ID="pnlImport" runat="server" Visible="false">
        <asp:TextBox ID="txtImport" runat="server" TextMode="MultiLine" />
        <asp:Button ID="cmdImport" runat="server" Text="Import" OnClick="cmdImport_Click" />
      </asp:Panel>
      <pre id="HostResult"><asp:Literal ID="litHost" runat="server" /></pre>
    </asp:Panel>
  </form>
</body>
</html>
