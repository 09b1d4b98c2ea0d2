Option Strict On
Option Explicit On


Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources

    '''<summary>
    '''pnlInsert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlInsert As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''btnInserirSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInserirSQL As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnInserirXML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInserirXML As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnInsertForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInsertForm As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnInserirFormula control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInserirFormula As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnInserirWEB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInserirWEB As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnInserirRest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnInserirRest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSQL As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblSubTitleSql control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSubTitleSql As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblconnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblconnection As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstconnection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstconnection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblprocname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblprocname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtprocname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtprocname As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnconfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnconfig As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''obrprocname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents obrprocname As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''phParametros control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phParametros As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbltestparam control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltestparam As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lstParam control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstParam As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''phParamSaida control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phParamSaida As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblParamSaida control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblParamSaida As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblCampos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCampos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btntest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btntest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancelsql control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancelsql As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblformat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblformat As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlXML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlXML As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblSubTitleXML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSubTitleXML As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rdbXmlType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdbXmlType As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''pnlXmlFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlXmlFile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblfilename control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblfilename As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''impupload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents impupload As Global.System.Web.UI.HtmlControls.HtmlInputFile

    '''<summary>
    '''pnlXmlForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlXmlForm As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblXmlForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblXmlForm As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlXmlForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlXmlForm As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnokxml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnokxml As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btncancelxml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btncancelxml As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlForm As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''hidFormDataSourceName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidFormDataSourceName As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lblSubTitleForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSubTitleForm As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblFormName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFormName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''divFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divFields As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblOrderByFieldForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOrderByFieldForm As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlOrderByFieldForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlOrderByFieldForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''rdbOrderByFieldsForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdbOrderByFieldsForms As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lblFormFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFormFields As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblusedFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblusedFields As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dataFieldsForms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dataFieldsForms As Global.DrataVia.ServerControls.SelectList

    '''<summary>
    '''btnOKForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnOKForm As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnCancelForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCancelForm As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlRest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlRest As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''hdApiResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdApiResult As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lblSubTitleRest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSubTitleRest As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMainInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMainInfo As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''txtName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rblAuthType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblAuthType As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''pnlAuth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAuth As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblAuthUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAuthUser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rfvAuthUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rfvAuthUser As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''txtAuthUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAuthUser As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblAuthPWD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAuthPWD As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rfvauthPWD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rfvauthPWD As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''txtAuthPWD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAuthPWD As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
