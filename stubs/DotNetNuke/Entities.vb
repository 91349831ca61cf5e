' Stand-in for the CMS host's API (DotNetNuke.Entities): the module base control, module,
' portal, host and user entities that the module calls. Portal and host settings come from
' the site's web.config; users, roles and module settings from the host tables in MariaDB.
Imports System.Configuration
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security

Namespace DotNetNuke.Entities.Modules

    Public Interface IHydratable
        Sub Fill(ByVal dr As IDataReader)
        Property KeyID() As Integer
    End Interface

    Public Interface IPortable
        Function ExportModule(ByVal ModuleID As Integer) As String
        Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer)
    End Interface

    Public Interface IUpgradeable
        Function UpgradeModule(ByVal Version As String) As String
    End Interface

    Public Interface IActionable
        ReadOnly Property ModuleActions() As Actions.ModuleActionCollection
    End Interface

    Public Class ModuleInfo
        Public Property ModuleID As Integer
        Public Property TabID As Integer
        Public Property PortalID As Integer
        Public Property ModuleTitle As String
    End Class

    Public Class ModuleController
        Public Function GetModuleSettings(ByVal ModuleId As Integer) As Hashtable
            Dim settings As New Hashtable
            For Each row As DataRow In Db.Rows("SELECT SettingName, SettingValue FROM ModuleSettings WHERE ModuleId = @p0", ModuleId).Rows
                settings(row("SettingName")) = Convert.ToString(row("SettingValue"))
            Next
            Return settings
        End Function

        Public Sub DeleteModuleSetting(ByVal ModuleId As Integer, ByVal SettingName As String)
            Db.Execute("DELETE FROM ModuleSettings WHERE ModuleId = @p0 AND SettingName = @p1", ModuleId, SettingName)
        End Sub
    End Class

    ''' <summary>
    ''' Base of a module control. The host sets ModuleConfiguration; a control it did not
    ''' configure still gets the current portal and user.
    ''' </summary>
    Public Class PortalModuleBase
        Inherits System.Web.UI.UserControl

        Private _moduleId As Integer = Null.NullInteger
        Private _localResourceFile As String
        Private _settings As Hashtable
        Private _nextActionId As Integer = -1

        ''' <summary>
        ''' A control made with New rather than loaded from its file resolves "~/" URLs against
        ''' the site's root; a loaded control's own path replaces this one.
        ''' </summary>
        Public Sub New()
            If HttpContext.Current IsNot Nothing Then AppRelativeVirtualPath = "~/Default.aspx"
        End Sub

        Public Property ModuleConfiguration As ModuleInfo

        Public Property ModuleId() As Integer
            Get
                If _moduleId = Null.NullInteger AndAlso ModuleConfiguration IsNot Nothing Then Return ModuleConfiguration.ModuleID
                Return _moduleId
            End Get
            Set(ByVal value As Integer)
                _moduleId = value
            End Set
        End Property

        Public ReadOnly Property PortalSettings() As PortalSettings
            Get
                Dim context As HttpContext = HttpContext.Current
                If context Is Nothing Then Return New PortalSettings
                If context.Items("PortalSettings") Is Nothing Then context.Items("PortalSettings") = New PortalSettings
                Return CType(context.Items("PortalSettings"), PortalSettings)
            End Get
        End Property

        Public ReadOnly Property PortalId() As Integer
            Get
                Return PortalSettings.PortalId
            End Get
        End Property

        Public ReadOnly Property UserInfo() As UserInfo
            Get
                Return UserController.GetCurrentUserInfo()
            End Get
        End Property

        Public ReadOnly Property UserId() As Integer
            Get
                Return UserInfo.UserID
            End Get
        End Property

        ''' <summary>App_LocalResources beside the control, named after its file.</summary>
        Public Property LocalResourceFile() As String
            Get
                If _localResourceFile Is Nothing Then
                    Return TemplateSourceDirectory & "/App_LocalResources/" & IO.Path.GetFileName(AppRelativeVirtualPath)
                End If
                Return _localResourceFile
            End Get
            Set(ByVal value As String)
                _localResourceFile = value
            End Set
        End Property

        Public ReadOnly Property Settings() As Hashtable
            Get
                ' DNN's PortalModuleBase lays the tab-module settings over the module settings;
                ' this stub reads only the ModuleSettings rows, once per control, so a key kept as
                ' a tab-module setting is missing here.
                If _settings Is Nothing Then _settings = New ModuleController().GetModuleSettings(ModuleId)
                Return _settings
            End Get
        End Property

        Public Function EditUrl() As String
            Return Globals.NavigateURL(PortalSettings.ActiveTab.TabID, "Edit", "mid=" & ModuleId)
        End Function

        Public Function GetNextActionID() As Integer
            _nextActionId += 1
            Return _nextActionId
        End Function

    End Class

End Namespace

Namespace DotNetNuke.Entities.Modules.Actions

    Public Class ModuleAction
        Public Property ID As Integer
        Public Property Title As String
        Public Property CommandName As String
        Public Property CommandArgument As String
        Public Property Icon As String
        Public Property Url As String
        Public Property UseActionEvent As Boolean
        Public Property Secure As SecurityAccessLevel
        Public Property Visible As Boolean
        Public Property NewWindow As Boolean
    End Class

    Public Class ModuleActionCollection
        Inherits List(Of ModuleAction)

        Public Overloads Function Add(ByVal ID As Integer, ByVal Title As String, ByVal CmdName As String, ByVal CmdArg As String, ByVal Icon As String, ByVal Url As String, ByVal UseActionEvent As Boolean, ByVal Secure As SecurityAccessLevel, ByVal Visible As Boolean, ByVal NewWindow As Boolean) As ModuleAction
            Dim action As New ModuleAction With {.ID = ID, .Title = Title, .CommandName = CmdName, .CommandArgument = CmdArg, .Icon = Icon, .Url = Url, .UseActionEvent = UseActionEvent, .Secure = Secure, .Visible = Visible, .NewWindow = NewWindow}
            Add(action)
            Return action
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Entities.Portals

    Public Class TabInfo
        Public Property TabID As Integer
    End Class

    Public Class PortalAliasInfo
        Public Property HTTPAlias As String
    End Class

    ''' <summary>The portal of the site, read from web.config's appSettings.</summary>
    Public Class PortalSettings
        Public Property PortalId As Integer
        Public Property PortalName As String
        Public Property Email As String
        Public Property Currency As String
        Public Property Description As String
        Public Property TimeZoneOffset As Integer
        Public Property ActiveTab As New TabInfo
        Public Property LoginTabId As Integer
        Public Property UserTabId As Integer
        Public Property UserRegistration As Integer
        Public Property PortalAlias As New PortalAliasInfo
        Public Property HomeDirectory As String
        Public Property HomeDirectoryMapPath As String
        Public Property AdministratorRoleId As Integer

        ''' <summary>
        ''' In DNN the portal settings come from the portal's record in the database; this stub
        ''' reads appSettings, so a missing PortalId gives 0 and a missing tabid gives 1, and every
        ''' construction runs the Roles query below.
        ''' </summary>
        Public Sub New()
            Dim cfg As Specialized.NameValueCollection = ConfigurationManager.AppSettings
            PortalId = CInt(If(cfg("PortalId"), "0"))
            PortalName = cfg("PortalName")
            Email = cfg("PortalEmail")
            Currency = cfg("PortalCurrency")
            Description = cfg("PortalDescription")
            TimeZoneOffset = CInt(If(cfg("TimeZoneOffset"), "0"))
            LoginTabId = CInt(If(cfg("LoginTabId"), "-1"))
            UserTabId = CInt(If(cfg("UserTabId"), "-1"))
            UserRegistration = CInt(If(cfg("UserRegistration"), "0"))
            PortalAlias.HTTPAlias = cfg("PortalAlias")
            HomeDirectory = Globals.ApplicationPath & "/" & cfg("HomeDirectory")
            Dim context As HttpContext = HttpContext.Current
            If context IsNot Nothing Then
                HomeDirectoryMapPath = context.Server.MapPath(HomeDirectory)
                ActiveTab.TabID = CInt(If(context.Request.QueryString("tabid"), "1"))
            End If
            AdministratorRoleId = CInt(If(Db.Rows("SELECT RoleId FROM Roles WHERE PortalId = @p0 AND RoleName = 'Administrators'", PortalId).Rows.Cast(Of DataRow).Select(Function(r) r(0)).FirstOrDefault(), -1))
        End Sub
    End Class

End Namespace

Namespace DotNetNuke.Entities.Host

    Public Class HostSettings
        ''' <summary>A host setting is an appSettings entry of web.config, "" when missing.</summary>
        Public Shared Function GetHostSetting(ByVal key As String) As String
            ' DNN keeps host settings in its database; here each one is read from appSettings, so
            ' a setting stored only in the host tables comes back empty.
            Return If(ConfigurationManager.AppSettings(key), "")
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Entities.Users

    Public Class UserMembership
        Public Property Email As String
    End Class

    Public Class UserProfile
        ''' <summary>Minutes from UTC.</summary>
        Public Property TimeZone As Integer
    End Class

    Public Class UserInfo
        Public Property UserID As Integer = -1
        Public Property PortalID As Integer
        Public Property Username As String = ""
        Public Property DisplayName As String = ""
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Membership As New UserMembership
        Public Property Profile As New UserProfile
        Public Property Roles As String() = New String() {}

        Public Function IsInRole(ByVal role As String) As Boolean
            ' Only the role names loaded for this user count here; DNN's IsInRole also answers
            ' True for a superuser.
            Return Roles.Any(Function(r) String.Equals(r, role, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class UserController

        ''' <summary>The user the host page signed in for this request, else the anonymous one.</summary>
        Public Shared Function GetCurrentUserInfo() As UserInfo
            If HttpContext.Current IsNot Nothing AndAlso TypeOf HttpContext.Current.Items("UserInfo") Is UserInfo Then
                Return CType(HttpContext.Current.Items("UserInfo"), UserInfo)
            End If
            Return New UserInfo
        End Function

        Public Shared Function GetUser(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal isHydrated As Boolean) As UserInfo
            Return Load("UserId = @p1", PortalId, UserId)
        End Function

        Public Shared Function GetUserByName(ByVal PortalId As Integer, ByVal Username As String) As UserInfo
            Return Load("Username = @p1", PortalId, Username)
        End Function

        Private Shared Function Load(ByVal where As String, ByVal PortalId As Integer, ByVal key As Object) As UserInfo
            Dim rows As DataRowCollection = Db.Rows("SELECT * FROM Users WHERE PortalId = @p0 AND " & where, PortalId, key).Rows
            If rows.Count = 0 Then Return Nothing
            Dim row As DataRow = rows(0)
            Dim user As New UserInfo With {.UserID = CInt(row("UserId")), .PortalID = PortalId, .Username = CStr(row("Username")), .DisplayName = CStr(row("DisplayName")), .FirstName = CStr(row("FirstName")), .LastName = CStr(row("LastName"))}
            user.Membership.Email = CStr(row("Email"))
            user.Profile.TimeZone = CInt(row("TimeZone"))
            user.Roles = Db.Rows("SELECT r.RoleName FROM UserRoles ur JOIN Roles r ON r.RoleId = ur.RoleId WHERE ur.UserId = @p0", user.UserID).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
            Return user
        End Function

    End Class

End Namespace
