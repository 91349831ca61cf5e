' A user control that edits one content item's title, rich text and published flag, and shows a
' history of log entries for that item. The host first sets Title, Content, IsPublished, ModuleId,
' Locale, Role and Version. Page_Load then localizes the labels, and on the first request BindData
' copies those values into the controls and binds the history repeater. Later the host reads the
' Selected* properties and calls MatchContent to learn what the user changed. History rows call
' the Get* helpers to format themselves, and their link buttons raise ContentLoaded or
' ContentDeleted through ContentChangedEventArgs.
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Search
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports DotNetNuke.Entities.Users
Imports System.Web.UI.HtmlControls
Imports DotNetNuke.UI.UserControls

Public Class uc_Editor
    Inherits ContentBase

#Region "Event Handling"

    ''' <summary>
    ''' The signature for ContentLoaded. ContentDeleted declares the same parameters inline.
    ''' </summary>
    Public Delegate Sub ContentenLoadedEventHandler(ByVal sender As Object, ByVal e As ContentChangedEventArgs)

    Public Event ContentLoaded As ContentenLoadedEventHandler
    Public Event ContentDeleted(ByVal sender As Object, ByVal e As ContentChangedEventArgs)

#End Region

#Region "Private Members"

    Private _title As String = Null.NullString
    Private _content As String = Null.NullString
    Private _locale As String = Null.NullString
    ''' <summary>
    ''' A new editor starts with the published box checked unless the host sets this to False.
    ''' </summary>
    Private _ispublished As Boolean = True
    Private _role As String = Null.NullString
    Private _moduleId As Integer
    ''' <summary>
    ''' The version is held as a string and converted on each read of Version.
    ''' </summary>
    Private _version As String
    Private _lcid As String

#End Region

#Region "Protected Members"

    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkIsPublished As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ctlContent As Global.DotNetNuke.UI.UserControls.TextEditor
    Protected WithEvents lblComment As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents txtComment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlHistory As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblShowHistory As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents rptHistory As Global.System.Web.UI.WebControls.Repeater

#End Region

#Region "Properties"

    Public ReadOnly Property LocalResourceFile() As String
        Get
            ' The resource file for every Localization.GetString call in this control, including
            ' the ones the history rows make through GetText, GetComment and GetDate.
            Return ModuleDirectory & "controls/App_LocalResources/uc_Editor.ascx"
        End Get
    End Property

    Public Property Version() As Integer
        Get
            ' The current version. GetToolsVisibility and GetRowCss compare each history row's
            ' version against it.
            Return CInt(_version)
        End Get
        Set(ByVal value As Integer)
            _version = CStr(value)
        End Set
    End Property

    Public Property ModuleId() As Integer
        Get
            Return _moduleId
        End Get
        Set(ByVal value As Integer)
            _moduleId = value
        End Set
    End Property

    Public Property Role() As String
        Get
            Return _role
        End Get
        Set(ByVal value As String)
            _role = value
        End Set
    End Property

    Public Property Title() As String
        Get

            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    ''' <summary>
    ''' Each Selected* property reads the live control, so it reflects what was posted. Any
    ''' exception is swallowed and Null.NullString is returned instead.
    ''' </summary>
    Public ReadOnly Property SelectedTitle() As String
        Get
            Try
                Return txtTitle.Text
            Catch
            End Try
            Return Null.NullString
        End Get
    End Property

    Public ReadOnly Property SelectedComment() As String
        Get
            Try
                Return txtComment.Text
            Catch
            End Try
            Return Null.NullString
        End Get
    End Property

    Public ReadOnly Property SelectedContent() As String
        Get
            Try
                Return ctlContent.Text
            Catch
            End Try
            Return Null.NullString
        End Get
    End Property

    ''' <summary>
    ''' Reads the checkbox as the user left it, while IsPublished is only the value that BindData
    ''' pushes into the checkbox.
    ''' </summary>
    Public ReadOnly Property ContentIsVisible() As Boolean
        Get
            Try
                Return chkIsPublished.Checked
            Catch
            End Try
            Return False
        End Get
    End Property

    Public Property IsPublished() As Boolean
        Get
            Return _ispublished
        End Get
        Set(ByVal value As Boolean)
            _ispublished = value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return _content
        End Get
        Set(ByVal value As String)
            _content = value
        End Set
    End Property

    Public Property Locale() As String
        Get
            Return _locale
        End Get
        Set(ByVal value As String)
            _locale = value
        End Set
    End Property

    Public Property LCID() As String
        Get
            Return _lcid
        End Get
        Set(ByVal value As String)
            _lcid = value
        End Set
    End Property

#End Region

#Region "Event Handler"

    ''' <summary>
    ''' Handles the Load event of the Page object.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Localize the Form
        LocalizeForm()

        ' Binding only on the first request stops the host's properties from overwriting what the
        ' user typed before a postback.
        If (Not Page.IsPostBack) Then
            BindData()
        End If
    End Sub

    ''' <summary>
    ''' Lets the host rebind on demand, for example after it has loaded another version into Title
    ''' and Content during a postback.
    ''' </summary>
    Public Sub BindControl()
        BindData()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' ContentChanged is set when the decoded editor text or the title differs from objContent.
    ''' AttributesChanged is set only when the published flag differs.
    ''' </summary>
    Public Sub MatchContent(ByVal objContent As ContentInfo, ByRef ContentChanged As Boolean, ByRef AttributesChanged As Boolean)

        ContentChanged = False
        AttributesChanged = False

        ' An editor that counts as blank reports no change at all, even if the title or the
        ' published flag were edited.
        If IsEmpty() Then
            ContentChanged = False
            AttributesChanged = False
            Return
        End If

        If objContent.Content <> Server.HtmlDecode(ctlContent.Text) Or objContent.Title <> txtTitle.Text Then
            ContentChanged = True
        End If

        If objContent.IsPublished <> chkIsPublished.Checked Then
            AttributesChanged = True
        End If

    End Sub

    Private Function IsEmpty() As Boolean

        ' The text is HTML-decoded once, lowercased and compared with common placeholder markup.
        ' For example, raw "&nbsp;" decodes to a non-breaking space, which Trim removes, so the
        ' final empty test makes it count as blank.
        If Server.HtmlDecode(ctlContent.Text).ToLower = "<p>&#160;</p>" Or Server.HtmlDecode(ctlContent.Text).ToLower = "<p>&nbsp;</p>" Or Server.HtmlDecode(ctlContent.Text).ToLower = "<div>&#160;</div>" Or Server.HtmlDecode(ctlContent.Text).ToLower = "<div>&nbsp;</div>" Or Server.HtmlDecode(ctlContent.Text).ToLower = "&#160;" Or Server.HtmlDecode(ctlContent.Text).ToLower = "&nbsp;" Or Server.HtmlDecode(ctlContent.Text).ToLower.Trim = "" Then
            Return True
        End If

        Return False

    End Function

    Public Function GetDate(ByVal strDate As String) As String
        ' Convert.ToDateTime parses with the current culture and throws on an unparsable string. A
        ' date that falls on today's calendar day fills the "today" format with the time only; any
        ' other date fills the "date" format with the date as {0} and the time as {1}.
        Dim dtmLogDate As DateTime = Convert.ToDateTime(strDate)

        If dtmLogDate.Date = DateTime.Now.Date Then
            Return String.Format(Localization.GetString("today", LocalResourceFile), dtmLogDate.ToShortTimeString)
        Else
            Return String.Format(Localization.GetString("date", LocalResourceFile), dtmLogDate.ToShortDateString, dtmLogDate.ToShortTimeString)
        End If

    End Function

    Public Function GetComment(ByVal strComment As String, ByVal strUserComment As String) As String
        ' With no user comment, the stored comment is treated as a resource key and localized.
        ' This is how system entries such as visibility changes get their text.
        If strUserComment = "" Then
            Return Localization.GetString(strComment, LocalResourceFile)
        Else
            Return strUserComment
        End If

    End Function

    Public Function GetVersionVisibility(ByVal strComment As String) As Boolean
        ' Log rows that only record a visibility toggle hide their version details.
        If (strComment = Constants.CONTENT_MADE_HIDDEN) Or (strComment = Constants.CONTENT_MADE_VISIBLE) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Tools are hidden on visibility-toggle rows and on the row of the current version. With
    ''' Version = 3, row "3" gives False and row "2" gives True. A non-numeric version throws.
    ''' </summary>
    Public Function GetToolsVisibility(ByVal strVersion As String, ByVal strComment As String) As Boolean
        If (strComment = Constants.CONTENT_MADE_HIDDEN) Or (strComment = Constants.CONTENT_MADE_VISIBLE) Then
            Return False
        Else

            If Convert.ToInt32(strVersion) = Version Then
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Only the row of the current version gets the highlight class. Toggle rows always get the
    ''' plain class.
    ''' </summary>
    Public Function GetRowCss(ByVal strVersion As String, ByVal strComment As String) As String
        If (strComment = Constants.CONTENT_MADE_HIDDEN) Or (strComment = Constants.CONTENT_MADE_VISIBLE) Then
            Return "nc_history_cell"
        End If

        If Convert.ToInt32(strVersion) = Version Then
            Return "nc_history_active"
        Else
            Return "nc_history_cell"
        End If

    End Function

    ''' <summary>
    ''' The id is parsed with Convert.ToInt32, which throws on non-numeric text. A user not found in
    ''' this portal shows as "n/a".
    ''' </summary>
    Public Function GetUser(ByVal UserId As String) As String
        Dim intUser As Integer = Convert.ToInt32(UserId)
        Dim objUser As UserInfo

        objUser = UserController.GetUser(PortalId, intUser, False)

        If Not objUser Is Nothing Then
            Return objUser.DisplayName
        Else
            Return "n/a"
        End If
    End Function

    Public Function GetText(ByVal strText As String) As String
        Return Localization.GetString(strText, LocalResourceFile)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Called on every request, including postbacks, so the labels are always set.
    ''' </summary>
    Private Sub LocalizeForm()

        lblComment.Text = Localization.GetString("lblComment", LocalResourceFile)
        lblTitle.Text = Localization.GetString("lblTitle", LocalResourceFile)
        chkIsPublished.Text = Localization.GetString("chkIsPublished", LocalResourceFile)
        lblShowHistory.Text = Localization.GetString("lblShowHistory", LocalResourceFile)

    End Sub


    Private Sub FixFCKAjax(ByVal TextEditorType As Type)

        ' Fix for compatibility with AJAX in DNN 4.6
        'Don't re-Fix it for DNN 4.8, or will raise some odd reload of the page, after the Ajax call has been processed
        ' It is still here only for compatibility
        If (AJAX.IsInstalled() AndAlso (TextEditorType.FullName.ToLower().Contains("fckhtmleditorprovider"))) Then
            Dim manager As ScriptManager = ScriptManager.GetCurrent(Me.Page)
            If manager IsNot Nothing Then
                Dim script As String = "for ( var i = 0; i < parent.frames.length; ++i ) if ( parent.frames[i].FCK ) parent.frames[i].FCK.UpdateLinkedField();"
                ' The fixed key "FCKAjaxHack" means the submit statement is registered only once
                ' per page for this type. Before each submit it copies every frame's FCK text into
                ' its linked field.
                ScriptManager.RegisterOnSubmitStatement(Me.Page, Me.GetType(), "FCKAjaxHack", script)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each control assignment sits in its own Try, so a failure setting one control does not skip
    ''' the others or the history binding.
    ''' </summary>
    Private Sub BindData()

        'Title
        Try
            txtTitle.Text = Title
        Catch
        End Try

        'Content
        Try
            ctlContent.Text = Content

        Catch
        End Try

        'Is Published ?
        Try
            chkIsPublished.Checked = IsPublished
        Catch
        End Try

        Dim objContController As New ContentController
        ' Log entries are filtered by module, locale and role. The history panel is hidden
        ' entirely when there are none.
        Dim objLogEntries As List(Of ContentLogInfo) = objContController.GetLogEntries(ModuleId, Locale, Role)

        If objLogEntries.Count > 0 Then
            pnlHistory.Visible = True
            rptHistory.DataSource = objLogEntries
            rptHistory.DataBind()
        Else
            pnlHistory.Visible = False
        End If

    End Sub

    Public Sub cmdLoad_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' CommandArgument is "version|locale". For example, "4|en-US" raises ContentLoaded with
        ' version 4 and locale en-US. An argument without a pipe throws when index 1 is read.
        Dim strArg As String = CType(sender, LinkButton).CommandArgument
        Dim intVersion As Integer = Convert.ToInt32(strArg.Split("|"c)(0))
        Dim strLocale As String = strArg.Split("|"c)(1)

        RaiseEvent ContentLoaded(Me, New ContentChangedEventArgs(intVersion, Null.NullInteger, strLocale))

    End Sub

    Public Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' CommandArgument is "id|locale" here. The version is set to Null.NullInteger to mark the
        ' event as a delete.
        Dim strArg As String = CType(sender, LinkButton).CommandArgument
        Dim intId As Integer = Convert.ToInt32(strArg.Split("|"c)(0))
        Dim strLocale As String = strArg.Split("|"c)(1)

        RaiseEvent ContentDeleted(Me, New ContentChangedEventArgs(Null.NullInteger, intId, strLocale))

    End Sub

#End Region


End Class
