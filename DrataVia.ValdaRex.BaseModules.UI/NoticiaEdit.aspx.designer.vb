Option Strict On
Option Explicit On


Partial Public Class NoticiaEdit

    '''<summary>
    '''lbltitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txttitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txttitulo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reqtitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqtitulo As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lblsubtitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsubtitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtsubtitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtsubtitulo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblolho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblolho As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtolho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtolho As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblfonte control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblfonte As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtfonte control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtfonte As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblconteudo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblconteudo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''radconteudo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents radconteudo As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''lblimgolho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblimgolho As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkimgolho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkimgolho As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''fupimgolho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fupimgolho As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lblimgbanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblimgbanner As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkimgbanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkimgbanner As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''fupimgbanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fupimgbanner As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lblinicio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblinicio As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dtinicio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dtinicio As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''lblfinal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblfinal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dtfinal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dtfinal As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''chkdestaque control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkdestaque As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lbleditorias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbleditorias As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lsteditorias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lsteditorias As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''lblreaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblreaders As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstreaders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstreaders As Global.DrataVia.ValdaRex.UI.WFAccessList

    '''<summary>
    '''lblpage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblpage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pagepicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pagepicker As Global.DrataVia.ValdaRex.UI.WFPagePicker

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

End Class
