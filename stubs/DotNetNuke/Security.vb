' Stand-in for the CMS host's API (DotNetNuke.Security): permissions and roles over the host
' tables. Sign-in is a plain stand-in: the host page names the current user.
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace DotNetNuke.Security

    Public Enum SecurityAccessLevel
        ControlPanel = -3
        SkinObject = -2
        Anonymous = -1
        View = 0
        Edit = 1
        Admin = 2
        Host = 3
    End Enum

    Public Class PortalSecurity

        ''' <summary>Viewing is open to all; editing and more need the portal's administrators role.</summary>
        Public Shared Function HasNecessaryPermission(ByVal AccessLevel As SecurityAccessLevel, ByVal PortalSettings As PortalSettings, ByVal ModuleConfiguration As ModuleInfo, ByVal UserName As String) As Boolean
            If AccessLevel <= SecurityAccessLevel.View Then Return True
            Dim user As UserInfo = UserController.GetUserByName(PortalSettings.PortalId, UserName)
            Return user IsNot Nothing AndAlso Db.Rows("SELECT 1 FROM UserRoles WHERE UserId = @p0 AND RoleId = @p1", user.UserID, PortalSettings.AdministratorRoleId).Rows.Count > 0
        End Function

        ''' <summary>Whether the current user is in the named role.</summary>
        Public Shared Function IsInRole(ByVal role As String) As Boolean
            Return UserController.GetCurrentUserInfo().IsInRole(role)
        End Function

    End Class

End Namespace

Namespace DotNetNuke.Security.Roles

    Public Class RoleInfo
        Public Property RoleID As Integer
        Public Property RoleName As String
    End Class

    Public Class RoleController
        Public Function GetPortalRoles(ByVal PortalId As Integer) As ArrayList
            Dim roles As New ArrayList
            For Each row As DataRow In Db.Rows("SELECT RoleId, RoleName FROM Roles WHERE PortalId = @p0 ORDER BY RoleName", PortalId).Rows
                roles.Add(New RoleInfo With {.RoleID = CInt(row("RoleId")), .RoleName = CStr(row("RoleName"))})
            Next
            Return roles
        End Function
    End Class

End Namespace
