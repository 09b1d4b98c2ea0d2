Namespace WFWorkflow.Modules.UI

    Partial Public Class DadosExternos

        '''<summary>
        '''lblModuleName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblModuleName As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lblnome control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblnome As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtnome control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtnome As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''obrnome control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents obrnome As Global.System.Web.UI.WebControls.RequiredFieldValidator

        '''<summary>
        '''lblprocesso control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblprocesso As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lstprocesso control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lstprocesso As Global.DrataVia.WFWorkflow.Services.UI.MyList

        '''<summary>
        '''lbldado control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbldado As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lstdados control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lstdados As Global.DrataVia.ServerControls.CascadingDDL

        '''<summary>
        '''btnok control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''btncancel control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
    End Class
End Namespace
