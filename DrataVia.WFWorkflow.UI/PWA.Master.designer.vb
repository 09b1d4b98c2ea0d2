Option Strict On
Option Explicit On

Partial Public Class PWA

    '''<summary>
    '''htmlroot control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''Mono's System.Web has no HtmlElement: it parses &lt;html runat="server"&gt; as an HtmlGenericControl.
    '''</remarks>
    Protected WithEvents htmlroot As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''themeMetaTags control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents themeMetaTags As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''TagHead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TagHead As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''pagebody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pagebody As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''templatePageBanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents templatePageBanner As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''headerTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents headerTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''phAuthenticatedHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phAuthenticatedHeader As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''menuTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents menuTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rptMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptMenu As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''lnkLogoff control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkLogoff As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkAbout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAbout As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lblVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVersion As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''HeaderContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HeaderContent As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''phNotAuthenticated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phNotAuthenticated As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''LoginControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LoginControl As Global.DrataVia.WFWorkflow.UI.PWALogin

    '''<summary>
    '''phAuthenticated control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents phAuthenticated As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''MainContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MainContent As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''FooterContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FooterContent As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
