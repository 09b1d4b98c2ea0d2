Option Strict On
Option Explicit On


Namespace WFWorkflow.Modules.UI
    Partial Public Class Meeting1

        '''<summary>
        '''lbltitulo control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbltitulo As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''pnldestination control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnldestination As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lbltitdest control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbltitdest As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lbldest control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbldest As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtdestinatarios control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtdestinatarios As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnldestinationCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnldestinationCopy As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lblTitDestCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTitDestCopy As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lblDestCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDestCopy As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtDestinatariosCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDestinatariosCopy As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnldestinationHiddenCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnldestinationHiddenCopy As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lblTitDestHiddenCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTitDestHiddenCopy As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lblDestHiddenCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDestHiddenCopy As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtDestinatariosHiddenCopy control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDestinatariosHiddenCopy As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnlData control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlData As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''hidValue control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hidValue As Global.System.Web.UI.WebControls.HiddenField

        '''<summary>
        '''lblInicialDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblInicialDate As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtConInicDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtConInicDate As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''txtInicialDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtInicialDate As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''btnInicialDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnInicialDate As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''lblDataFim control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDataFim As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtCoFinDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtCoFinDate As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''txtFinalDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtFinalDate As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''btnFinalDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnFinalDate As Global.System.Web.UI.WebControls.ImageButton

        '''<summary>
        '''lblLocation control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblLocation As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtLocations control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtLocations As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''pnlMensagem control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlMensagem As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lblmensagem control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblmensagem As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''HTMLContent control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents HTMLContent As Global.DrataVia.WFWorkflow.Services.UI.LorvavexHTMLEditor

        '''<summary>
        '''btnok control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button
    End Class
End Namespace
