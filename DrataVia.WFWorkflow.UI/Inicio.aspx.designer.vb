Option Strict On
Option Explicit On


Partial Public Class Inicio

    '''<summary>
    '''Controle lblModuleName.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle tbConfig.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents tbConfig As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''Controle configPages.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents configPages As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Controle Configuracoes.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Configuracoes As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle lblrole.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblrole As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle listaacesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents listaacesso As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Controle chkautoexec.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkautoexec As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle chkhidden.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkhidden As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle configsla.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents configsla As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Controle rptSLA.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents rptSLA As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btncancel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar move a declaração do campo do arquivo de designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
