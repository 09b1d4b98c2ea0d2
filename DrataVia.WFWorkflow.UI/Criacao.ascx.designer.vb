Option Strict On
Option Explicit On


Partial Public Class Criacao

    '''<summary>
    '''Controle lblprocessotit.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lblprocessotit As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblprocesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lblprocesso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle pnlItemId.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents pnlItemId As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lbliditemtit.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lbliditemtit As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbliditem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lbliditem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtnome.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle lblprioridade.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lblprioridade As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle optPrioridade.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents optPrioridade As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Controle InicioDireto.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents InicioDireto As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle btnok.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle pnlDecisoes.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents pnlDecisoes As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lstdecisoes.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo extemporâneo no arquivo de código para o arquivo de designer.
    '''</remarks>
    Protected WithEvents lstdecisoes As Global.System.Web.UI.WebControls.Repeater
End Class
