' Reads and writes content items and their change log for a module, sending every database call
' through the platform's DataProvider stored procedures. Rows come back as ContentInfo objects
' through CBO.FillCollection, which relies on ContentInfo implementing IHydratable. AddContent and
' UpdateContent write the content first and then a log row through AddLogEntry, so an add can log
' the ContentId the insert returns. The class also plugs into the platform's search, export/import
' and upgrade hooks. Search and export both start from ListContent, and import sends each parsed
' XML item back through AddContent.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Web.HttpRuntime
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Entities.Modules 'ModuleInfo
Imports DotNetNuke.Entities.Portals 'PortalSettings

Public Class ContentController
    Implements ISearchable
    Implements IPortable
    Implements IUpgradeable

    ''' <summary>
    ''' Upper bound in characters for a search description; HtmlUtils.Shorten cuts longer text and
    ''' appends "...".
    ''' </summary>
    Private Const MAX_DESCRIPTION_LENGTH As Integer = 500

    Public Function GetHighestPriority(ByVal ModuleID As Integer) As Integer
        ' The procedure's single scalar is converted with CInt to give the highest priority stored
        ' for the module.
        Return CInt(DataProvider.Instance().ExecuteScalar("Nuntio_Content_GetHighestPriority", ModuleID))
    End Function

    Public Sub UpdatePriority(ByVal ContentId As Integer, ByVal Priority As Integer)
        DataProvider.Instance().ExecuteNonQuery("Nuntio_Content_UpdatePriority", ContentId, Priority)
    End Sub

    Public Function ListContent(ByVal ModuleId As Int32) As ContentCollection
        Dim coll As List(Of ContentInfo) = New List(Of ContentInfo)
        ' FillCollection fills the list from the reader; the list is then wrapped in a
        ' ContentCollection so callers such as GetSearchItems can filter it by role.
        coll = CBO.FillCollection(Of ContentInfo)(DataProvider.Instance().ExecuteReader("Nuntio_Content_List", ModuleId), coll)

        Dim ObjContentCollection As ContentCollection = New ContentCollection
        ObjContentCollection.SetList(coll)

        Return ObjContentCollection
    End Function

    Public Function AddContent(ByVal objContent As ContentInfo) As Integer
        ' GetNull turns an unset Title into a database null; ExecuteScalar returns the new
        ' ContentId, which the log entry below must reference.
        Dim iContentID As Integer = DataProvider.Instance().ExecuteScalar("Nuntio_Content_Add", objContent.ModuleId, objContent.Locale, objContent.Content, DotNetNuke.Data.DataProvider.Instance.GetNull(objContent.Title), objContent.Role, objContent.Priority, objContent.CreatedBy, objContent.CreatedDate, objContent.IsPublished, objContent.IsFallback, objContent.Version)

        'Log
        Dim objLog As ContentLogInfo = New ContentLogInfo
        ' This overload logs the item as newly added with an empty user comment, which is the path
        ' ImportModule uses for every imported item.
        objLog.Comment = Constants.CONTENT_ADDED
        objLog.ContentId = iContentID
        objLog.CreatedBy = objContent.CreatedBy
        objLog.CreatedDate = objContent.CreatedDate
        objLog.UserComment = ""
        objLog.ModuleId = objContent.ModuleId
        Me.AddLogEntry(objLog)
        Return iContentID
    End Function

    ''' <summary>
    ''' Same insert as the single-argument overload, but logged as a new version with the caller's
    ''' comment; the log author and date are taken from objContent.
    ''' </summary>
    Public Function AddContent(ByVal objContent As ContentInfo, ByVal UserId As Integer, ByVal UserComment As String) As Integer
        Dim iContentID As Integer = DataProvider.Instance().ExecuteScalar("Nuntio_Content_Add", objContent.ModuleId, objContent.Locale, objContent.Content, DotNetNuke.Data.DataProvider.Instance.GetNull(objContent.Title), objContent.Role, objContent.Priority, objContent.CreatedBy, objContent.CreatedDate, objContent.IsPublished, objContent.IsFallback, objContent.Version)

        'Log
        Dim objLog As ContentLogInfo = New ContentLogInfo
        objLog.Comment = Constants.CONTENT_NEWVERSION
        objLog.ContentId = iContentID
        objLog.CreatedBy = objContent.CreatedBy
        objLog.CreatedDate = objContent.CreatedDate
        objLog.UserComment = UserComment
        objLog.ModuleId = objContent.ModuleId
        Me.AddLogEntry(objLog)
        Return iContentID
    End Function

    Public Sub UpdateContent(ByVal objContent As ContentInfo, ByVal UserId As Integer, ByVal UserComment As String, ByVal AddLog As Boolean)
        ' Every field of objContent, including CreatedBy and CreatedDate, is passed to the update
        ' procedure, so callers should pass a fully loaded object such as one from ListContent.
        DataProvider.Instance().ExecuteNonQuery("Nuntio_Content_Update", objContent.ContentId, objContent.ModuleId, objContent.Locale, objContent.Content, DotNetNuke.Data.DataProvider.Instance.GetNull(objContent.Title), objContent.Role, objContent.Priority, objContent.CreatedBy, objContent.CreatedDate, objContent.IsPublished, objContent.IsFallback, objContent.Version)

        If AddLog = True Then
            'Log
            Dim objLog As ContentLogInfo = New ContentLogInfo
            ' The log comment is chosen only from IsPublished, so any logged update is recorded as
            ' either made visible or made hidden.
            If objContent.IsPublished = True Then
                objLog.Comment = Constants.CONTENT_MADE_VISIBLE
            Else
                objLog.Comment = Constants.CONTENT_MADE_HIDDEN
            End If
            objLog.ContentId = objContent.ContentId
            ' Unlike the add paths, the log author and time come from the caller's UserId and the
            ' current clock, not from the content row.
            objLog.CreatedBy = UserId
            objLog.CreatedDate = Date.Now
            objLog.UserComment = UserComment
            objLog.ModuleId = objContent.ModuleId
            Me.AddLogEntry(objLog)
        End If
    End Sub

    Public Sub DeleteContent(ByVal ContentId As Integer)
        DataProvider.Instance().ExecuteNonQuery("Nuntio_Content_Delete", ContentId)
    End Sub

    Public Function AddLogEntry(ByVal objLog As ContentLogInfo) As Integer
        Return DataProvider.Instance().ExecuteScalar("Nuntio_ContentLog_Add", objLog.ContentId, objLog.ModuleId, objLog.CreatedDate, objLog.CreatedBy, objLog.UserComment, objLog.Comment)
    End Function

    Public Function GetLogEntries(ByVal ModuleId As Integer, ByVal strLocale As String, ByVal strRole As String) As List(Of ContentLogInfo)
        Dim coll As List(Of ContentLogInfo) = New List(Of ContentLogInfo)
        ' Locale and role are passed to the log query together with the module, so the returned
        ' entries depend on all three arguments.
        coll = CBO.FillCollection(Of ContentLogInfo)(DataProvider.Instance().ExecuteReader("Nuntio_ContentLog_List", ModuleId, strLocale, strRole), coll)
        Return coll
    End Function

    Public Function GetSearchItems(ByVal ModInfo As ModuleInfo) As SearchItemInfoCollection Implements ISearchable.GetSearchItems
        Dim SearchItemCollection As New SearchItemInfoCollection
        Dim ObjContentCollection As ContentCollection = ListContent(ModInfo.ModuleID)

        ' Only the items that ContentCollection returns for the role "GENERIC" are indexed.
        Dim lstContent As List(Of ContentInfo) = ObjContentCollection.GetContentByRole("GENERIC")

        For Each objContent As ContentInfo In lstContent
            ' Decoding before cleaning lets HTML-encoded markup be recognised as tags and stripped
            ' instead of indexed as text.
            Dim strContent As String = HtmlUtils.Clean(HttpUtility.HtmlDecode(objContent.Content), False).Trim
            ' For a 1200-character body, Shorten keeps about 500 characters and adds "..."; a
            ' 300-character body passes through unchanged.
            Dim strDescription As String = HtmlUtils.Shorten(HtmlUtils.Clean(strContent, False), MAX_DESCRIPTION_LENGTH, "...").Trim
            ' The item is titled with the module title, not the content title, and the same
            ' shortened text fills both text arguments.
            Dim SearchItem As SearchItemInfo = New SearchItemInfo(ModInfo.ModuleTitle, strDescription, objContent.CreatedBy, objContent.CreatedDate, ModInfo.ModuleID, objContent.Locale, strDescription, "", Null.NullInteger)
            SearchItemCollection.Add(SearchItem)
        Next
        Return SearchItemCollection
    End Function

#Region " ExportImport Module "

    Public Function ExportModule(ByVal ModuleID As Integer) As String Implements IPortable.ExportModule
        ' A module with no content exports an empty string rather than an empty list element.
        Dim strXML As String = ""

        Dim ObjContentCollection As ContentCollection = ListContent(ModuleID)
        If ObjContentCollection.Count <> 0 Then
            strXML += "<NuntioContentList>"
            For Each objContent As ContentInfo In ObjContentCollection.Items
                strXML += "<NuntioContent>"

                ' Each value is XML-encoded so HTML in the content survives as text; ContentId,
                ' CreatedBy, CreatedDate and IsFallback are not written, and import assigns fresh
                ' values.
                strXML += "<Content>" & XmlUtils.XMLEncode(objContent.Content) & "</Content>"
                strXML += "<Title>" & XmlUtils.XMLEncode(objContent.Title) & "</Title>"
                strXML += "<Locale>" & XmlUtils.XMLEncode(objContent.Locale) & "</Locale>"
                strXML += "<Role>" & XmlUtils.XMLEncode(objContent.Role) & "</Role>"
                strXML += "<Priority>" & XmlUtils.XMLEncode(CStr(objContent.Priority)) & "</Priority>"
                ' CStr of a Boolean yields "True" or "False", which CBool parses back during
                ' import.
                strXML += "<IsPublished>" & XmlUtils.XMLEncode(CStr(objContent.IsPublished)) & "</IsPublished>"
                strXML += "<Version>" & XmlUtils.XMLEncode(CStr(objContent.Version)) & "</Version>"

                strXML += "</NuntioContent>"
            Next
            strXML += "</NuntioContentList>"
        End If

        Return strXML
    End Function

    Public Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserId As Integer) Implements IPortable.ImportModule
        Dim xmlFiles As XmlNode = Globals.GetContent(Content, "NuntioContentList")

        Dim xmlFile As XmlNode
        ' Each NuntioContent child under the list element written by ExportModule becomes one new
        ' content row.
        For Each xmlFile In xmlFiles.SelectNodes("NuntioContent")
            Dim objContent As ContentInfo = New ContentInfo
            objContent.ModuleId = ModuleID
            objContent.Content = xmlFile.Item("Content").InnerText
            objContent.Title = xmlFile.Item("Title").InnerText
            objContent.Locale = xmlFile.Item("Locale").InnerText
            objContent.Role = xmlFile.Item("Role").InnerText
            ' Priority and Version go through CInt, so non-numeric text throws and ends the loop,
            ' leaving items already added in place.
            objContent.Priority = CInt(xmlFile.Item("Priority").InnerText)
            Try
                ' A missing or unparsable IsPublished element makes the item published by default
                ' instead of failing the import.
                objContent.IsPublished = CBool(xmlFile.Item("IsPublished").InnerText)
            Catch ex As Exception
                objContent.IsPublished = True
            End Try
            objContent.Version = CInt(xmlFile.Item("Version").InnerText)
            ' Imported items are stamped with the importing user and the current time.
            objContent.CreatedDate = Date.Now
            objContent.CreatedBy = UserId
            AddContent(objContent)
        Next
    End Sub

#End Region

    Public Function UpgradeModule(ByVal Version As String) As String Implements IUpgradeable.UpgradeModule
        ' The database upgrade runs only for these two version strings; a failure returns its
        ' message at once and skips the file cleanup below.
        Select Case Version
            Case "04.02.00", "04.02.01"
                'Add "Version" to Nuntio_Content, fill predefinded
                Try
                    DataProvider.Instance().ExecuteNonQuery("Nuntio_Content_UpgradeDatabase")
                Catch ex As Exception
                    Return "Module could not be upgraded properly: " & ex.Message
                End Try
        End Select

        'Delete 3.4.1 Files
        Try
            ' Both deletions share one Try, so if the folder delete throws (for example because it
            ' is already gone) the assembly delete is skipped, and the success message is returned
            ' anyway.
            Dim strFilePath As String = HttpRuntime.AppDomainAppPath & "Desktopmodules\dalberex.Publisher.Content\"
            Directory.Delete(strFilePath, True)
            strFilePath = HttpRuntime.AppDomainAppPath & "bin\dalberex.Publisher.Content.dll"
            File.Delete(strFilePath)
        Catch
        End Try

        Return "Module upgraded sucessfully"
    End Function
End Class
