Option Strict On
Option Explicit On


Partial Public Class MenuEdit

    '''<summary>
    '''Control menutab.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents menutab As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''Control menupages.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents menupages As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Control MnuConfig.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MnuConfig As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Control lblportaltit.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblportaltit As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lblportal.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblportal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lblalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblalias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtalias As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control reqalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqalias As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Control vlalias.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vlalias As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Control lbleditors.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbleditors As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lsteditors.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lsteditors As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Control lblreaders.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblreaders As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstreaders.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstreaders As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Control lbllanguages.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbllanguages As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtlanguages.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtlanguages As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control btnok.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control btncancel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Control MnuItems.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MnuItems As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Control btnaddroot.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnaddroot As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Control lblroot.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblroot As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control menutree.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents menutree As Global.Telerik.Web.UI.RadTreeView

    '''<summary>
    '''Control DSMenuItems.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DSMenuItems As Global.DrataVia.ServerControls.MenuDataSource

    '''<summary>
    '''Control ItemEdit.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ItemEdit As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''Control lbltitle.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txttitle.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txttitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control iconimagelabel.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents iconimagelabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control simplesmenuitem.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents simplesmenuitem As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Control patternicon.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents patternicon As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Control customicon.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents customicon As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Control lblimage.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblimage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ItemImage.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ItemImage As Global.DrataVia.ValdaRex.UI.ImagePicker

    '''<summary>
    '''Control lblicone.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblicone As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control iconinput.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents iconinput As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control lbldescription.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbldescription As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtdescription.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtdescription As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control lblopen.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblopen As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control cmbopen.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmbopen As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control lblitreaders.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblitreaders As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control Readers.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Readers As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Control lblurl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblurl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ItemURL.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ItemURL As Global.DrataVia.ValdaRex.UI.URLPicker

    '''<summary>
    '''Control lbllanguage.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbllanguage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtlanguage.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtlanguage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control lbllocal.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbllocal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control chklocal.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chklocal As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control lblnamekey.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblnamekey As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtnamekey.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtnamekey As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control btnokitem.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnokitem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control btncancelitem.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancelitem As Global.System.Web.UI.WebControls.Button
End Class
