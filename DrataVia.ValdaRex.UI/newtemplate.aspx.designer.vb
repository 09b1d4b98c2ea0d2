Option Strict On
Option Explicit On


Partial Public Class newtemplate

    '''<summary>
    '''Controle Tutorial.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Tutorial As Global.System.Web.UI.UserControl

    '''<summary>
    '''Controle registrationmodal.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents registrationmodal As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle pnlRegistration.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlRegistration As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle WFRegistration.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents WFRegistration As Global.DrataVia.ValdaRex.Controls.Content.Registration

    '''<summary>
    '''Controle WFPageBanner.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents WFPageBanner As Global.DrataVia.ValdaRex.Controls.Content.PageBanner

    '''<summary>
    '''Controle imagelogo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents imagelogo As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''Controle imagelogo2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents imagelogo2 As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''Controle phUserInfo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phUserInfo As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle imgUser.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents imgUser As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''Controle nomedapessoalabel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents nomedapessoalabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle meudadosbutton.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents meudadosbutton As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle logoffbutton.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents logoffbutton As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle portalbuttonlabel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents portalbuttonlabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle studiobuttonlabel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents studiobuttonlabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle editarportallabel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents editarportallabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle Top.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Top As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Controle Left.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Left As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Controle Main.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Main As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Controle Bottom.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents Bottom As Global.DrataVia.ValdaRex.Controls.Content.Repository

    '''<summary>
    '''Controle phWorkflow.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents phWorkflow As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Controle MainMenu.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents MainMenu As Global.DrataVia.ServerControls.Menu

    '''<summary>
    '''Controle btnlogin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnlogin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle btlogoff.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btlogoff As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle btnedit.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnedit As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle lnkapprove.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lnkapprove As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controle btnadmin.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnadmin As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Controle WFPageToolBar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração da variável do arquivo de designer ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents WFPageToolBar As Global.DrataVia.ValdaRex.Controls.Content.PageToolBar
End Class
