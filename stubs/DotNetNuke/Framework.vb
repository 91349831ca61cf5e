' Stand-in for the CMS host's API (DotNetNuke.Framework and DotNetNuke.UI): the page base
' class, the AJAX helpers and the text editor control that the module calls.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace DotNetNuke.Framework

    ''' <summary>Base of the host page; the host page sets the culture of the request.</summary>
    Public Class PageBase
        Inherits Page

        Public Property PageCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentUICulture
    End Class

    Public Class AJAX

        Private Shared ReadOnly Property CurrentPage() As Page
            Get
                Return TryCast(HttpContext.Current.Handler, Page)
            End Get
        End Property

        ''' <summary>Adds a ScriptManager at the top of the page's form when it has none.</summary>
        Public Shared Sub RegisterScriptManager()
            Dim page As Page = CurrentPage
            If page IsNot Nothing AndAlso ScriptManager.GetCurrent(page) Is Nothing AndAlso page.Form IsNot Nothing Then
                page.Form.Controls.AddAt(0, New ScriptManager With {.ID = "ScriptManager"})
            End If
        End Sub

        ''' <summary>Whether ASP.NET AJAX (System.Web.Extensions) can be loaded.</summary>
        Public Shared Function IsInstalled() As Boolean
            Return Type.GetType("System.Web.UI.ScriptManager, System.Web.Extensions, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35", False) IsNot Nothing
        End Function

        ''' <summary>The control posts back the whole page, not only its UpdatePanel.</summary>
        Public Shared Sub RegisterPostBackControl(ByVal objControl As Control)
            Dim sm As ScriptManager = ScriptManager.GetCurrent(objControl.Page)
            If sm IsNot Nothing Then sm.RegisterPostBackControl(objControl)
        End Sub

    End Class

End Namespace

Namespace DotNetNuke.UI.UserControls

    ''' <summary>The rich text editor, here a multi-line text box.</summary>
    Public Class TextEditor
        Inherits TextBox

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
            Rows = 12
            Columns = 80
        End Sub

        ''' <summary>
        ''' Written here because Mono indents the text inside the text area, and a browser posts
        ''' the indent back as part of the text. A browser drops the first new line.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<textarea name=""" & UniqueID & """ id=""" & ClientID & """ rows=""" & Rows & """ cols=""" & Columns & """>" & vbLf)
            HttpUtility.HtmlEncode(Text, writer)
            writer.Write("</textarea>")
        End Sub
    End Class

End Namespace
