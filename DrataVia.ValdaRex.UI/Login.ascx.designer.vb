Option Strict On
Option Explicit On


Partial Public Class Login1

    '''<summary>
    '''Controle lbllogin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbllogin As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle spacer1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents spacer1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle signonlogin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents signonlogin As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblsenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblsenha As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle spacer2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents spacer2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle signonsenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents signonsenha As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblnsenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblnsenha As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle spacer3.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents spacer3 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle signonnsenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents signonnsenha As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblconf.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblconf As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle spacer4.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents spacer4 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle signonconfsenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents signonconfsenha As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle chklembrar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents chklembrar As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle Spacer5.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Spacer5 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle lbllembra.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbllembra As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle validauser.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents validauser As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle validasenha.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents validasenha As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle validaconf.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents validaconf As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''Controle validaconf2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents validaconf2 As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''Controle lblerro.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblerro As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle btlogin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btlogin As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle Image1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controle btnCadastro.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo-o do arquivo do designer para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnCadastro As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
