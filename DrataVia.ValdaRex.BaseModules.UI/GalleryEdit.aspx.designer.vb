Option Strict On
Option Explicit On


Partial Public Class GalleryEdit

    '''<summary>
    '''Objeto lblAvisosGerais.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblAvisosGerais As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto vsuGeral.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents vsuGeral As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''Objeto PainelTabs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents PainelTabs As Global.Telerik.Web.UI.RadTabStrip

    '''<summary>
    '''Objeto Galeria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Galeria As Global.Telerik.Web.UI.RadTab

    '''<summary>
    '''Objeto Imagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Imagem As Global.Telerik.Web.UI.RadTab

    '''<summary>
    '''Objeto Tabs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Tabs As Global.Telerik.Web.UI.RadMultiPage

    '''<summary>
    '''Objeto TabGaleria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents TabGaleria As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Objeto lblGaleria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblGaleria As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto txtGaleria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtGaleria As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Objeto obrTituloGaleria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrTituloGaleria As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Objeto lblGalleryPath.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblGalleryPath As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto txtGalleryPath.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtGalleryPath As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Objeto obrGalleryPath.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrGalleryPath As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Objeto TabImagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents TabImagem As Global.Telerik.Web.UI.RadPageView

    '''<summary>
    '''Objeto btnNewItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnNewItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto pnlEditItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlEditItem As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Objeto lblOrdem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblOrdem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto txtOrdem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtOrdem As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Objeto obrOrdem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrOrdem As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Objeto vlOrdem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlOrdem As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Objeto lblTitulo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto txtTitulo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtTitulo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Objeto lblDescricao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblDescricao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto txtDescricao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtDescricao As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Objeto lblItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblItem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Objeto uplGalleryItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents uplGalleryItem As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''Objeto obrItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents obrItem As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Objeto valFileFormat.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents valFileFormat As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''Objeto btnAdicionarItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAdicionarItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto btnCancelarEdicaoItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnCancelarEdicaoItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto gridImagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents gridImagem As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''Objeto btnNextStepImagem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnNextStepImagem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto btnBackStepGaleria.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnBackStepGaleria As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto btnConcluir.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnConcluir As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto btnConfirmar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnConfirmar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Objeto btnCancelar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo, movendo a declaração do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnCancelar As Global.System.Web.UI.WebControls.Button
End Class
