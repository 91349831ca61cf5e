Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Partial Public Class uc_Tab
    Inherits ContentBase

#Region "Controls"

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' TabText defaults to Null.NullString, and Page_Load copies whatever value it holds into
    ''' lblText without any check.
    ''' </summary>
    Private _tabtext As String = Null.NullString
    Public Property TabText() As String
        Get
            Return _tabtext
        End Get
        Set(ByVal Value As String)
            _tabtext = Value
        End Set
    End Property

    ''' <summary>
    ''' Identifier is appended to the "tab_" prefix for both the link target and its tooltip, so the
    ''' host must set it before this control's Load event runs.
    ''' </summary>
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

#Region "Private Properties"

#End Region

#Region "Event Handlers"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

    End Sub

    ''' <summary>
    ''' The link targets an in-page anchor: Identifier "news" gives "#tab_news" with tooltip
    ''' "tab_news". An empty Identifier yields "#tab_".
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both properties are read only here, so assigning them after Load has no effect on the
        ' rendered label or link.
        Me.lblText.Text = TabText
        ' The URL and the tooltip use the same prefix, so the tooltip always equals the anchor
        ' name without the leading "#".
        Me.lnkTab.NavigateUrl = "#tab_" & Identifier
        Me.lnkTab.ToolTip = "tab_" & Identifier
    End Sub

#End Region

#Region "Private Methods"

    Private Sub CreateTab()

    End Sub

#End Region

#Region "Public Methods"


#End Region

End Class
