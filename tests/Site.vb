Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One visitor of the started site (see run.sh): keeps its cookies, reads the page it was
''' given and posts its form back as a browser would, by the controls' names.
''' </summary>
Public Class Site

    Public Shared ReadOnly Root As String = TestSettings.Value("appSettings/add[@key='SiteUrl']/@value")

    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private url As String
    Public Property Html As String

    Public Sub New(ByVal user As String)
        Open("/Default.aspx?mid=1&user=" & user)
    End Sub

    Public Function Open(ByVal path As String) As String
        Return Load(client.GetAsync(New Uri(New Uri(Root), path)).Result)
    End Function

    Private Function Load(ByVal response As HttpResponseMessage) As String
        url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
        Return Html
    End Function

    ''' <summary>The form's fields as the page holds them: inputs, checked boxes, text areas, selected options.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name As String = Attr(m.Value, "name"), type As String = If(Attr(m.Value, "type"), "text").ToLower
            If name Is Nothing OrElse {"submit", "image", "button"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            result(name) = If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            result(WebUtility.HtmlDecode(m.Groups(1).Value)) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>")
            Dim chosen As Match = options.Cast(Of Match).FirstOrDefault(Function(o) o.Value.Contains("selected"))
            If chosen Is Nothing AndAlso options.Count > 0 Then chosen = options(0)
            If chosen IsNot Nothing Then result(WebUtility.HtmlDecode(m.Groups(1).Value)) = Attr(chosen.Value, "value")
        Next
        Return result
    End Function

    ''' <summary>The full name of the one field whose name ends with the given part, or of the first one after the given text.</summary>
    Public Function Name(ByVal ending As String, Optional ByVal after As String = Nothing) As String
        Dim start As Integer = If(after Is Nothing, 0, Html.IndexOf(after))
        Assert.True(start >= 0, after & " is not on the page")
        Dim names = Regex.Matches(Html.Substring(start), "name=""([^""]*" & Regex.Escape(ending) & ")""").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).Distinct().ToList()
        Assert.True(names.Count = 1 OrElse (after IsNot Nothing AndAlso names.Count > 0), "fields named *" & ending & ": " & names.Count)
        Return names(0)
    End Function

    ''' <summary>Posts the form back, changed by the given fields (Nothing removes one), as a click on a link button, an image button or a submit button.</summary>
    Public Function Post(ByVal target As String, ByVal ParamArray changes() As KeyValuePair(Of String, String)) As String
        Dim form As Dictionary(Of String, String) = Fields()
        Dim links = Regex.Matches(Html, "__doPostBack\(\\?(?:&#39;|')([^&'\\]*)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Where(Function(n) n.EndsWith(target)).Distinct().ToList()
        If links.Count = 1 Then
            form("__EVENTTARGET") = links(0)
        ElseIf Regex.IsMatch(Html, "type=""image""[^>]*name=""[^""]*" & Regex.Escape(target) & """") Then
            form(Name(target) & ".x") = "1"
            form(Name(target) & ".y") = "1"
        Else
            form(Name(target)) = "submit"
        End If
        For Each c In changes
            If c.Value Is Nothing Then form.Remove(c.Key) Else form(c.Key) = c.Value
        Next
        Dim action As String = WebUtility.HtmlDecode(Attr(Regex.Match(Html, "<form\b[^>]*>").Value, "action"))
        Return Load(client.PostAsync(New Uri(New Uri(url), action), New FormUrlEncodedContent(form)).Result)
    End Function

    Public Shared Function Change(ByVal name As String, ByVal value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(name, value)
    End Function

    ''' <summary>The text of the module shown on the page, tags removed.</summary>
    Public Function ModuleText() As String
        Dim container As Match = Regex.Match(Html, "<div class=""Container"">(.*?)<script", RegexOptions.Singleline)
        Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(container.Groups(1).Value, "<[^>]*>", " ")), "\s+", " ").Trim
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

End Class
