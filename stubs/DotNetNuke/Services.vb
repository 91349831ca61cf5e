' Stand-in for the CMS host's API (DotNetNuke.Services): localization from the .resx files
' beside the controls and web.config's locales, per-user personalization, search items, the
' portal's file store (kept in MariaDB) and module error display.
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Users

Namespace DotNetNuke.Services.Localization

    Public Class Locale
        Public Property Code As String
        Public Property Text As String
    End Class

    ''' <summary>Locales by code; Item(index) gives the code as Key and the Locale as Value.</summary>
    Public Class LocaleCollection
        Inherits Specialized.NameObjectCollectionBase

        Default Public ReadOnly Property Item(ByVal index As Integer) As DictionaryEntry
            Get
                Return New DictionaryEntry(BaseGetKey(index), BaseGet(index))
            End Get
        End Property

        Public Sub Add(ByVal key As String, ByVal value As Object)
            BaseAdd(key, value)
        End Sub
    End Class

    Public Class Localization

        Private Shared ReadOnly _files As New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>Locales listed in web.config ("SupportedLocales"), enabled or not.</summary>
        Public Shared Function GetSupportedLocales() As LocaleCollection
            Return Locales("SupportedLocales")
        End Function

        ''' <summary>Locales listed in web.config ("EnabledLocales").</summary>
        Public Shared Function GetEnabledLocales() As LocaleCollection
            Return Locales("EnabledLocales")
        End Function

        Private Shared Function Locales(ByVal setting As String) As LocaleCollection
            Dim result As New LocaleCollection
            For Each code As String In If(ConfigurationManager.AppSettings(setting), "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                result.Add(code.Trim, New Locale With {.Code = code.Trim, .Text = New Globalization.CultureInfo(code.Trim).DisplayName})
            Next
            Return result
        End Function

        ''' <summary>
        ''' The value of the key in ResourceFileRoot & ".resx" (a virtual path), Nothing when
        ''' missing. A key without "." is read as key & ".Text".
        ''' </summary>
        Public Shared Function GetString(ByVal name As String, ByVal ResourceFileRoot As String) As String
            If name Is Nothing Then Return Nothing
            If Not name.Contains(".") Then name &= ".Text"
            Dim path As String
            ' DNN also tries the culture's own file and the shared resources before giving up;
            ' this stub reads only the neutral .resx and caches it by path for the life of the
            ' process, so a file edited after its first read is not reloaded.
            If HttpContext.Current IsNot Nothing Then
                path = HttpContext.Current.Server.MapPath(ResourceFileRoot & ".resx")
            Else
                path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ResourceFileRoot.TrimStart("/"c) & ".resx")
            End If
            Dim values As Dictionary(Of String, String) = Nothing
            SyncLock _files
                If Not _files.TryGetValue(path, values) Then
                    values = New Dictionary(Of String, String)
                    If IO.File.Exists(path) Then
                        Dim doc As New XmlDocument
                        doc.Load(path)
                        For Each node As XmlElement In doc.SelectNodes("/root/data")
                            values(node.GetAttribute("name")) = node.SelectSingleNode("value").InnerText
                        Next
                    End If
                    _files(path) = values
                End If
            End SyncLock
            Dim value As String = Nothing
            values.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>Each column header text is taken as a key (& ".Header") where the file holds it.</summary>
        Public Shared Sub LocalizeDataGrid(ByRef grid As DataGrid, ByVal ResourceFile As String)
            For Each column As DataGridColumn In grid.Columns
                Dim text As String = GetString(column.HeaderText & ".Header", ResourceFile)
                If text IsNot Nothing Then column.HeaderText = text
            Next
        End Sub

    End Class

End Namespace

Namespace DotNetNuke.Services.Personalization

    ''' <summary>Settings of the current user, kept in the host's Profile table.</summary>
    Public Class Personalization

        Public Shared Function GetProfile(ByVal NamingContainer As String, ByVal Key As String) As Object
            Dim rows As DataRowCollection = Db.Rows("SELECT SettingValue FROM Profile WHERE UserId = @p0 AND NamingContainer = @p1 AND SettingKey = @p2", UserController.GetCurrentUserInfo().UserID, NamingContainer, Key).Rows
            If rows.Count = 0 Then Return Nothing
            Return rows(0)(0)
        End Function

        Public Shared Sub SetProfile(ByVal NamingContainer As String, ByVal Key As String, ByVal Value As Object)
            Db.Execute("REPLACE INTO Profile (UserId, NamingContainer, SettingKey, SettingValue) VALUES (@p0, @p1, @p2, @p3)", UserController.GetCurrentUserInfo().UserID, NamingContainer, Key, Convert.ToString(Value))
        End Sub

    End Class

End Namespace

Namespace DotNetNuke.Services.Search

    Public Interface ISearchable
        Function GetSearchItems(ByVal ModInfo As DotNetNuke.Entities.Modules.ModuleInfo) As SearchItemInfoCollection
    End Interface

    Public Class SearchItemInfo
        Public Property Title As String
        Public Property Description As String
        Public Property Author As Integer
        Public Property PubDate As DateTime
        Public Property ModuleId As Integer
        Public Property SearchKey As String
        Public Property Content As String
        Public Property GUID As String
        Public Property ImageFileId As Integer

        Public Sub New(ByVal Title As String, ByVal Description As String, ByVal Author As Integer, ByVal PubDate As DateTime, ByVal ModuleID As Integer, ByVal SearchKey As String, ByVal Content As String, ByVal Guid As String, ByVal Image As Integer)
            Me.Title = Title
            Me.Description = Description
            Me.Author = Author
            Me.PubDate = PubDate
            Me.ModuleId = ModuleID
            Me.SearchKey = SearchKey
            Me.Content = Content
            Me.GUID = Guid
            Me.ImageFileId = Image
        End Sub
    End Class

    Public Class SearchItemInfoCollection
        Inherits List(Of SearchItemInfo)
    End Class

End Namespace

Namespace DotNetNuke.Services.FileSystem

    Public Class FileInfo
        Public Property FileId As Integer
        Public Property PortalId As Integer
        ''' <summary>Relative to the portal's home folder, "" or ending in "/".</summary>
        Public Property Folder As String = ""
        Public Property FileName As String
    End Class

    ''' <summary>The portal's file store: files under the home folder with lasting ids.</summary>
    Public Class FileController

        ''' <summary>FilePath is relative to the home folder, e.g. "img/a.jpg".</summary>
        Public Function GetFile(ByVal FilePath As String, ByVal PortalId As Integer) As FileInfo
            Dim folder As String = ""
            If FilePath.Contains("/") Then folder = FilePath.Substring(0, FilePath.LastIndexOf("/") + 1)
            Return Find(PortalId, folder, FilePath.Substring(folder.Length))
        End Function

        Public Function GetFileById(ByVal FileId As Integer, ByVal PortalId As Integer) As FileInfo
            Return Load(Db.Rows("SELECT * FROM Files WHERE PortalId = @p0 AND FileId = @p1", PortalId, FileId))
        End Function

        Friend Shared Function Find(ByVal PortalId As Integer, ByVal Folder As String, ByVal FileName As String) As FileInfo
            Return Load(Db.Rows("SELECT * FROM Files WHERE PortalId = @p0 AND Folder = @p1 AND FileName = @p2", PortalId, Folder, FileName))
        End Function

        Private Shared Function Load(ByVal table As DataTable) As FileInfo
            If table.Rows.Count = 0 Then Return Nothing
            Dim row As DataRow = table.Rows(0)
            Return New FileInfo With {.FileId = CInt(row("FileId")), .PortalId = CInt(row("PortalId")), .Folder = CStr(row("Folder")), .FileName = CStr(row("FileName"))}
        End Function

    End Class

End Namespace

Namespace DotNetNuke.Services.Exceptions

    Public Module Exceptions

        ''' <summary>Shows the error in place of the module's content and writes it to the log.</summary>
        Public Sub ProcessModuleLoadException(ByVal ctrl As Control, ByVal exc As Exception)
            ' DNN writes the error to its event log; this stub only prints it to standard error
            ' and shows the raw message inside the module.
            Console.Error.WriteLine(exc.ToString())
            ctrl.Controls.Add(New LiteralControl("<div class=""NormalRed"">" & HttpUtility.HtmlEncode(exc.Message) & "</div>"))
        End Sub

    End Module

End Namespace
