' Expands bracketed placeholder tokens and portal file references in HTML for one module instance.
' A caller supplies the content, a mode, a resource file, portal settings, a module id, module
' settings and optionally a user, either through a constructor or the properties. The caller then
' calls Process and reads ParsedContent. Depending on the mode, Process rewrites image sources
' between [PORTALFILEID=n] tokens and real portal paths, then runs ParseContent, which sends each
' bracketed token to a BodyReplace_ handler that reads the shared user and portal state. Each
' handler catches its own exceptions and returns a fallback value, so one failing token leaves the
' rest of the content rendered.
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.Services.Localization

Partial Public Class ContentProcessor
    Inherits ContentBase

    ''' <summary>
    ''' Read by the user, login, profile and user-time code; a UserID of -1 marks an anonymous
    ''' visitor and selects the anonymous branches.
    ''' </summary>
    Private _objUser As UserInfo
    ''' <summary>
    ''' Supplies the time-zone offset, home directory, alias, tab ids and registration setting that
    ''' the handlers and the path rewriting read.
    ''' </summary>
    Private _objPortal As PortalSettings
    Private _Content As String
    ''' <summary>
    ''' Output of Process. When ProcessMode matches none of the four known modes, it keeps its
    ''' previous value, which is Nothing at first.
    ''' </summary>
    Private _ParsedContent As String
    ''' <summary>
    ''' Process compares it with "page", "newsletter", "editorpreview" and "updatedb", and the link
    ''' and user-token code compare it with "newsletter".
    ''' </summary>
    Private _ProcessMode As String
    Private _SrcDir As String
    ''' <summary>
    ''' Prefixes the clock span id, so each module instance's clock element gets its own id.
    ''' </summary>
    Private _ModID As Integer
    ''' <summary>
    ''' Module settings; GetFilePath reads the "PNC_CONTENT_USEABSOLUTEPATHS" entry from it.
    ''' </summary>
    Private _msettings As Hashtable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves the user unset. Handlers that read objUserObject then throw inside their Try blocks
    ''' and return their fallback values, so user-dependent tokens render as empty text, Nothing or
    ''' the neutral greeting.
    ''' </summary>
    Public Sub New(ByVal Content As String, ByVal ProcessMode As String, ByVal Resourcefile As String, ByVal SrcDir As String, ByVal Portalsettings As PortalSettings, ByVal ModID As Integer, ByVal Settings As Hashtable)
        _Content = Content
        _ProcessMode = ProcessMode
        LocalResourceFile = Resourcefile
        _SrcDir = SrcDir
        _objPortal = Portalsettings
        _ModID = ModID
        _msettings = Settings
    End Sub

    ''' <summary>
    ''' Same as the other constructor but also sets the user, which the handlers need to tell a
    ''' signed-in visitor from an anonymous one.
    ''' </summary>
    Public Sub New(ByVal objUser As UserInfo, ByVal Content As String, ByVal ProcessMode As String, ByVal Resourcefile As String, ByVal SrcDir As String, ByVal Portalsettings As PortalSettings, ByVal ModID As Integer, ByVal Settings As Hashtable)
        _objUser = objUser
        _Content = Content
        _ProcessMode = ProcessMode
        Me.LocalResourceFile = Resourcefile
        _SrcDir = SrcDir
        _objPortal = Portalsettings
        _ModID = ModID
        _msettings = Settings
    End Sub

    Public Property mSettings() As Hashtable
        Get
            Return _msettings
        End Get
        Set(ByVal Value As Hashtable)
            _msettings = Value
        End Set
    End Property

    Public Property ModID() As Integer
        Get
            Return _ModID
        End Get
        Set(ByVal Value As Integer)
            _ModID = Value
        End Set
    End Property

    Public Property objPortal() As PortalSettings
        Get
            Return _objPortal
        End Get
        Set(ByVal Value As PortalSettings)
            _objPortal = Value
        End Set
    End Property

    Public Property objUserObject() As UserInfo
        Get
            Return _objUser
        End Get
        Set(ByVal Value As UserInfo)
            _objUser = Value
        End Set
    End Property

    Public Property SrcDir() As String
        Get
            Return _SrcDir
        End Get
        Set(ByVal Value As String)
            _SrcDir = Value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return _Content
        End Get
        Set(ByVal Value As String)
            _Content = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by Process; reading it before Process gives Nothing unless a caller has set it.
    ''' </summary>
    Public Property ParsedContent() As String
        Get
            Return _ParsedContent
        End Get
        Set(ByVal Value As String)
            _ParsedContent = Value
        End Set
    End Property

    Public Property ProcessMode() As String
        Get
            Return _ProcessMode
        End Get
        Set(ByVal Value As String)
            _ProcessMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Shifts the current UTC time by a minute offset: "user" takes it from GetUserTime and
    ''' "server" from the portal. With an offset of 120 and UTC 09:15 the result is 11:15, formatted
    ''' with the current culture's short time pattern. Any other Type leaves objTime at Date's
    ''' default value, so midnight is shown.
    ''' </summary>
    Private Function BodyReplace_Time(ByVal Type As String) As String
        Try
            Dim objTime As Date

            ' LCase makes the keyword case-insensitive, so [TIME:User] and [TIME:user] behave
            ' alike.
            Select Case LCase(Type)
                Case "user"
                    objTime = DateAdd(DateInterval.Minute, GetUserTime, Now.ToUniversalTime())
                Case "server"
                    objTime = DateAdd(DateInterval.Minute, objPortal.TimeZoneOffset, Now.ToUniversalTime())
            End Select

            Return objTime.ToShortTimeString
        Catch ex As Exception
            ' A failure, such as a missing user in "user" mode, returns Nothing, which
            ' StringBuilder.Append adds as no text.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keywords are compared after LCase, so [PORTAL:Name] and [PORTAL:name] both give the portal
    ''' name; a portal field is only read while PortalId is not -1.
    ''' </summary>
    Private Function BodyReplace_Portal(ByVal Type As String) As String
        Try
            If objPortal.PortalId <> -1 Then
                Select Case LCase(Type)
                    Case "email"
                        Return objPortal.Email
                    Case "name"
                        Return objPortal.PortalName
                    Case "currency"
                        Return objPortal.Currency
                    Case "description"
                        Return objPortal.Description
                End Select
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An anonymous visitor gets the localized generic-user text whatever field was asked for. Both
    ''' fullname and displayname map to DisplayName, and email is read from the membership record
    ''' rather than the user object.
    ''' </summary>
    Private Function BodyReplace_Username(ByVal Type As String) As String
        Try
            If objUserObject.UserID <> -1 Then
                Select Case LCase(Type)
                    Case "username"
                        Return objUserObject.Username
                    Case "fullname", "displayname"
                        Return objUserObject.DisplayName
                    Case "firstname"
                        Return objUserObject.FirstName
                    Case "lastname"
                        Return objUserObject.LastName
                    Case "email"
                        Return objUserObject.Membership.Email
                    Case Else
                End Select
            Else
                Return Localization.GetString("txtGenericUser.Text", LocalResourceFile)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the server clock and the current culture with no time-zone shift, unlike the TIME and
    ''' DAYTIME tokens.
    ''' </summary>
    Private Function BodyReplace_CurrentDate(ByVal Type As String) As String
        Try
            Select Case LCase(Type)
                Case "long"
                    Return Now.ToLongDateString
                Case "short"
                    Return Now.ToShortDateString
                Case Else
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds a logoff anchor for a signed-in user and a login anchor otherwise, each with
    ''' localized link text. Logoff goes through the friendly-URL builder when the host setting
    ''' UseFriendlyUrls is "Y"; otherwise it points to Logoff.aspx with the active tab and portal
    ''' ids in the query string.
    ''' </summary>
    Private Function BodyReplace_LoginLink() As String
        Dim ReturnValue As String

        Try
            If objUserObject.UserID <> -1 Then
                If Host.HostSettings.GetHostSetting("UseFriendlyUrls") = "Y" Then
                    ReturnValue = "<a href=""" & Common.Globals.FriendlyUrl(objPortal.ActiveTab, Common.Globals.ApplicationURL(objPortal.ActiveTab.TabID) + "&portalid=" + objPortal.PortalId.ToString(), "Logoff.aspx") & """>" & Localization.GetString("txtLogoff.Text", LocalResourceFile) & "</a>"
                Else
                    ReturnValue = "<a href=""" & ResolveUrl("~/Admin/Security/Logoff.aspx?tabid=" & objPortal.ActiveTab.TabID & "&portalid=" & objPortal.PortalId.ToString()) & """>" & Localization.GetString("txtLogoff.Text", LocalResourceFile) & "</a>"
                End If

            Else
                ' A portal with its own login page links there; otherwise the link uses the Login
                ' control key on the current page.
                If objPortal.LoginTabId <> -1 Then
                    ReturnValue = "<a href=""" & Common.Globals.NavigateURL(objPortal.LoginTabId) & """>" & Localization.GetString("txtLogin.Text", LocalResourceFile) & "</a>"
                Else
                    ReturnValue = "<a href=""" & Common.Globals.NavigateURL("Login") & """>" & Localization.GetString("txtLogin.Text", LocalResourceFile) & "</a>"
                End If
            End If

            ' Newsletter output drops the link entirely, even though it has already been built.
            If ProcessMode = "newsletter" Then
                ReturnValue = ""
            End If

            Return ReturnValue
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' An anonymous visitor gets a register link only when portal registration is nonzero; it
    ''' points to the user tab if one is set, else to the Register control. A signed-in user gets a
    ''' profile link to the user tab, or to the Profile control with their UserID. With registration
    ''' off, an anonymous visitor's ReturnValue stays Nothing, which appends as no text.
    ''' </summary>
    Private Function BodyReplace_ProfileLink() As String
        Dim ReturnValue As String
        Try

            If objUserObject.UserID = -1 Then
                If objPortal.UserRegistration <> 0 Then
                    If objPortal.UserTabId <> -1 Then
                        ReturnValue = "<a href=""" & Common.Globals.NavigateURL(objPortal.UserTabId) & """>"
                    Else
                        ReturnValue = "<a href=""" & Common.Globals.NavigateURL("Register") & """>"
                    End If
                    ReturnValue = ReturnValue & Localization.GetString("txtRegister.Text", LocalResourceFile) & "</a>"
                End If
            Else
                If objPortal.UserTabId <> -1 Then
                    ReturnValue = "<a href=""" & Common.Globals.NavigateURL(objPortal.UserTabId) & """>"
                Else
                    ReturnValue = "<a href=""" & Common.Globals.NavigateURL("Profile", New String() {"UserID=" & objUserObject.UserID.ToString}) & """>"
                End If
                ReturnValue = ReturnValue & Localization.GetString("txtProfile.Text", LocalResourceFile) & "</a>"
            End If
            ' As with the login link, newsletters get no profile link.
            If ProcessMode = "newsletter" Then
                ReturnValue = ""
            End If
            Return ReturnValue
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks a localized greeting from the hour of the shifted time: before 12 is morning, 12 to 17
    ''' is afternoon, and 18 or later is evening. For example, 17:59 gives the afternoon text and
    ''' 18:00 the evening text. An unknown Type leaves objTime at midnight, which gives the morning
    ''' text.
    ''' </summary>
    Private Function BodyReplace_DayTime(ByVal Type As String) As String
        Try
            Dim objTime As Date
            Dim ReturnValue As String

            Select Case LCase(Type)
                Case "user"
                    objTime = DateAdd(DateInterval.Minute, GetUserTime, Now.ToUniversalTime())
                Case "server"
                    objTime = DateAdd(DateInterval.Minute, objPortal.TimeZoneOffset, Now.ToUniversalTime())
            End Select

            If Hour(objTime) < 12 Then
                ReturnValue = Localization.GetString("txtMorning.Text", LocalResourceFile)
            ElseIf Hour(objTime) >= 12 And Hour(objTime) < 18 Then
                ReturnValue = Localization.GetString("txtAfternoon.Text", LocalResourceFile)
            Else
                ReturnValue = Localization.GetString("txtEvening.Text", LocalResourceFile)
            End If

            Return ReturnValue
        Catch ex As Exception
            ' Any failure, such as a missing user, yields the neutral greeting text instead of an
            ' empty string.
            Return Localization.GetString("txtGeneric.Text", LocalResourceFile)
        End Try
    End Function

    ''' <summary>
    ''' "server" and "user" become minute offsets that are passed to ShowClock as text. Any other
    ''' value, including the empty string from a bare [CLOCK], is passed as given. ShowClock treats
    ''' it as an offset only when it is numeric, so [CLOCK:-300] shows UTC minus five hours and
    ''' [CLOCK] shows the browser's own time.
    ''' </summary>
    Private Function BodyReplace_Clock(ByVal Type As String) As String
        Dim ReturnValue As String
        Try

            Select Case LCase(Type)
                Case "server"
                    ReturnValue = ShowClock(objPortal.TimeZoneOffset)
                Case "user"
                    ReturnValue = ShowClock(GetUserTime)
                Case Else
                    ReturnValue = ShowClock(Type)
            End Select


            Return ReturnValue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' In page and newsletter modes, file tokens must be resolved before ParseContent, because
    ''' ParseContent splits on square brackets and would pass [PORTALFILEID=n] through unresolved as
    ''' an unknown token. Editor preview resolves images but leaves text tokens untouched. The
    ''' updatedb mode runs the reverse conversion, turning portal image paths into [PORTALFILEID=n]
    ''' tokens.
    ''' </summary>
    Public Sub Process()


        Select Case ProcessMode
            Case "page"
                _ParsedContent = ProcessFileToken(Content)
                _ParsedContent = ParseContent(_ParsedContent)
            Case "newsletter"
                _ParsedContent = ProcessFileToken(Content)
                _ParsedContent = ParseContent(_ParsedContent)
            Case "editorpreview"
                _ParsedContent = ProcessFileToken(Content)
            Case "updatedb"
                _ParsedContent = ProcessFileLinks(Content)
        End Select

    End Sub

    ''' <summary>
    ''' Splitting on both [ and ] puts plain text at even indexes and token bodies at odd indexes,
    ''' provided the brackets come in pairs: "Hi [USER:firstname]!" gives {"Hi ", "USER:firstname",
    ''' "!"}. The loop steps by two, appending each piece of text and then the replacement for the
    ''' token after it.
    ''' </summary>
    Private Function ParseContent(ByVal strHTML As String) As String

        Dim arrHTML() As String = strHTML.Split("[]".ToCharArray)
        Dim sb As New System.Text.StringBuilder
        Dim strToken As String = ""

        For intTokenPos As Integer = 0 To arrHTML.Length - 1 Step 2
            sb.Append(arrHTML(intTokenPos))
            ' The last element is text with no token after it, so the token lookup is skipped
            ' there.
            If intTokenPos < arrHTML.Length - 1 Then
                ' Token names are matched in upper case, so their case in the content does not
                ' matter. The text after a prefix keeps its case, and the handlers lower-case it
                ' themselves.
                Select Case arrHTML(intTokenPos + 1).ToUpper

                    Case "LOGINOUT"
                        sb.Append(BodyReplace_LoginLink())
                    Case "PROFILELINK"
                        sb.Append(BodyReplace_ProfileLink)
                    Case Else
                        'Tokens that have prefix
                        If arrHTML(intTokenPos + 1).ToUpper.StartsWith("DAYTIME:") Then
                            'BodyReplace_DayTime
                            strToken = arrHTML(intTokenPos + 1).Substring(8, arrHTML(intTokenPos + 1).Length - 8)
                            ' The prefix is cut off first: "DAYTIME:" has 8 characters, so
                            ' "DayTime:user" leaves "user". The other prefixed branches cut their
                            ' own prefix lengths: 12, 5, 7, 6 and 5.
                            sb.Append(BodyReplace_DayTime(strToken))
                        ElseIf arrHTML(intTokenPos + 1).ToUpper.StartsWith("CURRENTDATE:") Then
                            'BodyReplace_CurrentDate
                            strToken = arrHTML(intTokenPos + 1).Substring(12, arrHTML(intTokenPos + 1).Length - 12)
                            sb.Append(BodyReplace_CurrentDate(strToken))
                        ElseIf arrHTML(intTokenPos + 1).ToUpper.StartsWith("USER:") Then
                            'BodyReplace_Username
                            If ProcessMode = "newsletter" Then
                                ' In newsletter mode user tokens are written back unchanged with
                                ' their brackets, so the output still contains [USER:...].
                                sb.Append("[" & arrHTML(intTokenPos + 1) & "]")
                            Else
                                strToken = arrHTML(intTokenPos + 1).Substring(5, arrHTML(intTokenPos + 1).Length - 5)
                                sb.Append(BodyReplace_Username(strToken))
                            End If
                        ElseIf arrHTML(intTokenPos + 1).ToUpper.StartsWith("PORTAL:") Then
                            'BodyReplace_Portal
                            strToken = arrHTML(intTokenPos + 1).Substring(7, arrHTML(intTokenPos + 1).Length - 7)
                            sb.Append(BodyReplace_Portal(strToken))
                        ElseIf arrHTML(intTokenPos + 1).ToUpper.StartsWith("CLOCK:") Then
                            'BodyReplace_Clock
                            strToken = arrHTML(intTokenPos + 1).Substring(6, arrHTML(intTokenPos + 1).Length - 6)
                            sb.Append(BodyReplace_Clock(strToken))
                        ElseIf arrHTML(intTokenPos + 1).ToUpper = "CLOCK" Then
                            'BodyReplace_Clock
                            sb.Append(BodyReplace_Clock(""))
                        ElseIf arrHTML(intTokenPos + 1).ToUpper.StartsWith("TIME:") Then
                            'BodyReplace_Time
                            strToken = arrHTML(intTokenPos + 1).Substring(5, arrHTML(intTokenPos + 1).Length - 5)
                            sb.Append(BodyReplace_Time(strToken))
                        Else
                            ' Unknown bracketed text is restored with its brackets, so ordinary [
                            ' ] pairs in the HTML survive.
                            sb.Append("[" & arrHTML(intTokenPos + 1) & "]")
                        End If
                End Select
            End If

        Next
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Only an &lt;img tag with src=" and a closing double quote is changed. The replacement
    ''' runs over the whole HTML, so every copy of the same source text changes at once.
    ''' </summary>
    Private Function ProcessFileToken(ByVal strHTML As String) As String
        Dim intStartPos As Integer
        Dim intEndPos As Integer
        Dim intStringPos As Integer
        Dim strTemp As String = ""
        Dim strHoldLink As String = ""
        Dim strFileID As String = ""
        Dim intFileID As Integer

        ' Each pass finds the next <img, isolates the tag up to its first > and pulls out the src
        ' value.
        intStartPos = strHTML.IndexOf("<img", 0)
        While intStartPos <> -1
            intStringPos = strHTML.IndexOf("<img", intStartPos)
            strTemp = strHTML.Substring(intStringPos)
            intEndPos = strTemp.IndexOf(">")
            ' A tag with no > gives intEndPos -1, which makes the tag string empty.
            strTemp = strTemp.Substring(0, intEndPos + 1)
            intStringPos = strTemp.IndexOf("src=""")
            ' Skips the five characters of src=" to reach the value. A tag without a
            ' double-quoted source gives an empty value and is left as it is.
            strTemp = If(intStringPos = -1, "", strTemp.Substring(intStringPos + 5))
            intEndPos = strTemp.IndexOf("""")
            ' Math.Max stops a value with no closing quote from passing -1 to Substring; such a
            ' value becomes empty.
            strTemp = strTemp.Substring(0, Math.Max(intEndPos, 0))
            'Have Image, now what
            If strTemp.IndexOf("[PORTALFILEID=", 0) <> -1 Then
                'We have a Token
                strFileID = strTemp.Replace("[PORTALFILEID=", "")
                strFileID = strFileID.Replace("]", "")
                ' For src "[PORTALFILEID=42]", removing the prefix and the ] leaves "42".
                ' Integer.Parse throws if anything else is left, and nothing in this method
                ' catches it.
                intFileID = Integer.Parse(strFileID)
                ' The id is replaced by the URL that GetFilePath builds.
                strFileID = GetFilePath(intFileID)
            Else
                ' A source that is not a token maps to itself, so the Replace below changes
                ' nothing.
                strFileID = strTemp
            End If
            If strTemp <> "" Then strHTML = strHTML.Replace(strTemp, strFileID)
            ' The search resumes just past the current <img, so the same tag is not found again.
            intStartPos = strHTML.IndexOf("<img", intStartPos + 4)
        End While
        Return strHTML

    End Function

    ''' <summary>
    ''' Reverses ProcessFileToken using the same tag scan. An image source that contains the portal
    ''' home directory, compared case-insensitively, is cut to the part after it and looked up. For
    ''' example, with a home directory of "/Portals/0/" and src "/Portals/0/img/a.jpg", the path
    ''' "img/a.jpg" is looked up, and the src becomes [PORTALFILEID=n] when the file is found.
    ''' </summary>
    Private Function ProcessFileLinks(ByVal strHTML As String) As String
        Dim intStartPos As Integer
        Dim intEndPos As Integer
        Dim intStringPos As Integer
        Dim strTemp As String = ""
        Dim strHoldLink As String = ""
        Dim strFileLink As String = ""
        Dim intFileID As Integer

        intStartPos = strHTML.IndexOf("<img", 0)
        While intStartPos <> -1
            intStringPos = strHTML.IndexOf("<img", intStartPos)
            strTemp = strHTML.Substring(intStringPos)
            intEndPos = strTemp.IndexOf(">")
            strTemp = strTemp.Substring(0, intEndPos + 1)
            intStringPos = strTemp.IndexOf("src=""")
            strTemp = If(intStringPos = -1, "", strTemp.Substring(intStringPos + 5))
            intEndPos = strTemp.IndexOf("""")
            strTemp = strTemp.Substring(0, Math.Max(intEndPos, 0))
            'Have Image, now what
            If (strTemp.ToLower.IndexOf(objPortal.HomeDirectory.ToLower)) <> -1 Then
                Dim start As Integer = strTemp.ToLower.IndexOf(objPortal.HomeDirectory.ToLower)
                ' Moves past the home directory so that only the path inside the portal folder is
                ' sent to GetFileIDString.
                start = start + objPortal.HomeDirectory.Length
                strFileLink = strTemp.Substring(start)
                strFileLink = GetFileIDString(strFileLink)
            Else
                strFileLink = strTemp
            End If
            ' Every copy of the same src in the HTML changes together. A file that is not found
            ' comes back with %20 turned into spaces, so even unconverted sources can change.
            If strTemp <> "" Then strHTML = strHTML.Replace(strTemp, strFileLink)

            intStartPos = strHTML.IndexOf("<img", intStartPos + 4)
        End While
        Return strHTML

    End Function

    ''' <summary>
    ''' Turns a file id into a URL under the portal home directory. By default this is a
    ''' root-relative path of home directory, folder and file name, with a leading slash ensured.
    ''' When PNC_CONTENT_USEABSOLUTEPATHS parses as True, the same path is prefixed with the portal
    ''' domain. An id that matches no file gives the domain followed by /images/blank.gif.
    ''' </summary>
    Private Function GetFilePath(ByVal FileID As Integer) As String
        Dim objFileController As New FileController
        Dim objFile As FileInfo

        objFile = objFileController.GetFileById(FileID, PortalId)
        If Not objFile Is Nothing Then

            Dim strMimicDomain As String = Globals.GetPortalDomainName(Me.objPortal.PortalAlias.HTTPAlias, Nothing, True)
            ' remove dnn child path
            If Globals.ApplicationPath.Length > 0 Then
                ' The whole domain string is lower-cased as the application path is removed from
                ' it, so the absolute-path prefix keeps no original casing.
                strMimicDomain = strMimicDomain.ToLower().Replace(Globals.ApplicationPath.ToLower(), "")
            End If

            Dim useAbsolutePaths As Boolean = False

            ' AndAlso keeps Boolean.Parse from running when the key is absent. A value other than
            ' true or false, in any case, makes Parse throw.
            If mSettings.Contains("PNC_CONTENT_USEABSOLUTEPATHS") AndAlso _
               Boolean.Parse(CStr(mSettings("PNC_CONTENT_USEABSOLUTEPATHS"))) Then
                useAbsolutePaths = True
            End If

            If useAbsolutePaths Then
                Return strMimicDomain & objPortal.HomeDirectory & objFile.Folder & objFile.FileName
            Else
                Return AddLeadingSlash(objPortal.HomeDirectory & objFile.Folder & objFile.FileName)
            End If
        Else
            Return Globals.GetPortalDomainName(Me.objPortal.PortalAlias.HTTPAlias, Nothing, True) & "/images/blank.gif"
        End If
    End Function

    ''' <summary>
    ''' Looks up a portal-relative path in the file table after turning %20 into spaces and dropping
    ''' one leading slash. If the file is unknown, the portal folders are synchronized with the disk
    ''' and the lookup is repeated, ignoring any synchronization error. Returns [PORTALFILEID=n] on
    ''' success and the decoded path otherwise.
    ''' </summary>
    Private Function GetFileIDString(ByVal strFile As String) As String
        strFile = strFile.Replace("%20", " ")
        Dim objFileController As New FileController
        Dim objFile As FileInfo = objFileController.GetFile(RemoveLeadingSlash(strFile), PortalId)

        If objFile Is Nothing Then
            Try
                SynchronizePortalStore(PortalId, objPortal.AdministratorRoleId, objPortal.HomeDirectoryMapPath)
                objFile = objFileController.GetFile(RemoveLeadingSlash(strFile), PortalId)
            Catch
            End Try
            objFile = objFileController.GetFile(RemoveLeadingSlash(strFile), PortalId)
        End If
        If Not objFile Is Nothing Then
            Return "[PORTALFILEID=" & objFile.FileId.ToString & "]"
        Else
            Return strFile
        End If

    End Function

    ''' <summary>
    ''' An empty path becomes "/" because IndexOf finds no slash in it.
    ''' </summary>
    Private Function AddLeadingSlash(ByVal strFilePath As String) As String
        If strFilePath.IndexOf("/") = 0 Then
            Return strFilePath
        Else
            Return "/" & strFilePath
        End If
    End Function

    ''' <summary>
    ''' Only one leading slash is removed, so "//a" becomes "/a" and an empty path stays empty.
    ''' </summary>
    Private Function RemoveLeadingSlash(ByVal strFilePath As String) As String
        If strFilePath.IndexOf("/") = 0 Then
            Return strFilePath.Substring(1)
        Else
            Return strFilePath
        End If
    End Function

    ''' <summary>
    ''' Returns the offset from UTC in minutes: the profile time zone for a signed-in user and the
    ''' portal offset for an anonymous one. For example, a profile value of 60 while the server
    ''' observes a 60-minute daylight shift gives 120. It has no Try of its own, so a missing user
    ''' throws into the calling handler's catch.
    ''' </summary>
    Private Function GetUserTime() As Integer
        Dim userTimeZone As Integer

        If objUserObject.UserID <> -1 Then
            userTimeZone = objUserObject.Profile.TimeZone
        Else
            userTimeZone = objPortal.TimeZoneOffset
        End If

        ' During the server's daylight saving, its daylight shift (usually 60 minutes) is added.
        If TimeZone.CurrentTimeZone.IsDaylightSavingTime(Now()) Then
            userTimeZone = userTimeZone + TimeZone.CurrentTimeZone.GetDaylightChanges(Now().Year).Delta.TotalMinutes
        End If

        Return userTimeZone
    End Function

    Private Function ShowClockOld(ByVal MyTime As String) As String
        Try

            Dim strFrontEnd As String
            strFrontEnd = "<object classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase = ""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,42,0"" id=""analog_clock"" width=""90"" height=""90""><param name=""movie"" value=""" & SrcDir & "/analog_clock.swf""><param name=""bgcolor"" value=""""><param name=""WMode"" value=""transparent""><param name=""FlashVars"" value=""textcolor=gray&timezoneoffset=" & MyTime & """><param name=""quality"" value=""high""><param name=""devicefont"" value=""true""><param name=""allowscriptaccess"" value=""samedomain""><embed type=""application/x-shockwave-flash"" pluginspage = ""http://www.macromedia.com/go/getflashplayer"" width=""90"" height=""90"" name=""analog_clock"" src=""" & SrcDir & "/analog_clock.swf"" bgcolor=""#DDDDDD"" quality=""high"" swLiveConnect=""true"" allowScriptAccess=""samedomain"" FlashVars=""textcolor=gray&timezoneoffset=" & MyTime & """></embed></object>"
            Return strFrontEnd
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Emits an inline script and a span whose text the script rewrites each second. A numeric
    ''' MyTime adds code that moves the browser's Date to UTC through getTimezoneOffset and then by
    ''' MyTime minutes. In a browser at UTC+2 (offset -120) with MyTime 60, the shift is (-120 + 60)
    ''' × 60000 ms, one hour back, which shows UTC+1. Hours, minutes and seconds are padded to two
    ''' digits.
    ''' </summary>
    Private Function ShowClock(ByVal MyTime As String) As String
        Try
            Dim objSB As New System.Text.StringBuilder("")

            'Clock Javascript'
            objSB.Append(vbCrLf & "<script language=""JavaScript"">" & vbCrLf)
            objSB.Append("<!--" & vbCrLf)
            objSB.Append("// please keep these lines on when you copy the source" & vbCrLf)
            objSB.Append("// made by: Example Author - http://www.scripts.example" & vbCrLf)

            objSB.Append("var clockID = 0;" & vbCrLf)
            ' If() short-circuits, so CInt(MyTime) is evaluated only when MyTime is numeric. Any
            ' pending timeout is cleared before the next one is set.
            objSB.Append("function UpdateClock() {" & _
                "if(clockID) {" & _
                    "clearTimeout(clockID);" & _
                    "clockID  = 0;" & _
                "}" & _
                "var tDate = new Date(); " & If(IsNumeric(MyTime), "tDate.setTime(tDate.getTime() + (tDate.getTimezoneOffset() + " & CInt(MyTime) & ") * 60000); ", "") & _
                "var tHour = tDate.getHours(); if (tHour < 10){tHour =""0""+tHour;} " & _
                "var tMinute = tDate.getMinutes(); if (tMinute < 10){tMinute =""0""+tMinute;} " & _
                "var tSecond = tDate.getSeconds(); if (tSecond < 10){tSecond = ""0""+tSecond;} " & _
                "document.getElementById('" & ModID.ToString & "_pncClock').firstChild.nodeValue = tHour + "":"" + tMinute + "":"" + tSecond;" & _
                 "clockID = setTimeout('UpdateClock()', 1000);" & _
            "}" & vbCrLf)

            ' The first update waits 500 ms; KillClock clears any pending timeout and resets
            ' clockID.
            objSB.Append("function StartClock() {" & _
                "clockID = setTimeout('UpdateClock()', 500);" & _
            "}" & vbCrLf)

            objSB.Append("function KillClock() {" & _
                "if(clockID) {" & _
                    "clearTimeout(clockID);" & _
                    "clockID  = 0;" & _
                "}" & _
            "}" & vbCrLf)

            objSB.Append("//-->" & vbCrLf)
            objSB.Append("</script>" & vbCrLf)

            ' The span starts with the server's time. After 500 ms the script replaces it with
            ' the clock at MyTime minutes from UTC, or the browser's local clock when MyTime is
            ' not a number, and then ticks every 1000 ms.
            objSB.Append("<span id=""" & ModID.ToString & "_pncClock"">" & Now.ToLongTimeString & "</span>" & vbCrLf)

            ' StartClock runs in a separate script placed after the span, so the element exists
            ' before any update touches it.
            objSB.Append("<script language=""JavaScript"">" & vbCrLf)
            objSB.Append("StartClock();" & vbCrLf)
            objSB.Append("</script>" & vbCrLf)

            Return objSB.ToString
        Catch
            ' Any failure, such as CInt overflowing on a very large numeric MyTime, yields an
            ' empty string.
            Return ""
        End Try

    End Function

End Class
