' Carries one content item of a module, and CBO builds it from a data reader through IHydratable.
' Fill reads each column in its own Try block, so a missing or unconvertible column leaves only
' that field at its default while the rest still load. KeyID and ContentId share one backing
' field, so setting either changes both.
Imports System
Imports System.Data
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules


Public Class ContentInfo
    Implements IHydratable
    Private _contentId As Integer
    Private _moduleId As Integer
    Private _locale As String
    Private _title As String
    Private _content As String
    ''' <summary>
    ''' Role text that GetSearchItems filters on through ContentCollection, for example "GENERIC".
    ''' </summary>
    Private _role As String
    Private _priority As Integer
    Private _createdBy As Integer
    ''' <summary>
    ''' Set to the current time on import; otherwise the caller supplies it and it is stored as
    ''' given.
    ''' </summary>
    Private _createdDate As DateTime
    ''' <summary>
    ''' Drives the visible/hidden log comment written by UpdateContent.
    ''' </summary>
    Private _isPublished As Boolean
    ''' <summary>
    ''' Not exported, so imported items keep the default False.
    ''' </summary>
    Private _isFallback As Boolean
    Private _version As Integer

    ''' <summary>
    ''' Parameterless constructor that CBO uses to create an instance before calling Fill.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property ContentId() As Integer
        Get
            Return _contentId
        End Get
        Set(ByVal Value As Integer)
            _contentId = Value
        End Set
    End Property
    Public Property ModuleId() As Integer
        Get
            Return _moduleId
        End Get
        Set(ByVal Value As Integer)
            _moduleId = Value
        End Set
    End Property
    Public Property Locale() As String
        Get
            Return _locale
        End Get
        Set(ByVal Value As String)
            _locale = Value
        End Set
    End Property
    Public Property Content() As String
        Get
            Return _content
        End Get
        Set(ByVal Value As String)
            _content = Value
        End Set
    End Property
    ''' <summary>
    ''' An unset title is stored as a database null, and Fill reads a null title back as an empty
    ''' string.
    ''' </summary>
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property
    Public Property Role() As String
        Get
            Return _role
        End Get
        Set(ByVal Value As String)
            _role = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return _priority
        End Get
        Set(ByVal Value As Integer)
            _priority = Value
        End Set
    End Property
    Public Property CreatedBy() As Integer
        Get
            Return _createdBy
        End Get
        Set(ByVal Value As Integer)
            _createdBy = Value
        End Set
    End Property
    Public Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
        Set(ByVal Value As DateTime)
            _createdDate = Value
        End Set
    End Property
    Public Property IsPublished() As Boolean
        Get
            Return _isPublished
        End Get
        Set(ByVal Value As Boolean)
            _isPublished = Value
        End Set
    End Property
    Public Property IsFallback() As Boolean
        Get
            Return _isFallback
        End Get
        Set(ByVal Value As Boolean)
            _isFallback = Value
        End Set
    End Property
    Public Property Version() As Integer
        Get
            Return _version
        End Get
        Set(ByVal Value As Integer)
            _version = Value
        End Set
    End Property
    ''' <summary>
    ''' Each column is read in its own Try so that one absent column does not stop the others; every
    ''' failure is silently ignored.
    ''' </summary>
    Public Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill

        'ModuleId
        Try
            ModuleId = Convert.ToInt32(dr("ModuleId"))
        Catch
        End Try
        'Locale
        Try
            ' Convert.ToString on a DBNull value returns an empty string, so null text columns
            ' load as "" rather than Nothing.
            Locale = Convert.ToString(dr("Locale"))
        Catch
        End Try
        'Content
        Try
            Content = Convert.ToString(dr("Content"))
        Catch
        End Try
        'Title
        Try
            Title = Convert.ToString(dr("Title"))
        Catch
        End Try
        'Role
        Try
            Role = Convert.ToString(dr("Role"))
        Catch
        End Try
        'Priority
        Try
            ' Convert.ToInt32 on DBNull throws, so a null Priority is caught and the field stays
            ' 0.
            Priority = Convert.ToInt32(dr("Priority"))
        Catch
        End Try
        'CreatedBy
        Try
            CreatedBy = Convert.ToInt32(dr("CreatedBy"))
        Catch
        End Try
        'CreatedDate
        Try
            CreatedDate = Convert.ToDateTime(dr("CreatedDate"))
        Catch
        End Try
        'IsPublished
        Try
            ' A null or non-boolean IsPublished leaves the field False, so such rows load as
            ' hidden.
            IsPublished = Convert.ToBoolean(dr("IsPublished"))
        Catch
        End Try
        'IsFallback
        Try
            IsFallback = Convert.ToBoolean(dr("IsFallback"))
        Catch
        End Try
        'Version
        Try
            Version = Convert.ToInt32(dr("Version"))
        Catch ex As Exception
        End Try
        'ContentId
        Try
            ' Read last; assigning ContentId also sets KeyID because both use _contentId.
            Me.ContentId = Convert.ToInt32(dr("ContentId"))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Alias of ContentId that the IHydratable contract requires.
    ''' </summary>
    Public Property KeyID() As Integer Implements IHydratable.KeyID
        Get
            Return _contentId
        End Get
        Set(ByVal Value As Integer)
            _contentId = Value
        End Set
    End Property
End Class
