Option Strict On
Option Explicit On


Partial Public Class Configuration

    '''<summary>
    '''litGeneral control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litGeneral As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblsitetitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsitetitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txttitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txttitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblcontainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcontainer As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstcontainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstcontainer As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbltemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltemplate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lsttemplates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lsttemplates As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblbasepath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblbasepath As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtbasepath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtbasepath As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblcompatibility control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblcompatibility As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkcompatibility control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkcompatibility As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblemaillogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblemaillogin As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkemaillogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkemaillogin As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblpageexport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpageexport As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkexport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkexport As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblselfregistering control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblselfregistering As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkselfregistering control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkselfregistering As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblviewstate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblviewstate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstviewstate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstviewstate As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lbllogintext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbllogintext As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtlogintext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtlogintext As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbllanguages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbllanguages As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtlanguages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtlanguages As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''litConfigEnc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litConfigEnc As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litConfigEncDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litConfigEncDesc As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btnencconfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnencconfig As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btndecconfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btndecconfig As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''litCaches control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCaches As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litClearCacheDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litClearCacheDesc As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btClearCaches control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btClearCaches As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
End Class
