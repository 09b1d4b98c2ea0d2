Partial Public Class LorvavexFormData1
    
    '''<summary>
    '''Controle lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Controle lblFormSel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFormSel As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Controle ddlForms.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlForms As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''Controle chkChangeAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkChangeAlias As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''Controle pnlAttName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlAttName As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Controle lblAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAlias As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Controle txtAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtAlias As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''Controle vlAlias.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlAlias As Global.System.Web.UI.WebControls.RegularExpressionValidator
    
    '''<summary>
    '''Controle chkSaveJSON.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkSaveJSON As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''Controle chkSingleItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkSingleItem As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''Controle pnlFilters.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlFilters As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Controle lblAddFilter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAddFilter As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Controle ddlFilterFields.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterFields As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''Controle ddlOperation.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlOperation As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''Controle ctxOpValue.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ctxOpValue As Global.DrataVia.WFWorkflow.Services.UI.LorvavexValuePicker
    
    '''<summary>
    '''Controle btnAddFilter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAddFilter As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''Controle grdFilter.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents grdFilter As Global.Telerik.Web.UI.RadGrid
    
    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
