' Adds client script and style references to an ASP.NET page. InjectjQueryLibary chooses how
' jQuery reaches the page from the major version of the assembly that holds DotNetNuke's Globals
' type, which SafeDNNVersion reads. At major version 5 it asks the framework to register jQuery
' through reflection; otherwise it adds a CDN script tag to the header itself, and it can then add
' jQuery UI. IncludeScriptFile and IncludeCSSFile each add one file keyed by an id, so a repeated
' call with the same id adds nothing.
Imports dnn=DotNetNuke.Common
Imports System.Web.UI

Public Class UIHelper

    'new jquery stuff
    Friend Shared Sub InjectjQueryLibary(ByVal page As Page, ByVal includejQueryUI As Boolean, ByVal uncompressed As Boolean, ByVal includeNoConflict As Boolean)

        ' True means the script tag is written directly; it is False only when the detected major
        ' version is 5.
        Dim notrunk As Boolean = False

        Dim major As Integer
        Dim minor As Integer
        Dim build As Integer
        Dim revision As Integer

        If UIHelper.SafeDNNVersion(major, minor, revision, build) Then
            Select Case major
                Case 5
                    notrunk = False
                Case Else
                    notrunk = True
            End Select
        Else
            ' An unreadable version falls back to writing the tag directly.
            notrunk = True
        End If

        If notrunk Then


            Dim file As String = Nothing

            If uncompressed Then
                file = "https://ajax.googleapis.com/ajax/libs/jquery/1.4.2/jquery.js"
            Else
                file = "https://ajax.googleapis.com/ajax/libs/jquery/1.4.2/jquery.min.js"
            End If

            ' A header control with the id "jquery" marks jQuery as present, so a second call adds
            ' no second tag.
            If Not page.Header.FindControl("jquery") Is Nothing Then
            Else
                Dim scriptFile As New HtmlControls.HtmlGenericControl("script")

                scriptFile.Attributes.Add("src", file)
                scriptFile.Attributes.Add("type", "text/javascript")
                scriptFile.ID = "jquery"
                page.Header.Controls.Add(scriptFile)

                ' The noConflict script follows the library tag in the header. It is added only
                ' together with that tag, never in the framework branch.
                If includeNoConflict Then
                    Dim scc As New HtmlControls.HtmlGenericControl("script")
                    scc.InnerText = " jQuery.noConflict(); "
                    scc.Attributes.Add("type", "text/javascript")

                    page.Header.Controls.Add(scc)
                End If
            End If
        Else
            'the the dnn api
            Dim oType As Type = System.Type.GetType("DotNetNuke.Framework.jQuery, DotNetNuke")
            ' Type.GetType returns Nothing when the type cannot be loaded, and then no jQuery is
            ' registered at all. Otherwise the static, parameterless RequestRegistration method is
            ' invoked.
            If Not oType Is Nothing Then
                oType.InvokeMember("RequestRegistration", System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.InvokeMethod, Nothing, oType, Nothing)
            End If
        End If

        'add the jquery UI library

        If includejQueryUI Then

            Dim dafile As String = Nothing

            If uncompressed Then
                dafile = "https://ajax.googleapis.com/ajax/libs/jqueryui/1.8.1/jquery-ui.js "
            Else
                dafile = "https://ajax.googleapis.com/ajax/libs/jqueryui/1.8.1/jquery-ui.min.js "
            End If

            ' Registered under the key "jqueryUI", so repeated calls on one page emit it once. It
            ' is added whichever jQuery branch ran.
            page.ClientScript.RegisterClientScriptInclude("jqueryUI", dafile)
        End If


    End Sub

    Friend Shared Sub IncludeScriptFile(ByVal page As Page, ByVal id As String, ByVal src As String)
        ' RegisterClientScriptInclude emits one include per key, so the id keeps repeated calls
        ' from duplicating the script.
        page.ClientScript.RegisterClientScriptInclude(id, src)
    End Sub

    Friend Shared Sub IncludeCSSFile(ByVal page As Page, ByVal id As String, ByVal href As String)

        Dim link As HtmlControls.HtmlLink
        ' The link is added only when the header has no control with this id, so calling again
        ' with the same id adds nothing.
        link = page.Header.FindControl(id)

        If link Is Nothing Then
            link = New HtmlControls.HtmlLink

            link.Href = href
            link.Attributes.Add("rel", "stylesheet")
            link.Attributes.Add("type", "text/css")
            link.ID = id

            page.Header.Controls.Add(link)
        End If

    End Sub


    'Hier müssen wir uns entscheiden
    'package only, Inheritable kommt als protected nicht in frage
    'auch nicht protected internal

    Friend Shared Function SafeDNNVersion(ByRef major As Integer, ByRef minor As Integer, ByRef revision As Integer, ByRef build As Integer) As Boolean
        ' Fills the four ByRef parts from the assembly version and returns True, or sets them to
        ' zero and returns False when no version is available.
        Dim retVal As Boolean

        'to be safe for dnn 4.5.x we check the version of common.globals to detect the dnn version 
        Dim objVersion As System.Version = System.Reflection.Assembly.GetAssembly(GetType(dnn.Globals)).GetName().Version

        If (objVersion IsNot Nothing) Then
            major = objVersion.Major
            minor = objVersion.Minor
            build = objVersion.Build
            revision = objVersion.Revision
            retVal = True
        Else
            major = 0
            minor = 0
            build = 0
            revision = 0
            retVal = False
        End If

        Return retVal
    End Function

End Class
