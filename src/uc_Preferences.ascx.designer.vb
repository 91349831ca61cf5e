Option Strict On
Option Explicit On

Partial Public Class uc_Preferences

    '''<summary>
    '''lblResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblResult As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPrefHead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPrefHead As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblLocales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLocales As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rblShowLocales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblShowLocales As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lblFallbackLocalePref control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFallbackLocalePref As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''drpFallbackLocalePref control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpFallbackLocalePref As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''cmdUpdatePreferences control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdUpdatePreferences As Global.System.Web.UI.WebControls.LinkButton
End Class
