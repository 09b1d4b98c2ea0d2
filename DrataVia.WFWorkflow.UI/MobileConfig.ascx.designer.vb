Option Strict On
Option Explicit On


Partial Public Class MobileConfig

    '''<summary>
    '''phMobileStyle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phMobileStyle As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblTheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTheme As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cpkTheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cpkTheme As Global.DrataVia.ServerControls.ColorPicker

    '''<summary>
    '''lblContrast control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblContrast As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cpkContrast control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cpkContrast As Global.DrataVia.ServerControls.ColorPicker

    '''<summary>
    '''upLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents upLogo As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''btAddLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btAddLogo As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''rptLogos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptLogos As Global.System.Web.UI.WebControls.Repeater
End Class
