Option Strict On
Option Explicit On

Imports DrataVia.ServerControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

'''<summary>
'''Classe ControlItem.
'''</summary>
'''<remarks>
'''Classe gerada automaticamente.
'''</remarks>
Partial Public Class ControlItem

    '''<summary>
    '''Controle pnlObservers.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlObservers As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle groupObservers.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents groupObservers As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle refreshTimer.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents refreshTimer As Global.System.Web.UI.Timer

    '''<summary>
    '''Controle lblobserv.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblobserv As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle phExecObs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phExecObs As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblFilterobs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFilterobs As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlFilterobs.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlFilterobs As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblcriacao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblcriacao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle datefrom.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents datefrom As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''Controle lblto.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblto As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle dateto.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents dateto As Global.DrataVia.ServerControls.DatePicker

    '''<summary>
    '''Controle chkFinished.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents chkFinished As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Controle lblrole.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblrole As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle listaAcesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents listaAcesso As Global.DrataVia.ServerControls.AccessList

    '''<summary>
    '''Controle phWaitOBS.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phWaitOBS As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblWaitMessage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblWaitMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle btnobserv.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnobserv As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle pnlReassign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlReassign As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle groupReassign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents groupReassign As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle refreshAssignTimer.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents refreshAssignTimer As Global.System.Web.UI.Timer

    '''<summary>
    '''Controle lblReassign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblReassign As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle phExecReassign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phExecReassign As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle phWaitReassign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phWaitReassign As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle lblWaitReassignMessage.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblWaitReassignMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblFromUser.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblFromUser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle usrFrom.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents usrFrom As Global.DrataVia.ServerControls.UserPicker

    '''<summary>
    '''Controle lblToUser.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblToUser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle usrTo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents usrTo As Global.DrataVia.ServerControls.UserPicker

    '''<summary>
    '''Controle lblprocess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblprocess As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlprocess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlprocess As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnAssign.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnAssign As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle pnlRestart.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlRestart As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle groupRestart.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents groupRestart As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle lblTitRestart.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblTitRestart As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lblSelProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSelProcess As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlRstProcess.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlRstProcess As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle lblfindItem.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblfindItem As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtItemId.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtItemId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle vlItemId.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents vlItemId As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controle btnSearch.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle lblItemInfo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblItemInfo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblSearchResult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSearchResult As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lblSelStep.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lblSelStep As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ddlSteps.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents ddlSteps As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle btnRestart.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnRestart As Global.System.Web.UI.WebControls.Button
End Class
