' Builds an edit screen for module content with one tab and one editor per supported locale, plus
' Preferences and Options tabs. On the first request it loads the stored items of the selected
' role into those editors. On save it walks every editor and compares its text with the stored
' item for the current role and locale, then adds a new item, adds a new version or updates the
' item in place. Afterwards it rewrites the fallback and published flags of every item of that
' role. The fallback dropdown is state shared by binding and saving, and editor and Options events
' trigger rebinding. Tabs, editors and their handlers are created in Init on every request, so
' postback values and events reach them.
#Region " Imports "
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common.Utilities
#End Region

''' <summary>
''' Edit-Content Control. Content can be added or changed.
''' </summary>
''' <remarks>Standard module control</remarks>

Partial Public Class Edit
    Inherits ContentBase

#Region " Private Members "

    Private _itemId As Integer = -1

#End Region

#Region " Properties "

    ''' <summary>
    ''' Each read creates a controller and queries the module's items again, so later reads see rows
    ''' saved earlier in the same request. Any exception is swallowed and gives an empty collection,
    ''' which callers treat as "no content".
    ''' </summary>
    Private ReadOnly Property ContentCollection() As ContentCollection
        Get
            Dim cList As New ContentCollection

            Try
                Dim oController As New ContentController
                cList = oController.ListContent(ModuleId)
            Catch
                'error with query or no content
            End Try

            Return cList
        End Get
    End Property

    ''' <summary>
    ''' Reads the role chosen in the Options control. If that read throws, "GENERIC" is used
    ''' instead. BindEditors reads this during Init, before Page_Load has given ucOptions its
    ''' ModuleId.
    ''' </summary>
    Private ReadOnly Property CurrentRole() As String
        Get
            Try
                Return ucOptions.SelectedRole
            Catch
            End Try
            Return "GENERIC"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Tabs and editors are added dynamically, so they are rebuilt here on every request, before
    ''' Load. Posted editor values and the editors' events depend on the controls existing again at
    ''' this point.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        DotNetNuke.Framework.AJAX.RegisterScriptManager()

        BindTabs()
        BindEditors()
        RegisterScripts()
    End Sub

#Region " Event Handlers "

    ''' <summary>
    ''' The Page_Load method elements
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The Options control gets its ModuleId before BindData reads its SelectedRole below.
            ucOptions.ModuleId = ModuleId
            ' The fallback list and the stored content are bound only on the first request, so
            ' text typed by the user survives postbacks.
            If Page.IsPostBack = False Then
                Me.BindFallbackLocales(Me.drpFallbackLocale)

                'set fallback in DropDown from Module-Setting
                If DefaultFallback <> "NONE" Then
                    Try
                        ' Assigning a SelectedValue that is not in the list throws. The catch
                        ' leaves the dropdown at its default entry.
                        drpFallbackLocale.SelectedValue = DefaultFallback
                    Catch
                        'NONE-Locale was saved, do nothing
                    End Try
                End If

                BindData(ucOptions.SelectedRole)
            End If

            ' Runs on postbacks too. It relies on the fallback dropdown holding at least one item,
            ' because it overwrites the text of item 0.
            LocalizeForm()

        Catch exc As Exception
            DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, exc)
        End Try

    End Sub

    Private Sub cmdUpdateExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdateExit.Click
        Update(True)
    End Sub

    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        Update(False)
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        ' Removes every content item of the role being edited, as the Options delete does.
        Dim oController As New ContentController
        ' Covers the role's items in every locale, then leaves the edit screen. Passing True ends
        ' the response.
        For Each oContent As ContentInfo In Me.ContentCollection.GetContentByRole(Me.CurrentRole)
            oController.DeleteContent(oContent.ContentId)
        Next
        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), True)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), True)
    End Sub

    Private Sub PreferencesUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucPreferences.PreferencesUpdated
        ' Reloads the same URL, so Init rebuilds all tabs and editors from scratch under the new
        ' preferences.
        Response.Redirect(Request.RawUrl, True)
    End Sub

    Private Sub Content_Loaded(ByVal sender As Object, ByVal e As ContentChangedEventArgs)
        ' Rebinds only the editor whose locale raised the event, loading the version the event
        ' asks for.
        BindData(CurrentRole, e.Locale, e.NewVersion)
    End Sub

    Private Sub Content_Deleted(ByVal sender As Object, ByVal e As ContentChangedEventArgs)
        Dim oController As New ContentController
        oController.DeleteContent(e.ContentId)
        ' Deletes the item, then rebinds that locale with Null.NullInteger as the version, the
        ' same value the role-only overload passes.
        BindData(CurrentRole, e.Locale, Null.NullInteger)
    End Sub

    ''' <summary>
    ''' Handles both role and content changes from the Options control. The tab is reset to 0, then
    ''' moved to the index of the current locale; the last matching index wins.
    ''' </summary>
    Private Sub Role_Changed(ByVal sender As Object, ByVal e As RoleChangedEventArgs) Handles ucOptions.RoleChanged, ucOptions.ContentChanged

        Dim ci As Globalization.CultureInfo
        SelectTab(0)
        For i As Integer = 0 To Me.SupportedLocales.Count - 1
            ' CreateSpecificCulture turns a neutral code such as "de" into a specific culture such
            ' as "de-DE". Its Name is the locale key used by the tabs and editors.
            ci = Globalization.CultureInfo.CreateSpecificCulture(DirectCast(Me.SupportedLocales(i).Value, DotNetNuke.Services.Localization.Locale).Code)

            If ci.Name.ToLower = Me.CurrentLocale.ToLower Then
                SelectTab(i)
            End If
        Next

        BindData(e.RoleName)

    End Sub

#End Region

#Region " Methods "

    Private Overloads Sub BindData(ByVal strRole As String)
        ' Passing Null.NullString as the locale makes the filter in the next overload match every
        ' editor.
        BindData(strRole, Null.NullString, Null.NullInteger)
    End Sub

    Private Overloads Sub BindData(ByVal strRole As String, ByVal strLocale As String, ByVal Version As Integer)
        'bind content

        If Me.ContentCollection.Count > 0 Then

            ' Nothing is bound when the module has no stored items at all. Editors then keep the
            ' defaults set in BindEditors and are not DataBound.
            For Each oControl As System.Web.UI.Control In plhEditors.Controls
                If TypeOf (oControl) Is uc_Editor Then
                    Dim editor As uc_Editor = DirectCast(oControl, uc_Editor)

                    ' Either one editor (the locale from an editor event) or all editors are
                    ' bound.
                    If editor.Locale = strLocale Or strLocale = Null.NullString Then
                        If Not editor Is Nothing Then
                            editor.DataBind()

                            Dim oContent As ContentInfo = Me.ContentCollection.FindItem(editor.Locale, strRole, Version)
                            If Not oContent Is Nothing Then
                                Dim boolFallback As Boolean = False
                                ' The dropdown shows the fallback locale of this role. If this
                                ' item is the fallback, its own locale is used. Otherwise any
                                ' other-locale item of the same role flagged IsFallback is used,
                                ' and the last one found wins. For example, when binding de-DE
                                ' while an en-US item of that role is flagged, the dropdown shows
                                ' en-US. The dropdown is shared by all editors, so the last editor
                                ' bound decides what it finally shows.
                                If oContent.IsFallback = True Then
                                    boolFallback = True
                                    drpFallbackLocale.SelectedValue = oContent.Locale
                                Else
                                    For Each oItem As ContentInfo In Me.ContentCollection.Items
                                        If oItem.Locale.ToLower <> oContent.Locale.ToLower AndAlso _
                                            oItem.Role.ToLower = oContent.Role.ToLower AndAlso _
                                            oItem.IsFallback = True Then
                                            boolFallback = True
                                            drpFallbackLocale.SelectedValue = oItem.Locale
                                        End If
                                    Next
                                End If

                                'If no fallback is defined, clear drpFallback
                                If boolFallback = False Then
                                    ' With no fallback found, the "-1" entry is selected.
                                    drpFallbackLocale.SelectedValue = "-1"
                                End If

                                If oContent.Content = "" Then
                                    ' An empty stored text is replaced by a prompt naming the
                                    ' current role.
                                    editor.Content = "Enter content for " & Me.CurrentRole
                                Else
                                    ' Stored text is HTML-decoded and run through the processor in
                                    ' "editorpreview" mode before it is shown. Update uses
                                    ' "updatedb" mode when saving.
                                    Dim oContentProc As New ContentProcessor(Server.HtmlDecode(oContent.Content), "editorpreview", Me.LocalResourceFile, Me.TemplateSourceDirectory, Me.PortalSettings, Me.ModuleId, Me.Settings)
                                    oContentProc.Process()
                                    editor.Content = oContentProc.ParsedContent
                                End If

                                editor.Role = strRole
                                editor.Title = oContent.Title

                                'Check for title in culture-specific module settings
                                If Me.Settings("PNC_CONTENT_MODULETITLE_" & editor.LCID) Is Nothing = False Then
                                    editor.Title = CType(Me.Settings("PNC_CONTENT_MODULETITLE_" & editor.LCID), String)
                                End If

                                editor.IsPublished = oContent.IsPublished
                                editor.Version = oContent.Version
                            Else
                                ' With no item for this role, the title is prefilled from any item
                                ' in the same locale, whatever its role; the last match wins. The
                                ' editor starts unpublished at version 1.
                                Try
                                    'No content for actual role, try to use default text from other roles to prefil title
                                    For Each oItem As ContentInfo In Me.ContentCollection.Items
                                        If oItem.Locale.ToLower = editor.Locale.ToLower Then
                                            editor.Title = oItem.Title
                                        End If
                                    Next
                                Catch
                                    'Couldn't find title to prefill
                                End Try
                                editor.IsPublished = False
                                editor.Role = strRole
                                editor.Version = 1
                            End If
                            ' Pushes the values set above into the editor's own controls.
                            editor.BindControl()
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub FixFCKAjax(ByVal TextEditorType As Type)
        ' Applies only when AJAX is installed and the HTML editor provider's type name contains
        ' "fckhtmleditorprovider". It registers an on-submit script that copies each FCK frame's
        ' text into its linked field, so asynchronous postbacks carry the edited text.
        If DotNetNuke.Framework.AJAX.IsInstalled AndAlso TextEditorType.FullName.ToLower().Contains("fckhtmleditorprovider") Then
            Dim sm As System.Web.UI.ScriptManager = System.Web.UI.ScriptManager.GetCurrent(Page)
            If sm IsNot Nothing Then
                Dim scr As String = "for ( var i = 0; i < parent.frames.length; ++i ) if ( parent.frames[i].FCK ) parent.frames[i].FCK.UpdateLinkedField();"
                System.Web.UI.ScriptManager.RegisterOnSubmitStatement(Page, Me.[GetType](), "FCKAjaxHack", scr)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Updates selected content
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Update(ByVal blnExit As Boolean)

        Dim oController As New ContentController

        Try
            ' Holds only the action taken for the last editor that saved anything.
            Dim strResult As String = ""

            'Check priority
            Dim intPriority As Integer = Me.ContentCollection.GetNextPriority(Me.CurrentRole)

            Dim strLocale As String

            ' Every editor saved in this pass uses the single priority computed above for the
            ' current role.
            For Each cControl As System.Web.UI.Control In plhEditors.Controls
                If TypeOf cControl Is uc_Editor Then

                    'init variables
                    Dim ContentHasChanged As Boolean
                    Dim DoUpdate As Boolean
                    Dim IsNewContent As Boolean = False
                    Dim NeedNewVersion As Boolean = False

                    'Bind selected control from placeholder to oControl
                    Dim oControl As uc_Editor = CType(cControl, uc_Editor)

                    strLocale = oControl.Locale

                    Dim oModules As New DotNetNuke.Entities.Modules.ModuleController
                    ' The culture title setting is removed for every editor on every save, even
                    ' when nothing else changes. From then on the title comes from the stored
                    ' item.
                    oModules.DeleteModuleSetting(Me.ModuleId, "PNC_CONTENT_MODULETITLE_" & oControl.LCID)

                    'New content is version 1; an existing item keeps its version unless its text changes
                    Dim ContentVersion As Integer = 1

                    'Try to find existing item
                    Dim oContent As ContentInfo = Me.ContentCollection.FindItem(strLocale, Me.CurrentRole)

                    'Check for changes and set flags
                    If Not oContent Is Nothing Then
                        ' The editor compares its current values with the stored item and fills
                        ' the two flags. The stored version is kept unless the text changed.
                        oControl.MatchContent(oContent, ContentHasChanged, DoUpdate)
                        ContentVersion = oContent.Version

                        ' A change of fallback alone forces a save. That happens when the item was
                        ' the fallback and the dropdown now names another locale, or when it was
                        ' not the fallback and the dropdown now names its locale.
                        If oContent.IsFallback = True Then
                            If drpFallbackLocale.SelectedValue.ToLower <> oContent.Locale.ToLower Then
                                DoUpdate = True
                            End If
                        Else
                            If drpFallbackLocale.SelectedValue.ToLower = oContent.Locale.ToLower Then
                                DoUpdate = True
                            End If
                        End If
                        ' Check for changes in content
                        NeedNewVersion = ContentHasChanged Or DoUpdate
                        If ContentHasChanged Then
                            ' Changed text gets a new version number for this role and locale. A
                            ' flags-only update keeps the stored version.
                            ContentVersion = Me.ContentCollection.GetNextVersion(Me.CurrentRole, strLocale)
                        End If
                    Else
                        IsNewContent = True
                        ' A locale without a stored item is saved only if its editor holds real
                        ' content. Empty markup creates no row.
                        NeedNewVersion = IsContent(Server.HtmlDecode(oControl.SelectedContent))
                    End If

                    If NeedNewVersion = True Then
                        Dim ci As ContentInfo = Nothing

                        If IsNewContent = True Then
                            ci = New ContentInfo
                            ci.CreatedBy = Me.UserId
                            ci.CreatedDate = Date.Now
                        Else
                            ' Reusing the stored object keeps its ContentId, which the in-place
                            ' update path needs.
                            ci = oContent
                        End If

                        'ContentInfo erzeugen und parsen
                        ci.ModuleId = Me.ModuleId
                        ci.Locale = oControl.Locale
                        ci.Role = Me.CurrentRole
                        ci.IsPublished = oControl.ContentIsVisible

                        ' Case-insensitive, so a dropdown value of "de-de" still marks the "de-DE"
                        ' item as the fallback.
                        If drpFallbackLocale.SelectedValue.ToLower = oControl.Locale.ToLower Then
                            ci.IsFallback = True
                        Else
                            ci.IsFallback = False
                        End If

                        ci.Version = ContentVersion

                        Dim oContentProc As New ContentProcessor(Server.HtmlDecode(oControl.SelectedContent), "updatedb", Me.LocalResourceFile, Me.TemplateSourceDirectory, Me.PortalSettings, Me.ModuleId, Me.Settings)
                        oContentProc.Process()
                        ci.Content = oContentProc.ParsedContent
                        ci.Title = oControl.SelectedTitle
                        ''erzeugtes ContentInfo in Datenbank speichern

                        ci.Priority = intPriority

                        ' A new item is added. Changed text adds a further row carrying the new
                        ' version, stamped with the current user and the editor's comment. A
                        ' fallback-only change updates the existing row. For example, an existing
                        ' de-DE item at version 3 whose text changed is stored as a new row with
                        ' the next version, while the version 3 row stays as it was.
                        If IsNewContent = True Then
                            ci.ContentId = oController.AddContent(ci)
                            strResult = "add"
                        ElseIf ContentHasChanged = True Then
                            ci.CreatedBy = Me.UserInfo.UserID
                            ci.CreatedDate = Date.Now
                            ci.ContentId = oController.AddContent(ci, Me.UserId, oControl.SelectedComment)
                            strResult = "addversion"
                        ElseIf DoUpdate = True Then
                            oController.UpdateContent(ci, Me.UserInfo.UserID, oControl.SelectedComment, True)
                            strResult = "update"
                        End If

                        ' The collection is re-queried here, so it includes the row just added.
                        ' Every item of the current role gets its fallback flag from the dropdown.
                        ' When the saved item is published, the other items of the same locale and
                        ' role are unpublished. Each item is written back with its own creator and
                        ' an empty comment.
                        For Each oItem As ContentInfo In Me.ContentCollection.Items
                            If oItem.Role.ToLower = Me.CurrentRole.ToLower Then
                                If oItem.Locale.ToLower = drpFallbackLocale.SelectedValue.ToLower Then
                                    oItem.IsFallback = True
                                Else
                                    oItem.IsFallback = False
                                End If

                                If ci.IsPublished = True AndAlso oItem.Locale = oControl.Locale AndAlso oItem.Role.ToLower = Me.CurrentRole.ToLower AndAlso oItem.ContentId <> ci.ContentId Then
                                    oItem.IsPublished = False
                                End If

                                oController.UpdateContent(oItem, oItem.CreatedBy, "", False)
                            End If
                        Next

                    End If
                End If
            Next

            If blnExit = True Then
                ' Update & Exit returns to the module view; Update stays on this page with the
                ' posted values.
                Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), True)
            Else
                ''Anzeige Status
                Select Case strResult
                    Case "update"
                    Case "add"
                    Case "addversion"
                End Select
            End If


        Catch exc As Exception When Not TypeOf exc Is Threading.ThreadAbortException
            ' The redirect of Update & Exit ends the response by a thread abort, which is no error.
            DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Only these exact strings count as empty, including the empty string and a single space.
    ''' Anything else counts as content, so "&lt;p&gt;&amp;nbsp;&lt;/p&gt;" is empty but "&lt;p&gt;
    ''' &lt;/p&gt;" is not.
    ''' </summary>
    Private Function IsContent(ByVal strContent As String) As Boolean
        If strContent = "<p>&nbsp;</p>" Then
            Return False
        End If
        If strContent = "<p>&#160;</p>" Then
            Return False
        End If
        If strContent = "<div>&nbsp;</div>" Then
            Return False
        End If
        If strContent = "<div>&#160;</div>" Then
            Return False
        End If
        If strContent = "" Or strContent = " " Then
            Return False
        End If
        If strContent = "<br />" Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Registering for special scripts and stylesheets for current usercontrol
    ''' </summary>
    Private Sub RegisterScripts()
        ' Adds jQuery, the jQuery UI theme, the edit stylesheet and the module's script to the
        ' page. Each file is registered under its own key.
        UIHelper.InjectjQueryLibary(Page, True, False, True)
        UIHelper.IncludeCSSFile(Page, "Nuntio-Content-jQueryUI", ResolveUrl("~/Desktopmodules/Nuntio.Content/scripts/css/ui-lightness/jquery-ui-1.8.custom.css"))
        UIHelper.IncludeCSSFile(Page, "Nuntio-Content-UIStyles", ResolveUrl("~/Desktopmodules/Nuntio.Content/css/edit.css"))
        UIHelper.IncludeScriptFile(Page, "Nuntio-Content-Custom", ResolveUrl("~/Desktopmodules/Nuntio.Content/scripts/js/Nuntio.Content.js"))
    End Sub

    Private Sub LocalizeForm()
        'localize form
        lblModuleFallback.Text = DotNetNuke.Services.Localization.Localization.GetString("lblModuleFallback", Me.LocalResourceFile)
        ' The first list item's text becomes the localized "no fallback" label.
        drpFallbackLocale.Items(0).Text = DotNetNuke.Services.Localization.Localization.GetString("NoFallback", Me.LocalResourceFile)

        lblCancelButton.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdCancel", Me.LocalResourceFile)
        lblDeleteButton.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdDelete", Me.LocalResourceFile)
        lblUpdateButton.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdUpdate", Me.LocalResourceFile)
    End Sub

    ''' <summary>
    ''' Locale tabs are created in the same order as the editors in BindEditors, so tab index i
    ''' belongs to the i-th locale. Preferences and Options follow the locale tabs; with two locales
    ''' they get indexes 2 and 3.
    ''' </summary>
    Private Sub BindTabs()
        Dim ci As Globalization.CultureInfo
        SelectTab(0)
        For i As Integer = 0 To Me.SupportedLocales.Count - 1
            ci = Globalization.CultureInfo.CreateSpecificCulture(DirectCast(Me.SupportedLocales(i).Value, DotNetNuke.Services.Localization.Locale).Code)

            Dim ucLocaleTab As uc_Tab = DirectCast(LoadControl(ResolveUrl("~" & Me.ModuleDirectory & "controls/uc_Tab.ascx")), uc_Tab)
            ucLocaleTab.TabText = Me.GetLocaleDisplay(ci)
            ucLocaleTab.Identifier = ci.Name
            plhTabs.Controls.Add(ucLocaleTab)

            ' The current locale's tab is preselected only on the first request. On postbacks the
            ' posted index in txtSelectedTab is kept.
            If Page.IsPostBack = False AndAlso ci.Name.ToLower = Me.CurrentLocale.ToLower Then
                SelectTab(i)
            End If
        Next

        Dim ucPreferencesTab As uc_Tab = DirectCast(LoadControl(ResolveUrl("~" & Me.ModuleDirectory & "controls/uc_Tab.ascx")), uc_Tab)
        ucPreferencesTab.TabText = "<img src=""" & Me.ModuleDirectory & "images/tab_settings.png"" alt=""Preferences"" />Preferences"
        ucPreferencesTab.Identifier = "nc_Preferences"
        plhTabs.Controls.Add(ucPreferencesTab)

        Dim ucOptionsTab As uc_Tab = DirectCast(LoadControl(ResolveUrl("~" & Me.ModuleDirectory & "controls/uc_Tab.ascx")), uc_Tab)
        ucOptionsTab.TabText = "<img src=""" & Me.ModuleDirectory & "images/tab_settings.png"" alt=""Options"" />Optionen"
        ucOptionsTab.Identifier = "nc_Options"
        plhTabs.Controls.Add(ucOptionsTab)
    End Sub

    Private Sub SelectTab(ByVal index As Integer)
        ' Stores the tab index in a text box so it is posted back with the form. For example, with
        ' locales en-US and de-DE, selecting de-DE stores "1".
        txtSelectedTab.Text = index.ToString
    End Sub

    Private Sub BindEditors()
        Dim ci As Globalization.CultureInfo
        For i As Integer = 0 To Me.SupportedLocales.Count - 1
            ci = Globalization.CultureInfo.CreateSpecificCulture(DirectCast(Me.SupportedLocales(i).Value, DotNetNuke.Services.Localization.Locale).Code)

            ' Each editor is wrapped in a div whose id is "tab_" plus the culture name, for
            ' example "tab_de-DE". BindTabs uses the same culture name as the tab identifier.
            plhEditors.Controls.Add(New LiteralControl("<div id=""tab_" & ci.Name & """>"))

            Dim ucEditor As uc_Editor = DirectCast(LoadControl(ResolveUrl("~" & Me.ModuleDirectory & "controls/uc_Editor.ascx")), uc_Editor)
            ucEditor.Locale = ci.Name
            ' Editors start with the role read from Options during Init and version 1. BindData
            ' replaces both when it binds stored content.
            ucEditor.Role = Me.CurrentRole
            ucEditor.ModuleId = Me.ModuleId
            ucEditor.LCID = CStr(ci.LCID)
            ucEditor.Version = 1

            ' Handlers are attached on every request, because dynamically added controls lose them
            ' between requests.
            AddHandler ucEditor.ContentDeleted, AddressOf Me.Content_Deleted
            AddHandler ucEditor.ContentLoaded, AddressOf Me.Content_Loaded
            plhEditors.Controls.Add(ucEditor)

            plhEditors.Controls.Add(New LiteralControl("</div>"))
        Next
    End Sub

#End Region

End Class
