Option Strict On
Option Explicit On

Imports Lorvavex.Forms.Engine.ServerControls

Partial Public Class ConfigFrame

    '''<summary>
    '''ltitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''noselection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents noselection As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlPagina control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPagina As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblApelido control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblApelido As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtApelido control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtApelido As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbltitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbltitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTitulo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTitulo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlSensibleData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSensibleData As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblsensivel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblsensivel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlSensivel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSensivel As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''pnlDefaultValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDefaultValue As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''defValueLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents defValueLbl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctxDefaultValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctxDefaultValue As Global.Lorvavex.Forms.Engine.ServerControls.FormsContextPicker

    '''<summary>
    '''pnlFormFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFormFields As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btnCampos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCampos As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlTooltip control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTooltip As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblToolTip control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblToolTip As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtToolTip control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtToolTip As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''phTextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phTextBox As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''detMask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents detMask As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblMask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMask As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtMask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMask As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''detPlaceHolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents detPlaceHolder As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblPlaceHolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPlaceHolder As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtPlaceHolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPlaceHolder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnValidacao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnValidacao As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblTextMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTextMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlTextMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlTextMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dettextrows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dettextrows As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRows As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRows As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''phFileControls control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phFileControls As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblFileName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFileName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtFileName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFileName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblExtentions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExtentions As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtExtensoes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtExtensoes As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlRepeatColumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlRepeatColumns As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblRepeatColums control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRepeatColums As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtRepeatColums control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRepeatColums As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlRepeatDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlRepeatDirection As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblRepeatDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRepeatDirection As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlRepeatDirection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlRepeatDirection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''phItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phItems As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''btnCollection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCollection As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblOrderByText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOrderByText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlSorted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSorted As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblSelPor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSelPor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlSelectBy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSelectBy As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''pnlDataSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDataSource As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btnDataSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDataSource As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlAutoComplete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAutoComplete As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblAutoComplete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAutoComplete As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlAutoComplete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlAutoComplete As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''phHtmlConfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phHtmlConfig As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblControlMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblControlMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlMsgBoardMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlMsgBoardMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblTemplateMsgBoard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTemplateMsgBoard As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlTemplateMsgBoard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlTemplateMsgBoard As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblTemplateMsgBoardCont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTemplateMsgBoardCont As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlTemplateMsgBoardCont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlTemplateMsgBoardCont As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''pnlDefaultVisibility control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDefaultVisibility As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblDefaultVisibility control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultVisibility As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlDefaultVisibility control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlDefaultVisibility As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''pnlDIVControls control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDIVControls As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblVisibilityMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVisibilityMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlVisibilityMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlVisibilityMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblConditionalShow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblConditionalShow As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctxConditionalShow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctxConditionalShow As Global.Lorvavex.Forms.Engine.ServerControls.FormsContextPicker

    '''<summary>
    '''phContentControls control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phContentControls As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblHabilitado control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHabilitado As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlEnabled As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblDisableAfterEdit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDisableAfterEdit As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlDisableAfterEdit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlDisableAfterEdit As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblObrigatorio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblObrigatorio As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlObrigatorio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlObrigatorio As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblObrigatorioMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblObrigatorioMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtObrigatorioMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtObrigatorioMsg As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlDBMaxLenght control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDBMaxLenght As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblDBMaxLenght control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDBMaxLenght As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtDBMaxLenght control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDBMaxLenght As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlSelectionMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSelectionMode As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblSelectionMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSelectionMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlSelectionMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSelectionMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''phFormChild control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phFormChild As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lblChildMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblChildMode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlChildMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlChildMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblWindowWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWindowWidth As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtWindowWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWindowWidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblWindowHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWindowHeight As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtWindowHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWindowHeight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSaveParent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSaveParent As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlSaveParent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSaveParent As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblAddText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAddText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtAddText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAddText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlAcessar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAcessar As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btnAcessa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAcessa As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlEditar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlEditar As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btnEdita control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEdita As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlExcluir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlExcluir As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btnExclui control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExclui As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtHidden control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHidden As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidConfig control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidConfig As Global.System.Web.UI.WebControls.HiddenField
End Class
