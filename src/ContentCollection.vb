''' <summary>
''' Wraps a list of ContentInfo items and answers lookups over it by role, locale, version and id.
''' It also derives the next version number for a role and locale, and the priority to give a role.
''' Role and locale matching throughout is case-insensitive via ToLower. The constructor starts with
''' an empty list, and SetList swaps in a caller's list.
''' </summary>
Public Class ContentCollection

    ''' <summary>
    ''' Every member reads this list, so passing Nothing to SetList makes later calls throw
    ''' NullReferenceException.
    ''' </summary>
    Private _content As List(Of ContentInfo) = Nothing

    Public Sub New()
        _content = New List(Of ContentInfo)
    End Sub


    Public Sub SetList(ByVal ContentList As List(Of ContentInfo))
        ' Stores the caller's list reference, so later changes made through either the caller or
        ' this collection are seen by both.
        _content = ContentList
    End Sub

    Public Sub AddContent(ByVal objContent As ContentInfo)
        _content.Add(objContent)
    End Sub

    Public Sub Clear()
        _content.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _content.Count
        End Get
    End Property

    Public ReadOnly Property Items() As List(Of ContentInfo)
        Get
            ' Returns the live backing list, so additions made through it change this collection.
            Return _content
        End Get
    End Property

    Public Function GetContent(ByVal Position As Integer) As ContentInfo
        ' Position is zero-based. A value outside 0 to Count - 1 throws
        ' ArgumentOutOfRangeException.
        Return _content(Position)
    End Function

    Public Function FindItem(ByVal Locale As String, ByVal RoleName As String)
        ' Passing Null.NullInteger as the version lets items of any version match.
        Return FindItem(Locale, RoleName, DotNetNuke.Common.Utilities.Null.NullInteger)
    End Function

    Public Function FindItem(ByVal Locale As String, ByVal RoleName As String, ByVal Version As Integer) As ContentInfo
        ' Uses two passes. A published match is preferred; failing that, the first match in list
        ' order is returned, and Nothing if there is none. For example, with version 1 unpublished
        ' and version 2 published, version 2 is returned.
        For Each objContent As ContentInfo In _content
            'first try and retrieve a published item
            If objContent.Role.ToLower = RoleName.ToLower AndAlso objContent.Locale.ToLower = Locale.ToLower AndAlso (objContent.Version = Version Or Version = DotNetNuke.Common.Utilities.Null.NullInteger) AndAlso objContent.IsPublished = True Then
                Return objContent
            End If
        Next
        For Each objContent As ContentInfo In _content
            If objContent.Role.ToLower = RoleName.ToLower AndAlso objContent.Locale.ToLower = Locale.ToLower AndAlso (objContent.Version = Version Or Version = DotNetNuke.Common.Utilities.Null.NullInteger) Then
                Return objContent
            End If
        Next
        Return Nothing
    End Function


    Public Function FindItemById(ByVal ItemId As Integer) As ContentInfo
        For Each objContent As ContentInfo In _content
            ' Returns the first item with this id, or Nothing.
            If objContent.ContentId = ItemId Then
                Return objContent
            End If
        Next
        Return Nothing
    End Function

    Public Function GetNextVersion(ByVal Role As String, ByVal Locale As String) As Integer
        ' Follows the highest Version of the matching entries, so a deleted version is not
        ' given again: versions 1 and 3 for a role and locale give 4, and none give 1.
        Dim intVersion As Integer = 0
        For Each objContent As ContentInfo In Items
            If objContent.Locale.ToLower = Locale.ToLower AndAlso objContent.Role.ToLower = Role.ToLower AndAlso objContent.Version > intVersion Then
                intVersion = objContent.Version
            End If
        Next
        Return intVersion + 1
    End Function

    Public Function HighestPriority() As Integer
        ' Starting at 0 means an empty list, or one where every priority is 0 or less, returns 0.
        Dim intPriority As Integer = 0
        For Each objContent As ContentInfo In Items
            If objContent.Priority > intPriority Then
                intPriority = objContent.Priority
            End If
        Next
        Return intPriority
    End Function

    Public Function GetNextPriority(ByVal Role As String) As Integer
        Dim intPriority As Integer = 0
        If IsRoleInList(Items, Role) Then
            ' A role already present keeps the priority of its first item in list order. A new
            ' role gets one above the highest: priorities 2 and 5 give 6, and an empty collection
            ' gives 1.
            intPriority = GetContentByRole(Role)(0).Priority
        Else
            intPriority = HighestPriority() + 1
        End If
        Return intPriority
    End Function


    Public Function GetRoleContentUnique() As List(Of ContentInfo)
        Dim lst As New List(Of ContentInfo)
        For Each objContent As ContentInfo In Items
            ' Keeps only the first item of each role in list order, so later items of the same
            ' role are dropped.
            If Not IsRoleInList(lst, objContent.Role) Then
                lst.Add(objContent)
            End If
        Next
        Return lst
    End Function

    Public Function GetContentByRole(ByVal Role As String) As List(Of ContentInfo)
        Dim lst As New List(Of ContentInfo)
        For Each objContent As ContentInfo In Items
            If objContent.Role.ToLower = Role.ToLower Then
                lst.Add(objContent)
            End If
        Next
        Return lst
    End Function


    Public Function IsRoleInList(ByVal lst As List(Of ContentInfo), ByVal role As String) As Boolean
        For Each objContentTemp As ContentInfo In lst
            ' A Nothing role or item Role throws NullReferenceException from ToLower.
            If objContentTemp.Role.ToLower = role.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
