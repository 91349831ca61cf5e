' A preferences panel that lets the user choose whether all locales or only enabled ones are
' listed, and pick a fallback locale, stored in the personalization profile under "NC_SETTINGS".
' On the first request it fills the fallback dropdown and preselects both controls from
' ShowAllLocales and DefaultFallback. Captions are set from the local resource file on every
' request. Clicking update writes the profile, shows a result message, then raises
' PreferencesUpdated so a host can react.
Imports DotNetNuke.Services
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization


Partial Public Class uc_Preferences
    Inherits ContentBase

#Region "Private Declarations"


#End Region

#Region "Events"
    Public Event PreferencesUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region


#Region "Controls"

#End Region

#Region "Properties"

    Public ReadOnly Property LocalResourceFile() As String

        Get
            ' Every GetString call in this class resolves its keys against this path under
            ' ModuleDirectory.
            Return ModuleDirectory & "controls/App_LocalResources/uc_Preferences.ascx"
        End Get

    End Property





#End Region

#Region "Private Properties and Methods"


#End Region

#Region "Public Properties and Methods"

    ''' <summary>
    ''' Title, Content and Identifier each start as DotNetNuke's null string until a host assigns
    ''' them.
    ''' </summary>
    Private _title As String = Null.NullString
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Private _content As String = Null.NullString
    Public Property Content() As String
        Get
            Return _content
        End Get
        Set(ByVal Value As String)
            _content = Value
        End Set
    End Property

    Private _identifier As String = Null.NullString
    Public Property Identifier() As String
        Get
            Return _identifier
        End Get
        Set(ByVal Value As String)
            _identifier = Value
        End Set
    End Property

#End Region

#Region "Event Handlers"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Binding only on the first request keeps the user's posted selections from being
        ' overwritten before the click handler reads them.
        If Not Page.IsPostBack Then
            BindFallbackLocales(Me.drpFallbackLocalePref)
            BindSettings()
        End If
        ' Captions are set on every request, postbacks included.
        LocalizeForm()
        
    End Sub

    Private Sub cmdUpdatePreferences_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdatePreferences.Click
        UpdateSettings()
        ' Raised even after a failed save, because UpdateSettings catches its own errors.
        RaiseEvent PreferencesUpdated(Me, New System.EventArgs)
    End Sub


#End Region


#Region "Methods"

    Private Sub BindSettings()
        If ShowAllLocales = True Then
            ' Index 1 is the "AllLocales" item and index 0 the "EnabledLocales" item, matching
            ' LocalizeForm.
            rblShowLocales.SelectedIndex = 1
        Else
            rblShowLocales.SelectedIndex = 0
        End If

        ' "NONE" is what UpdateSettings stores when no fallback is chosen, so the dropdown keeps
        ' its default item.
        If Not DefaultFallback = "NONE" Then
            Try
                ' ASP.NET throws if the stored value is not in the list; it is swallowed so the
                ' selection simply stays unchanged.
                drpFallbackLocalePref.SelectedValue = DefaultFallback
            Catch
            End Try
        End If
    End Sub

    Private Sub UpdateSettings()
        Try
            If rblShowLocales.SelectedIndex = 0 Then
                Personalization.Personalization.SetProfile("NC_SETTINGS", "SHOW_ALL_LOCALES", "FALSE")
            Else
                Personalization.Personalization.SetProfile("NC_SETTINGS", "SHOW_ALL_LOCALES", "TRUE")
            End If

            ' Index 0 is the "NoFallback" item, so only a later item saves its value; choosing
            ' index 0 saves "NONE".
            If drpFallbackLocalePref.SelectedIndex > 0 Then
                Personalization.Personalization.SetProfile("NC_SETTINGS", "DEFAULT_FALLBACK", Me.drpFallbackLocalePref.SelectedValue)
            Else
                Personalization.Personalization.SetProfile("NC_SETTINGS", "DEFAULT_FALLBACK", "NONE")
            End If

            lblResult.Text = DotNetNuke.Services.Localization.Localization.GetString("UpdateSettingsComplete", LocalResourceFile)

        Catch ex As Exception
            ' Any exception from the profile writes shows this message instead of propagating.
            lblResult.Text = DotNetNuke.Services.Localization.Localization.GetString("UpdateSettingsError", LocalResourceFile)
        End Try
    End Sub

    Private Sub LocalizeForm()

        lblLocales.Text = DotNetNuke.Services.Localization.Localization.GetString("lblLocales", LocalResourceFile)
        rblShowLocales.Items(0).Text = DotNetNuke.Services.Localization.Localization.GetString("EnabledLocales", LocalResourceFile)
        rblShowLocales.Items(1).Text = DotNetNuke.Services.Localization.Localization.GetString("AllLocales", LocalResourceFile)
        cmdUpdatePreferences.Text = DotNetNuke.Services.Localization.Localization.GetString("cmdUpdatePreferences", LocalResourceFile)
        lblPrefHead.Text = DotNetNuke.Services.Localization.Localization.GetString("lblPrefHead", LocalResourceFile)
        lblFallbackLocalePref.Text = DotNetNuke.Services.Localization.Localization.GetString("lblFallbackLocalePref", LocalResourceFile)
        drpFallbackLocalePref.Items(0).Text = DotNetNuke.Services.Localization.Localization.GetString("NoFallback", LocalResourceFile)
       

    End Sub
#End Region

End Class
