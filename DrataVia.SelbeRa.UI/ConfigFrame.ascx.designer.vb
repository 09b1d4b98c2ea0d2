Namespace DrataVia.SelbeRa.UI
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
        '''pnlTituloForm control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlTituloForm As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''btnCampos control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnCampos As Global.System.Web.UI.WebControls.Button
        
        '''<summary>
        '''pnOpenChildInline control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnOpenChildInline As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblOpenChildInline control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblOpenChildInline As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''ddlOpenChildInline control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlOpenChildInline As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlSubSize control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlSubSize As Global.System.Web.UI.WebControls.PlaceHolder
        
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
        '''pnlMask control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlMask As Global.System.Web.UI.WebControls.Panel
        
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
        '''pnlPlaceHolder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlPlaceHolder As Global.System.Web.UI.WebControls.Panel
        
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
        '''pnlFileName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlFileName As Global.System.Web.UI.WebControls.Panel
        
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
        '''pnlRadioCheck control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlRadioCheck As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''lblRepeatColums control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblRepeatColums As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''txtNumColunas control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtNumColunas As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''pnlRepeatDirection control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlRepeatDirection As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''lblRepeatDirection control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblRepeatDirection As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplRepeatDirection control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplRepeatDirection As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''lblRepeatLayout control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblRepeatLayout As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''pnlItems control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlItems As Global.System.Web.UI.WebControls.Panel
        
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
        '''ddlOrderByText control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlOrderByText As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''lblSelPor control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblSelPor As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplSelPor control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplSelPor As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlText control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlText As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblText control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblText As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''txtText control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtText As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''pnlHtmlConfig control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlHtmlConfig As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''lblControlMode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblControlMode As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''ddlControlMode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlControlMode As Global.System.Web.UI.WebControls.DropDownList
        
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
        '''pnlGeral control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlGeral As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''pnlMaxLenght control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlMaxLenght As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblMaxLenght control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblMaxLenght As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''txtMaxLenght control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMaxLenght As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''pnlHabilitado control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlHabilitado As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''lblHabilitado control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblHabilitado As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplEnable control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplEnable As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlReadOnly control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlReadOnly As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblReadOnly control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblReadOnly As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplReadOnly control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplReadOnly As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlDisableAfterEdit control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlDisableAfterEdit As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblDisableAfterEdit control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDisableAfterEdit As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplDisableAfterEdit control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplDisableAfterEdit As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlObrigatorio control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlObrigatorio As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblObrigatorio control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblObrigatorio As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplObrigatorio control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplObrigatorio As Global.System.Web.UI.WebControls.DropDownList
        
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
        '''pnlExtentions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlExtentions As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblExtentions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblExtentions As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''txtExtentions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtExtentions As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''pnlRows control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlRows As Global.System.Web.UI.WebControls.Panel
        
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
        '''dplSelectionMode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplSelectionMode As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlTextBox control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlTextBox As Global.System.Web.UI.WebControls.PlaceHolder
        
        '''<summary>
        '''btnValidacao control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnValidacao As Global.System.Web.UI.WebControls.Button
        
        '''<summary>
        '''lblValidacaoMsg control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblValidacaoMsg As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''txtValidacaoMsg control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtValidacaoMsg As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''lblTextMode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTextMode As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''dplTextMode control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dplTextMode As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''pnlFormGrid control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlFormGrid As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''lblCanInsert control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblCanInsert As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''ddlGridCanInsert control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlGridCanInsert As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''lblCanUpdate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblCanUpdate As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''ddlGridCanUpdate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlGridCanUpdate As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''lblCanDelete control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblCanDelete As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''ddlGridCanDelete control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlGridCanDelete As Global.System.Web.UI.WebControls.DropDownList
        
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
        '''pnlFormGridFormula control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlFormGridFormula As Global.System.Web.UI.WebControls.Panel
        
        '''<summary>
        '''btnGridFormula control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnGridFormula As Global.System.Web.UI.WebControls.Button
        
        '''<summary>
        '''txtHidden control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtHidden As Global.System.Web.UI.WebControls.HiddenField
    End Class
End Namespace
