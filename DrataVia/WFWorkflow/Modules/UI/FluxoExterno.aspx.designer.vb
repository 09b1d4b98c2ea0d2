Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
Partial Public Class FluxoExterno

    '''<summary>
    '''Control lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control UpdatePanel1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control lblnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control lblprocesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblprocesso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstprocesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstprocesso As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''Control lblentrada.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblentrada As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstentradas.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstentradas As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''Control chksincrono.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chksincrono As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control lblTipoItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTipoItem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstTipoItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstTipoItem As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''Control lblTipoExec.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTipoExec As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstTipoExec.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstTipoExec As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''Control phselitem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phselitem As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control lblSelItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSelItem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlSelItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlSelItem As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control phparams.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phparams As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control lblParam1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam1 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam2 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam3.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam3.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam3 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam4.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam4.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam4 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam5.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam5 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam5.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam5 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam6.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam6.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam6 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam7.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam7.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam7 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam8.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam8 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam8.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam8 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam9.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam9 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam9.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam9 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblParam10.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblParam10 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlParam10.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlParam10 As Global.DrataVia.WFWorkflow.Services.UI.LorvavexContextList

    '''<summary>
    '''Control lblpropagaanexos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblpropagaanexos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lstpropagaanexos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lstpropagaanexos As Global.DrataVia.WFWorkflow.Services.UI.MyList

    '''<summary>
    '''Control chkshowparent.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkshowparent As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control phanexos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phanexos As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control lblanexos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblanexos As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control chkanexos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkanexos As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''Control phLoop.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phLoop As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control lblAttachment.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAttachment As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddlAttachment.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlAttachment As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control lblmaxItems.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblmaxItems As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txtMaxItems.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtMaxItems As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
End Namespace
