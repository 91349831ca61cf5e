''' <summary>
''' Holds one log entry for a content item, with its id, author, date, comments and module. It also
''' holds title, content, version and locale read from a joined row. Through DotNetNuke's
''' IHydratable, Fill copies an IDataReader row into the fields, and KeyID maps onto EntryId. Title,
''' Content, Version and Locale have no setters, so only Fill can set them.
''' </summary>
Public Class ContentLogInfo
    'Implements interface for storing Info object
    Implements DotNetNuke.Entities.Modules.IHydratable

    'local property declarations
    Dim _entryId As Integer
    Dim _contentId As Integer
    Dim _createdDate As DateTime
    Dim _createdBy As Integer
    Dim _userComment As String
    Dim _comment As String
    Dim _moduleId As Integer


    ''' <summary>
    ''' These back the read-only properties and are written only by Fill.
    ''' </summary>
    Dim _title As String
    Dim _content As String
    Dim _version As Integer
    Dim _locale As String

    'Property declarations
    Public Property EntryId() As Integer
        Get
            Return _entryId
        End Get
        Set(ByVal Value As Integer)
            _entryId = Value
        End Set
    End Property

    Public Property ContentId() As Integer
        Get
            Return _contentId
        End Get
        Set(ByVal Value As Integer)
            _contentId = Value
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

    Public Property CreatedBy() As Integer
        Get
            Return _createdBy
        End Get
        Set(ByVal Value As Integer)
            _createdBy = Value
        End Set
    End Property

    Public Property UserComment() As String
        Get
            Return _userComment
        End Get
        Set(ByVal Value As String)
            _userComment = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal Value As String)
            _comment = value
        End Set
    End Property


    Public Property ModuleId() As Integer
        Get
            Return _moduleId
        End Get
        Set(ByVal Value As Integer)
            _moduleId = value
        End Set
    End Property

    'Non-Property properties from join
    Public ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property Content() As String
        Get
            Return _content
        End Get
    End Property

    Public ReadOnly Property Version() As Integer
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property Locale() As String
        Get
            Return _locale
        End Get
    End Property


    'Public method to populate info object based on IDataReader
    Public Sub Fill(ByVal dr As IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill
        ' Each column is read in its own Try. A missing column, a DBNull or a wrong type leaves
        ' that field at its default (0, Nothing or DateTime.MinValue), and the remaining columns
        ' still load.
        Try : Me.ContentId = CType(dr("ContentId"), Integer) : Catch : End Try
        Try : Me.CreatedDate = CType(dr("CreatedDate"), DateTime) : Catch : End Try
        Try : Me.CreatedBy = CType(dr("CreatedBy"), Integer) : Catch : End Try
        Try : Me.UserComment = CType(dr("UserComment"), String) : Catch : End Try
        Try : Me.Comment = CType(dr("Comment"), String) : Catch : End Try
        Try : Me.ModuleId = CType(dr("ModuleId"), Integer) : Catch : End Try

        Try : Me.EntryId = CType(dr("EntryId"), Integer) : Catch : End Try
        ' Assigns the backing fields directly because these properties are read-only.
        Try : Me._content = CType(dr("Content"), String) : Catch : End Try
        Try : Me._title = CType(dr("Title"), String) : Catch : End Try
        Try : Me._locale = CType(dr("Locale"), String) : Catch : End Try
        Try : Me._version = CType(dr("Version"), Integer) : Catch : End Try


    End Sub

    'Implement interface property for object recall
    Public Property KeyID() As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
        Get
            ' KeyID and EntryId are the same value, both when read and when set.
            Return Me.EntryId
        End Get
        Set(ByVal Value As Integer)
            Me.EntryId = Value
        End Set
    End Property
End Class
