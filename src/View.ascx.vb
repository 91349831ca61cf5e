' A DotNetNuke module view that picks one content entry for the current user and locale, sets the
' module title from it and renders it. Page_Init calls GetContent first, so _content and _title
' are filled before Page_Load reads them. Page_Load hides the enclosing module when nothing
' matched and the user cannot edit. Otherwise it runs the content through ContentProcessor and
' adds the result to plhControls as a literal. ModuleActions offers editors an edit link.
#Region " Namespaces "

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Public Class View
    Inherits ContentBase
    Implements Entities.Modules.IActionable

#Region " Private Members "

    ''' <summary>
    ''' Both fields stay Null.NullString unless GetContent finds a match, and the handlers compare
    ''' against that value to detect "no content".
    ''' </summary>
    Dim _content As String = Null.NullString
    Dim _title As String = Null.NullString

#End Region

#Region " Properties "

    Protected WithEvents plhControls As System.Web.UI.WebControls.PlaceHolder

#End Region

#Region " Event Handlers "

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        GetContent()
        ' The matched entry's title wins; otherwise a per-culture setting keyed by the page
        ' culture's LCID is used. Any exception, such as the page not being a PageBase, leaves the
        ' title unchanged.
        If _title <> Null.NullString Then
            ModuleConfiguration.ModuleTitle = _title
        Else
            Try
                If Settings("PNC_CONTENT_MODULETITLE_" & Convert.ToString(CType(Me.Page, DotNetNuke.Framework.PageBase).PageCulture.LCID)) IsNot Nothing Then
                    ModuleConfiguration.ModuleTitle = CType(Settings("PNC_CONTENT_MODULETITLE_" & Convert.ToString(CType(Me.Page, DotNetNuke.Framework.PageBase).PageCulture.LCID)), String)
                End If
            Catch
            End Try
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Users who can edit still get the empty control, so they can add content.
            If _content = Null.NullString AndAlso CanEdit = False Then
                HideModule()
                Exit Sub
            End If

            ' Stored content is HTML-decoded before processing.
            Dim contentPrc As New ContentProcessor(Me.UserInfo, Server.HtmlDecode(_content), "page", LocalResourceFile, Me.TemplateSourceDirectory, Me.PortalSettings, Me.ModuleId, Me.Settings)
            contentPrc.Process()

            Dim litContent As New Literal
            litContent.Text = contentPrc.ParsedContent
            plhControls.Controls.Add(litContent)

        Catch e2 As Exception
            ProcessModuleLoadException(Me, e2)
        End Try

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Walks up the parent chain to the first control whose ToString contains "_ascx" and hides it,
    ''' stopping at the Page. Exceptions from a single ancestor are ignored.
    ''' </summary>
    Private Sub HideModule()
        Dim ascx As System.Web.UI.Control = Me

        Do
            ascx = ascx.Parent
            If TypeOf ascx Is System.Web.UI.Page Then
                Exit Do
            End If
            Try
                If ascx.ToString.IndexOf("_ascx") <> -1 Then
                    ascx.Visible = False
                    Exit Do
                End If
            Catch
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Roles are tried in the order GetRoleContentUnique returns them. A role counts if the user
    ''' holds it or it is "generic" in any case. Within that role, a published entry for the current
    ''' locale beats a published fallback. If the role has neither, the next role is tried.
    ''' </summary>
    Private Sub GetContent()

        Dim contentCtrl As New ContentController
        Dim content As ContentCollection = contentCtrl.ListContent(Me.ModuleId)

        Dim roleContentUnique As List(Of ContentInfo) = content.GetRoleContentUnique

        For Each r As ContentInfo In roleContentUnique
            If PortalSecurity.IsInRole(r.Role) Or r.Role.ToLower = "generic" Then
                Dim filteredContentByRole As List(Of ContentInfo) = content.GetContentByRole(r.Role)

                For Each c As ContentInfo In filteredContentByRole
                    If c.Locale = CurrentLocale AndAlso c.IsPublished = True Then
                        _content = c.Content
                        _title = c.Title
                        Exit Sub
                    End If
                Next
                For Each c As ContentInfo In filteredContentByRole
                    If c.IsFallback = True AndAlso c.IsPublished = True Then
                        _content = c.Content
                        _title = c.Title
                        Exit Sub
                    End If
                Next
            End If
        Next

    End Sub

#End Region

#Region " Optional Interfaces "

#Region "IActionable"


    Public ReadOnly Property ModuleActions() As Entities.Modules.Actions.ModuleActionCollection Implements Entities.Modules.IActionable.ModuleActions
        Get
            Dim Actions As New Entities.Modules.Actions.ModuleActionCollection
            ' The action is shown only to users with Edit access.
            Actions.Add(GetNextActionID, Services.Localization.Localization.GetString("EditContent.Text", LocalResourceFile), "AddContent.Action", "", "", EditUrl(), False, DotNetNuke.Security.SecurityAccessLevel.Edit, True, False)
            Return Actions
        End Get
    End Property

#End Region

#End Region

End Class
