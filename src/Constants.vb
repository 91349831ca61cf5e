''' <summary>
''' Declares four public string constants, each holding text identical to its own name.
''' </summary>
Public Class Constants
    Public Const CONTENT_ADDED As String = "CONTENT_ADDED"
    Public Const CONTENT_NEWVERSION As String = "CONTENT_NEWVERSION"
    Public Const CONTENT_MADE_VISIBLE As String = "CONTENT_MADE_VISIBLE"
    Public Const CONTENT_MADE_HIDDEN As String = "CONTENT_MADE_HIDDEN"
End Class
