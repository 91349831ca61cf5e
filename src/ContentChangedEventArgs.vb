' Carries a version number, a content id and a locale from the editor control to whoever handles
' its ContentLoaded and ContentDeleted events. A load fills the version and leaves the content id
' as Null.NullInteger, and a delete does the reverse.
Imports DotNetNuke.Data
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.Services.Localization
Imports Microsoft.VisualBasic
Imports System

Public Class ContentChangedEventArgs

    Private _newversion As Integer
    Private _contentid As Integer
    Private _locale As String

    ''' <summary>
    ''' The arguments are stored as given. A handler tells a load from a delete by which of the two
    ''' numbers is Null.NullInteger.
    ''' </summary>
    Public Sub New(ByVal NewVersion As Integer, ByVal ContentId As Integer, ByVal Locale As String)
        _newversion = NewVersion
        _contentid = ContentId
        _locale = Locale
    End Sub

    Public Property Locale() As String
        Get
            Return _locale
        End Get
        Set(ByVal value As String)
            _locale = value
        End Set
    End Property

    Public Property ContentId() As Integer
        Get
            Return _contentid
        End Get
        Set(ByVal value As Integer)
            _contentid = value
        End Set
    End Property

    Public Property NewVersion() As Integer
        Get
            Return _newversion
        End Get
        Set(ByVal value As Integer)
            _newversion = value
        End Set
    End Property

End Class
