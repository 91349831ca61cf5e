' A user control that lists a module's content grouped by role, with a role dropdown above the
' list. It lets the user switch roles or reorder and delete whole role groups. Page_Init registers
' the dropdown with the AJAX framework, and the first load binds the roles and the grid. Choosing
' a role in the dropdown or from a grid link raises RoleChanged with the role name. Grid image
' buttons change priorities or delete content through ContentController and then rebind the grid.
' The value "GENERIC" is used as a role name for the non-role entry.
Imports DotNetNuke
Imports DotNetNuke.Security
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Search
Imports System
Imports System.Collections
Imports System.Linq
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports DotNetNuke.Entities.Users
Imports System.Security.Cryptography
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security.Roles
Imports System.Text
Imports DotNetNuke.Framework

Public Class uc_Options
    Inherits ContentBase

#Region "Event Handling"

    Public Delegate Sub ContentenChangedEventHandler(ByVal sender As Object, ByVal e As RoleChangedEventArgs)

    Public Event ContentChanged As ContentenChangedEventHandler
    Public Event RoleChanged(ByVal sender As Object, ByVal e As RoleChangedEventArgs)

#End Region

#Region "Private Members"

    Private _identifier As String
    ''' <summary>
    ''' "GENERIC" is both the value of the first dropdown item and the fallback when nothing is
    ''' selected.
    ''' </summary>
    Private _selectedRole As String = "GENERIC"
    Private _moduleId As Integer

#End Region

#Region "Protected Members"

    Protected WithEvents lblResult As System.Web.UI.WebControls.Literal
    Protected WithEvents cboRoles As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents grdContent As Global.System.Web.UI.WebControls.DataGrid
#End Region

#Region "Properties"

    Public ReadOnly Property LocalResourceFile() As String
        Get
            Return ModuleDirectory & "controls/App_LocalResources/uc_Options.ascx"
        End Get
    End Property

    Public Property ModuleId() As Integer
        Get
            Return _moduleId
        End Get
        Set(ByVal value As Integer)
            _moduleId = value
        End Set
    End Property

    Public Property Identifier() As String
        Get
            Return _identifier
        End Get
        Set(ByVal value As String)
            _identifier = value
        End Set
    End Property

    Public Property SelectedRole() As String
        Get
            Try
                ' The getter always tries to read the dropdown first. A value given to the setter
                ' only lasts until the next successful read, but BindRoles uses it to preselect an
                ' item.
                _selectedRole = cboRoles.SelectedValue
            Catch
            End Try

            If _selectedRole = "" Then
                _selectedRole = "GENERIC"
            End If

            Return _selectedRole
        End Get
        Set(ByVal value As String)
            _selectedRole = value
        End Set
    End Property

#End Region

#Region "Event Handler"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

        ' Registers the dropdown as a postback control with the AJAX framework, so its change
        ' event is handled by a postback.
        AJAX.RegisterPostBackControl(Me.cboRoles)

    End Sub

    ''' <summary>
    ''' Handles the Load event of the Page object.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Binding only on the first request keeps the dropdown selection and grid state across
        ' postbacks. ContentButton_Click rebinds the grid itself.
        If (Not Page.IsPostBack) Then

            BindRoles()
            BindContentGrid()

        End If

        'Localize the Form
        LocalizeForm()
    End Sub

#End Region

#Region "Private Methods"

    Private Sub LocalizeForm()

    End Sub

    Private Sub BindRoles()

        Try
            Dim objRctl As New RoleController

            cboRoles.DataSource = objRctl.GetPortalRoles(PortalId)
            cboRoles.DataBind()
            ' The localized "GENERIC" item is inserted at index 0, ahead of the portal roles.
            cboRoles.Items.Insert(0, New System.Web.UI.WebControls.ListItem(Localization.GetString("lblGeneric.Text", LocalResourceFile), "GENERIC"))

            ' If no item has _selectedRole as its value, FindByValue returns Nothing and the
            ' resulting exception is swallowed, leaving the default selection in place.
            cboRoles.Items.FindByValue(_selectedRole).Selected = True

        Catch ex As Exception

        End Try



    End Sub

    Private Sub BindContentGrid()

        Dim ctlContent As New ContentController
        Dim colContent As ContentCollection = ctlContent.ListContent(ModuleId)

        ' The grid shows the result of GetRoleContentUnique over the module's full content list.
        grdContent.DataSource = colContent.GetRoleContentUnique()
        grdContent.DataBind()

        Localization.LocalizeDataGrid(grdContent, LocalResourceFile)

        SetSortArrows()

    End Sub

    ''' <summary>
    ''' Hides the up button on the first row and the down button on the last row, so with one row
    ''' both are hidden. The button is read from control index 1 of column 2 and column 3, so the
    ''' grid template must keep that layout.
    ''' </summary>
    Private Sub SetSortArrows()

        Dim dgItem As DataGridItem
        Dim ibtnDown, ibtnUp As ImageButton

        Dim intItems As Integer = grdContent.Items.Count
        Dim intCurrent As Integer = 1

        For Each dgItem In grdContent.Items
            If intCurrent = 1 Then
                ibtnUp = DirectCast(dgItem.Cells(2).Controls(1), ImageButton)
                ibtnUp.Visible = False
            End If
            If intCurrent = intItems Then
                ibtnDown = DirectCast(dgItem.Cells(3).Controls(1), ImageButton)
                ibtnDown.Visible = False
            End If

            intCurrent = intCurrent + 1
        Next

    End Sub

    Public Function GetRolename(ByVal Rolename As String) As String
        Dim strReturn As String

        ' Maps the stored "GENERIC" marker to its localized label; any other role name is shown as
        ' stored.
        If Rolename = "GENERIC" Then
            strReturn = Localization.GetString("lblGeneric.Text", LocalResourceFile)
        Else
            strReturn = Rolename
        End If

        Return strReturn
    End Function

    Protected Sub cboRoles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboRoles.SelectedIndexChanged
        RaiseEvent RoleChanged(Me, New RoleChangedEventArgs(cboRoles.SelectedItem.Value))
    End Sub

    Protected Sub cmdContent_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cmdButton As LinkButton = DirectCast(sender, LinkButton)
        RaiseEvent RoleChanged(Me, New RoleChangedEventArgs(cmdButton.CommandArgument))
    End Sub

    Public Sub ContentButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Dim cmdButton As ImageButton = CType(sender, ImageButton)
        Dim strCmd As String = cmdButton.CommandName
        ' CommandArgument is "role|position". If the position is missing or non-numeric, it stays
        ' 1. For example, "Editors|3" with command "up" calls SetPriority("Editors", 3, -1).
        Dim strRole As String = cmdButton.CommandArgument.Split("|"c)(0)

        Dim intPosition As Integer = 1
        Try
            intPosition = Convert.ToInt32(cmdButton.CommandArgument.Split("|"c)(1))
        Catch
        End Try

        Dim ctlContent As ContentController
        Dim objContent As ContentInfo

        Select Case strCmd.ToLower

            Case "up"
                SetPriority(strRole, intPosition, -1)


            Case "down"
                SetPriority(strRole, intPosition, 1)

            ' Deletes every content item whose role matches, ignoring case. Reorder then renumbers
            ' the remaining priorities.
            Case "delete"

                ctlContent = New ContentController
                For Each objContent In ctlContent.ListContent(ModuleId).Items
                    If objContent.Role.ToLower = strRole.ToLower Then
                        ctlContent.DeleteContent(objContent.ContentId)
                    End If
                Next

                Reorder()

        End Select

        ' The grid is rebound after every command, including unrecognized ones.
        BindContentGrid()

    End Sub

    Private Sub Reorder()

        Dim ctlContent As New ContentController

        Dim colContent As ContentCollection = ctlContent.ListContent(ModuleId)
        Dim objContent As ContentInfo
        Dim strRole As String = ""

        Dim Counter As Integer = -1
        Dim intPrio As Integer

        ' Walks the collection in order and starts a new priority each time the role changes;
        ' items of the same role share one. Roles A, A, B become 1, 1, 2, because the first change
        ' sets Counter to 0 + 1. Only consecutive items of a role are grouped.
        For intPrio = 0 To colContent.Count - 1
            objContent = colContent.GetContent(intPrio)

            If objContent.Role <> strRole Then
                If Counter = -1 Then
                    Counter = intPrio + 1
                Else
                    Counter = Counter + 1
                End If

                ctlContent.UpdatePriority(objContent.ContentId, Counter)
                strRole = objContent.Role

            Else

                ctlContent.UpdatePriority(objContent.ContentId, Counter)

            End If

        Next

    End Sub

    Public Sub SetPriority(ByVal strRole As String, ByVal OldPosition As Integer, ByVal Offset As Integer)

        Dim ctlContent As New ContentController

        Dim colContent As ContentCollection = ctlContent.ListContent(ModuleId)

        ' Offset is added to OldPosition. Example: old 3 with -1 gives target 2.
        Dim intNewPosition As Integer = OldPosition + Offset
        Dim intHighestPriority As Integer = colContent.HighestPriority

        Dim objContent, objContentU As ContentInfo

        ' When the target is outside 0 to HighestPriority, no other item is moved.
        If intNewPosition > intHighestPriority Or intNewPosition < 0 Then

        ElseIf colContent.Count > 0 Then

            ' Items already at the target take OldPosition, which swaps the two groups. With role
            ' X at 3 moving up, items at 2 move to 3.
            For Each objContent In colContent.Items
                If objContent.Priority = intNewPosition Then
                    ctlContent.UpdatePriority(objContent.ContentId, OldPosition)
                End If
            Next

        End If

        ' Every item of the given role, matched ignoring case, then takes the target priority.
        For Each objContentU In colContent.Items
            If objContentU.Role.ToLower = strRole.ToLower Then
                ctlContent.UpdatePriority(objContentU.ContentId, intNewPosition)
            End If
        Next

    End Sub


#End Region

End Class

''' <summary>
''' Carries the role name chosen in uc_Options: either "GENERIC" or a role value from the dropdown
''' or a grid button.
''' </summary>
Public Class RoleChangedEventArgs

    Private _rolename As String

    Public Sub New(ByVal strRole As String)
        _rolename = strRole
    End Sub

    Public Property RoleName() As String
        Get
            Return _rolename
        End Get
        Set(ByVal value As String)
            _rolename = value
        End Set
    End Property

End Class
