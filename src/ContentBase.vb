' A base class for this module's controls, built on PortalModuleBase. It reads the current user's
' personalization profile under "NC_SETTINGS" to choose which locales to offer and which fallback
' to use, and it checks Edit permission on the module. ModuleDirectory, StripLocaleBrackets and
' IncludeLocaleIcon together control the HTML that GetLocaleDisplay builds for a culture.
' BindFallbackLocales fills a drop-down from the enabled locales. SynchronizePortalStore brings
' the portal's folder records in line with the file system.
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization
Imports System.Web.UI
Imports DotNetNuke.Entities
Imports System.IO

Public Class ContentBase
    Inherits DotNetNuke.Entities.Modules.PortalModuleBase

#Region " Properties "

    ''' <remarks>
    ''' Property for the SupportedLocales
    ''' </remarks>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SupportedLocales() As LocaleCollection
        Get
            ' Because this depends on a per-user profile flag, two users can see different lists:
            ' all supported locales when the flag is set, otherwise only the enabled ones.
            If ShowAllLocales = True Then
                Return Localization.GetSupportedLocales
            Else
                Return Localization.GetEnabledLocales
            End If
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ActiveLocales() As LocaleCollection
        Get
            ' Unlike SupportedLocales, this ignores the ShowAllLocales flag. BindFallbackLocales
            ' uses it, so only enabled locales can be chosen as fallbacks.
            Return Localization.GetEnabledLocales
        End Get
    End Property

    ''' <remarks>
    ''' Property for the Module Directory
    ''' </remarks>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ModuleDirectory() As String
        Get
            ' GetLocaleDisplay appends "images/flags/" directly to this path, so the trailing
            ' slash is required for flag URLs to resolve.
            Return "/Desktopmodules/Nuntio.Content/"
        End Get
    End Property

    ''' <remarks>
    ''' Property for the Language of the Form
    ''' </remarks>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CurrentLocale() As String
        Get
            ' The cast throws InvalidCastException if the hosting page is not a DotNetNuke
            ' PageBase.
            Return CType(Page, DotNetNuke.Framework.PageBase).PageCulture.Name
        End Get
    End Property


    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CanEdit() As Boolean
        Get
            ' Checks Edit access to this module for the current user's name.
            Return DotNetNuke.Security.PortalSecurity.HasNecessaryPermission(DotNetNuke.Security.SecurityAccessLevel.Edit, PortalSettings, ModuleConfiguration, UserInfo.Username)
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CanSubmit() As Boolean
        Get
            ' Uses the same Edit access level as CanEdit, so the two properties always return the
            ' same value.
            Return DotNetNuke.Security.PortalSecurity.HasNecessaryPermission(DotNetNuke.Security.SecurityAccessLevel.Edit, PortalSettings, ModuleConfiguration, UserInfo.Username)
        End Get
    End Property

    ''' <remarks>
    ''' Property to strip out the locale brackets
    ''' </remarks>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property StripLocaleBrackets() As Boolean
        Get
            ' Always True, so GetLocaleDisplay always tries to cut the bracketed part from display
            ' names.
            Return True
        End Get
    End Property

    ''' <remarks>
    ''' Property to decide whether to include the locale icon
    ''' </remarks>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property IncludeLocaleIcon() As Boolean
        Get
            ' Always True, so GetLocaleDisplay always puts a flag image before the name.
            Return True
        End Get
    End Property


    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ShowAllLocales() As Boolean
        Get
            ' Only a stored value whose upper-cased text is "TRUE" gives True. A missing entry,
            ' "FALSE" or any other text gives False. For example, "true" gives True and "yes"
            ' gives False.
            Dim objShowAllLocales As Object = DotNetNuke.Services.Personalization.Personalization.GetProfile("NC_SETTINGS", "SHOW_ALL_LOCALES")
            If Not objShowAllLocales Is Nothing Then
                Dim strShowAllLocale As String = objShowAllLocales.ToString.ToUpper
                If strShowAllLocale = "TRUE" Then
                    Return True
                ElseIf strShowAllLocale = "FALSE" Then
                    Return False
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DefaultFallback() As String
        Get
            ' A missing profile entry yields "NONE". Otherwise the stored value's text is returned
            ' unchanged, with no check that it names a locale.
            Dim objDefaultFallback As Object = DotNetNuke.Services.Personalization.Personalization.GetProfile("NC_SETTINGS", "DEFAULT_FALLBACK")
            If Not objDefaultFallback Is Nothing Then
                Return objDefaultFallback.ToString
            Else
                Return "NONE"
            End If
        End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' HomeDirectory is joined with a backslash, so it must be a file system path, not a URL.
    ''' </summary>
    Public Sub SynchronizePortalStore(ByVal PortalId As Integer, ByVal AdministratorRoleId As Integer, ByVal HomeDirectory As String)
        'create fake directory
        Dim fakeDir As String = HomeDirectory & "\diurhhgftgtahfgtrgfd"
        ' If this directory cannot be created, for example because the path is not writable, the
        ' exception leaves the method before Synchronize runs.
        Directory.CreateDirectory(fakeDir)
        If Directory.Exists(fakeDir) Then
            ' The directory was just created and is empty, so the non-recursive delete removes it
            ' without touching other content.
            Directory.Delete(fakeDir)
        End If
        ' synchronize folders database with the file system
        FileSystemUtils.Synchronize(PortalId, AdministratorRoleId, HomeDirectory)
    End Sub


    ''' <remarks>
    ''' Method to bind the fallback locales to the drop down
    ''' </remarks>
    Protected Sub BindFallbackLocales(ByRef drp As System.Web.UI.WebControls.DropDownList)
        'clear out the DDL
        drp.Items.Clear()
        'add the none item
        drp.Items.Add(New System.Web.UI.WebControls.ListItem("No Fallback (hide module)", "-1"))
        ' The first item, value "-1", stands for no fallback. Each enabled locale is then added
        ' with its display name as text and its culture name as value.
        For i As Integer = 0 To ActiveLocales.Count - 1
            ' CreateSpecificCulture turns a neutral code into a specific culture, for example "en"
            ' into "en-US". An unrecognised code throws.
            Dim objLocale As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture(CType(ActiveLocales(i).Value, Locale).Code)
            drp.Items.Add(New System.Web.UI.WebControls.ListItem(objLocale.DisplayName, objLocale.Name))
        Next
    End Sub

    ''' <remarks>
    ''' Method to show locale display
    ''' </remarks>
    Protected Function GetLocaleDisplay(ByVal Locale As System.Globalization.CultureInfo) As String
        Dim strHTML As String = ""
        Dim strDisplayName As String
        ' Takes the text after the first hyphen, so "en-US" gives "US". With no hyphen, IndexOf
        ' returns -1 and the whole name is used, so "fr" gives "fr".
        Dim strRegion As String = Locale.Name.Substring(Locale.Name.IndexOf("-") + 1)
        strDisplayName = Locale.DisplayName
        If StripLocaleBrackets Then
            Try
                ' For "English (United States)" the bracket is at index 8, so Substring(0, 7)
                ' gives "English". With no bracket the length is -2, Substring throws, and the
                ' catch keeps the full display name.
                strDisplayName = Locale.DisplayName.Substring(0, Locale.DisplayName.IndexOf("(") - 1).Trim
            Catch
            End Try
        End If
        If IncludeLocaleIcon Then
            ' For "en-US" this gives src "/Desktopmodules/Nuntio.Content/images/flags/US.gif" and
            ' alt "US".
            strHTML += "<img src=" & Chr(34) & ModuleDirectory & "images/flags/" & strRegion & ".gif" & Chr(34) & " alt=" & Chr(34) & strRegion & Chr(34) & " />"
        End If
        ' The display name is added after the icon, so the flag comes first in the returned HTML.
        strHTML += strDisplayName
        Return strHTML
    End Function
#End Region

End Class
