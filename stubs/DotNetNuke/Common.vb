' Stand-in for the CMS host's API (DotNetNuke.Common): URL building and XML helpers that the
' module calls, written for the stand-in host site in stubs/site.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DotNetNuke.Entities.Portals

Namespace DotNetNuke.Common

    Public Class Globals

        ''' <summary>The site's virtual root without a trailing slash ("" at the root).</summary>
        Public Shared ReadOnly Property ApplicationPath() As String
            Get
                If HttpContext.Current Is Nothing Then Return ""
                Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
            End Get
        End Property

        Public Shared Function NavigateURL() As String
            Return NavigateURL(New PortalSettings().ActiveTab.TabID, "")
        End Function

        Public Shared Function NavigateURL(ByVal TabID As Integer) As String
            Return NavigateURL(TabID, "")
        End Function

        Public Shared Function NavigateURL(ByVal ControlKey As String) As String
            Return NavigateURL(New PortalSettings().ActiveTab.TabID, ControlKey)
        End Function

        Public Shared Function NavigateURL(ByVal ControlKey As String, ByVal AdditionalParameters() As String) As String
            Return NavigateURL(New PortalSettings().ActiveTab.TabID, ControlKey, AdditionalParameters)
        End Function

        ''' <summary>
        ''' The host page shows one module a request, named by mid; the current one is kept
        ''' unless the parameters name another.
        ''' </summary>
        Public Shared Function NavigateURL(ByVal TabID As Integer, ByVal ControlKey As String, ByVal ParamArray AdditionalParameters() As String) As String
            Dim url As String = ApplicationPath & "/Default.aspx?tabid=" & TabID
            If ControlKey <> "" Then url &= "&ctl=" & ControlKey
            Dim params As New List(Of String)(If(AdditionalParameters, New String() {}))
            Dim mid As String = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Request.QueryString("mid"))
            If mid <> "" AndAlso Not params.Exists(Function(p) p.ToLower.StartsWith("mid=")) Then params.Insert(0, "mid=" & mid)
            For Each p As String In params
                url &= "&" & p
            Next
            Return url
        End Function

        ''' <summary>"~/Default.aspx?tabid=n", the path that FriendlyUrl rewrites.</summary>
        Public Shared Function ApplicationURL(ByVal TabID As Integer) As String
            Return "~/Default.aspx?tabid=" & TabID
        End Function

        ''' <summary>Puts the page name in place of Default.aspx and keeps the query.</summary>
        Public Shared Function FriendlyUrl(ByVal tab As TabInfo, ByVal path As String, ByVal pageName As String) As String
            Dim query As String = ""
            If path.Contains("?") Then query = path.Substring(path.IndexOf("?"))
            Return ApplicationPath & "/" & pageName & query
        End Function

        ''' <summary>Protocol, alias and (kept) port of the portal, e.g. "http://127.0.0.1:8080".</summary>
        Public Shared Function GetPortalDomainName(ByVal strPortalAlias As String, ByVal Request As HttpRequest, ByVal blnAddHTTP As Boolean) As String
            Dim domain As String = strPortalAlias
            If blnAddHTTP Then domain = "http://" & domain
            Return domain
        End Function

        ''' <summary>Parses the XML and returns its first element of that name, or Nothing.</summary>
        Public Shared Function GetContent(ByVal Content As String, ByVal ContentType As String) As XmlNode
            Dim doc As New XmlDocument
            doc.LoadXml(Content)
            If doc.DocumentElement.Name = ContentType Then Return doc.DocumentElement
            Return doc.DocumentElement.SelectSingleNode("//" & ContentType)
        End Function

    End Class

End Namespace

Namespace DotNetNuke.Common.Utilities

    ''' <summary>The sentinels that stand for a database null.</summary>
    Public Class Null
        Public Shared ReadOnly Property NullInteger() As Integer
            Get
                Return -1
            End Get
        End Property

        Public Shared ReadOnly Property NullString() As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public Class CBO
        ''' <summary>Makes one T a row, filled through IHydratable.Fill, and closes the reader.</summary>
        Public Shared Function FillCollection(Of T As New)(ByVal dr As IDataReader, ByVal objToFill As List(Of T)) As List(Of T)
            Try
                While dr.Read()
                    Dim obj As New T
                    CType(CObj(obj), DotNetNuke.Entities.Modules.IHydratable).Fill(dr)
                    objToFill.Add(obj)
                End While
            Finally
                dr.Close()
            End Try
            Return objToFill
        End Function
    End Class

    Public Class HtmlUtils
        ''' <summary>Removes tags and entities, optionally punctuation, and folds white space.</summary>
        Public Shared Function Clean(ByVal HTML As String, ByVal RemovePunctuation As Boolean) As String
            If HTML Is Nothing Then Return ""
            Dim text As String = Regex.Replace(HTML, "<[^>]*>", " ")
            text = HttpUtility.HtmlDecode(text)
            If RemovePunctuation Then text = Regex.Replace(text, "[\p{P}]", " ")
            Return Regex.Replace(text, "\s+", " ")
        End Function

        ''' <summary>Cuts the text to MaxLength characters and appends Suffix when it was longer.</summary>
        Public Shared Function Shorten(ByVal txt As String, ByVal MaxLength As Integer, ByVal Suffix As String) As String
            If txt.Length > MaxLength Then Return txt.Substring(0, MaxLength) & Suffix
            Return txt
        End Function
    End Class

    Public Class XmlUtils
        Public Shared Function XMLEncode(ByVal HTML As String) As String
            If HTML Is Nothing Then Return ""
            Return System.Security.SecurityElement.Escape(HTML)
        End Function
    End Class

    Public Class FileSystemUtils
        ''' <summary>
        ''' Registers in the portal's file store every file under the home folder (a physical
        ''' path) that it does not hold yet.
        ''' </summary>
        Public Shared Sub Synchronize(ByVal PortalId As Integer, ByVal AdministratorRoleId As Integer, ByVal HomeDirectory As String)
            Dim root As String = IO.Path.GetFullPath(HomeDirectory.Replace("\", "/")).TrimEnd("/"c) & "/"
            For Each path As String In IO.Directory.GetFiles(root, "*", IO.SearchOption.AllDirectories)
                Dim relative As String = path.Substring(root.Length)
                Dim folder As String = ""
                If relative.Contains("/") Then folder = relative.Substring(0, relative.LastIndexOf("/") + 1)
                Dim name As String = IO.Path.GetFileName(relative)
                If DotNetNuke.Services.FileSystem.FileController.Find(PortalId, folder, name) Is Nothing Then
                    DotNetNuke.Data.Db.Execute("INSERT INTO Files (PortalId, Folder, FileName) VALUES (@p0, @p1, @p2)", PortalId, folder, name)
                End If
            Next
        End Sub
    End Class

End Namespace
