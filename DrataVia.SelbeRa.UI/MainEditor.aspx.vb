' Runs the web editor page where a form is laid out as one or more HTML pages and then published
' as generated code. ViewState holds the form, area and portal ids, the current page number and a
' dictionary of page HTML keyed from 1, so these survive postbacks. On the first request the page
' checks the license and admin access, reads the ids, and builds the links, texts, custom toolbar
' and pages. Switching tabs or adding a page first saves the editor content into that dictionary.
' Publishing does a silent save, validates the pages and the object XML, generates the script,
' facade and ASCX files, records the publication and exports a backup.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.Controls
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web
Imports DrataVia.SelbeRa.Structs.ValueObjects
Imports DrataVia.Library.Encryption
Imports Telerik.Web.UI
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.SelbeRa.Management.Ferramentas.Diretorios
Imports DrataVia.ValdaRex.PortalCore.Security
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ServerControls
Imports DrataVia.Monitoring
Imports SELVILOR.License
Imports ENGCODE = DrataVia.SelbeRa.Engine
Namespace DrataVia.SelbeRa.UI
Public Class MainEditor
    Inherits Page

    ''' <summary>
    ''' Backed by ViewState and 0 until set; later code treats only values above 0 as an existing
    ''' form.
    ''' </summary>
    Public Property FormId() As Integer
        Get
            Dim Id As Integer = 0
            If ViewState("FormId") Is Nothing Then
                Id = 0
            Else
                Id = CInt(ViewState("FormId"))
            End If
            Return Id
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("FormId", value)
        End Set
    End Property

    ''' <summary>
    ''' Stays -1 until AtribuirPropriedades reads it from the area's portal.
    ''' </summary>
    Public Property PortalId As Integer
        Get
            Dim Id As Integer = -1
            If ViewState("PortalId") Is Nothing Then
                Id = -1
            Else
                Id = CInt(ViewState("PortalId"))
            End If
            Return Id
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalId", value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1 when neither ViewState nor the query string supplies a value, so the area
    ''' setup in AtribuirPropriedades runs even without an AreaID parameter.
    ''' </summary>
    Public Property AreaID() As Integer
        Get
            Dim Id As Integer = 1
            If ViewState("AreaID") Is Nothing Then
                Id = 1
            Else
                Id = CInt(ViewState("AreaID"))
            End If
            Return Id
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("AreaID", value)
        End Set
    End Property

    ''' <summary>
    ''' Page numbers are 1-based, matching the keys of Pages; the tab index is this value minus one.
    ''' </summary>
    Public Property CurrentPage() As Integer
        Get
            Dim Page As Integer = 1
            If ViewState("CurrentPage") Is Nothing Then
                Page = 1
            Else
                Page = CInt(ViewState("CurrentPage"))
            End If
            Return Page
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("CurrentPage", value)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the dictionary held in ViewState, so code that changes the returned
    ''' object changes the stored pages. The setter puts it back. The first read seeds one empty
    ''' page under key 1.
    ''' </summary>
    Public Property Pages() As Dictionary(Of Integer, String)
        Get
            If ViewState("Pages") Is Nothing Then
                Dim p As New Dictionary(Of Integer, String)
                p.Add(1, "")
                ViewState.Add("Pages", p)
            End If
            Return CType(ViewState("Pages"), Dictionary(Of Integer, String))
        End Get
        Set(ByVal value As Dictionary(Of Integer, String))
            ViewState.Add("Pages", value)
        End Set
    End Property

    ''' <summary>
    ''' Only the first request builds the page. AtribuirPropriedades must run first because the
    ''' menu, texts, toolbar and pages all read the ids it sets.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' Response.Redirect with one argument ends the response, so nothing after it runs on
            ' an unlicensed feature.
            If Not Manager.IsFeatureLicensed("ED8E462C-FACD-47b0-A6E6-6B082281F43C") Then
                Response.Redirect(AppSettings.Paths.Root + "AccessDenied.htm")
            End If
            ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/SelbeRa/Formularios.aspx")

            AtribuirPropriedades()
            MontaMenu()
            TrataRegionalization()
            AddToolbar()
            MontaPaginas()
        End If
        ' These settings are applied on every request, postbacks included, because they are not
        ' restored from the first request.
        HTMLContent.Language = ValdaRex.Management.Settings.Request.CurrentCulture
        HTMLContent.DisableFilter(CType(2048, EditorFilters))
        ' The toolbar command scripts are built only on the first request, so they are added again
        ' from ViewState on every postback.
        InicializaScripts()
        lnkTest.Enabled = VerificaTestar()

        ' An expiry in the past together with no-store keeps browsers and proxies from showing a
        ' cached copy of the editor after edits.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

    Protected Sub lnkInsertPage_Click(sender As Object, e As EventArgs) Handles lnkInsertPage.Click
        GerarPagina()
    End Sub

    Protected Sub lnkGenerate_Click(sender As Object, e As EventArgs) Handles lnkGenerate.Click
        GerarForm()
    End Sub

    ''' <summary>
    ''' Ids come from the query string through DecNumber. An empty or missing parameter leaves the
    ''' ViewState value as it is.
    ''' </summary>
    Private Sub AtribuirPropriedades()
        If Not String.IsNullOrEmpty(Request("id")) Then
            FormId = DecNumber(Request("id"))
        End If

        If Not String.IsNullOrEmpty(Request("AreaID")) Then
            AreaID = DecNumber(Request("AreaID"))
        End If

        ' Points every file manager dialog of the editor (image, flash, media, document and
        ' template) at the single folder of this area for viewing, uploading and deleting.
        If AreaID > 0 Then
            Dim sArea As ValdaRex.ValueObjects.Area = ValdaRex.Management.Area.GetInfo(AreaID)
            PortalId = sArea.Portal.Id
            Dim strAreaPath As String() = {ValdaRex.Management.Area.GetPath(sArea.Id)} 'Insere as configurações de acesso a area do portal gerada.
            With HTMLContent
                .ImageManager = New ImageManagerDialogConfiguration()
                .ImageManager.DeletePaths = strAreaPath
                .ImageManager.UploadPaths = strAreaPath
                .ImageManager.ViewPaths = strAreaPath

                .FlashManager.ViewPaths = strAreaPath
                .FlashManager.DeletePaths = strAreaPath
                .FlashManager.UploadPaths = strAreaPath

                .MediaManager.ViewPaths = strAreaPath
                .MediaManager.DeletePaths = strAreaPath
                .MediaManager.UploadPaths = strAreaPath

                .DocumentManager.ViewPaths = strAreaPath
                .DocumentManager.DeletePaths = strAreaPath
                .DocumentManager.UploadPaths = strAreaPath

                .TemplateManager.ViewPaths = strAreaPath
                .TemplateManager.DeletePaths = strAreaPath
                .TemplateManager.UploadPaths = strAreaPath

                .Language = ValdaRex.Management.Settings.Request.CurrentCulture
                .NewLineMode = CType(1, EditorNewLineModes)
                .DisableFilter(CType(131072, EditorFilters))
            End With

        End If

        ' A published form has a publication date. Its generate button gets a shifted background,
        ' the same style GerarForm sets after a successful publish.
        If FormId > 0 Then
            'Formulário está publicado. Marca o botão do menu
            Dim frm As Formulario = SelbeRa.Management.ORMForm.GetInfo(FormId)
            If frm.DataPublicacao.HasValue Then
                lnkGenerate.Attributes.Add("style", "background-position-y:-40px;")
            End If
        End If

    End Sub

    Private Sub TrataRegionalization()
        lnkInsertPage.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("insertpage")
        lnkInsertPage.ToolTip = DrataVia.SelbeRa.Management.MngGlossary.GetText("insertpage")

        ' The "add" text is formatted with an empty argument and trimmed for the link text, and
        ' with the formula name for the tooltip.
        lnkInsertFormula.Text = String.Format(Glossary.GetText("add"), String.Empty).Trim
        lnkInsertFormula.ToolTip = String.Format(Glossary.GetText("add"), DrataVia.SelbeRa.Management.MngGlossary.GetText("formula")).Trim

        lnkInsertData.Text = lnkInsertFormula.Text
        lnkInsertData.ToolTip = DrataVia.SelbeRa.Management.MngGlossary.GetText("insertdata")

        ltFormulas.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("formulas")
        ltData.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("data")

        lnkGenerate.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("generate")
        lnkGenerate.ToolTip = DrataVia.SelbeRa.Management.MngGlossary.GetText("generate")

        lnkSettings.Text = Glossary.GetText("settings")
        lnkSettings.ToolTip = Glossary.GetText("settings")

        lnkTest.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("test")
        lnkTest.ToolTip = DrataVia.SelbeRa.Management.MngGlossary.GetText("test")

        ' When no form is found, the null-conditional access leaves the name empty instead of
        ' throwing.
        Dim daForm As New DLFormulario
        Dim cForm As New confFormulario
        cForm = daForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)
        ltName.Text = If(cForm?.Titulo, String.Empty)
        cForm = Nothing
        Page.Title = $"{DrataVia.SelbeRa.Management.MngGlossary.GetText("T58")} Web"
        ltTitle.Text = Page.Title

        ' Multiple pages are off by default; without the setting, the tab strip and the
        ' insert-page item are hidden.
        Dim multiplepages As Boolean = Library.Settings.GetSetting("SelbeRa.MultiplePages", False)
        tabPages.Visible = multiplepages
        liInsertPage.Visible = multiplepages
    End Sub

    ''' <summary>
    ''' Each link keeps a real URL but opens it in the 'EditDialog' window through radopen;
    ''' returning false stops the browser from following the link. The test link passes the ids
    ''' through EncNumber, while the data links pass FormId as is.
    ''' </summary>
    Private Sub MontaMenu()

        lnkInsertFormula.Target = "_blank"
        lnkInsertFormula.NavigateUrl = String.Format("ConfigDataSources.aspx?Formula=true&FormId={0}", FormId)
        lnkInsertFormula.Attributes.Add("onclick", "window.radopen(this.href, 'EditDialog'); return false;")

        lnkInsertData.Target = "_blank"
        lnkInsertData.NavigateUrl = String.Format("ConfigDataSources.aspx?FormId={0}", FormId)
        lnkInsertData.Attributes.Add("onclick", "window.radopen(this.href, 'EditDialog'); return false;")

        lnkTest.Target = "_blank"
        lnkTest.NavigateUrl = String.Format("FormTest.aspx?AreaId={0}&FormId={1}", EncNumber(AreaID), EncNumber(FormId))
        lnkTest.Attributes.Add("onclick", "window.radopen(this.href, 'EditDialog'); return false;")
    End Sub

    ''' <summary>
    ''' Runs only on the first request, when Pages holds just key 1. Adding keys 2 and up with Add
    ''' would throw if those keys already existed.
    ''' </summary>
    Private Sub MontaPaginas()
        Dim caminho_arquivo As String = Diretorios.GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, TipoArquivo.ModelHTML)

        ' Without a saved model HTML file, the default empty page 1 is shown.
        If Not File.Exists(caminho_arquivo) Then carregarPagina(1) : Exit Sub

        Dim Code As New ENGCODE.CodeConfigInterface(PortalId, AreaID, FormId)

        Dim PageCount As Integer
        Dim BaseDictionary As Dictionary(Of Integer, String) = Pages

        ' PageCount is passed to the first call and bounds the loop for pages 2 onward. If it
        ' stays 0 or 1, only page 1 is loaded.
        BaseDictionary(1) = Code.GetHTMLForm(1, PageCount)

        For i As Integer = 2 To PageCount
            BaseDictionary.Add(i, Code.GetHTMLForm(i, -1))
        Next

        Pages = BaseDictionary

        carregarPagina(1)
    End Sub


    ''' <summary>
    ''' Normalizes the stored HTML before showing it: icon paths first, then size attributes into
    ''' styles.
    ''' </summary>
    Private Sub CarregarPagina(ByVal PageIndex As Integer)
        HTMLContent.Content = ReplaceDivHeightWidth(CType(CheckStyleAttribute(Pages(PageIndex)), String))
        ' An empty page gets the new-form-ux XHTML wrapper div, so controls inserted into it are
        ' placed inside that wrapper.
        If String.IsNullOrWhiteSpace(HTMLContent.Content) Then
            HTMLContent.Content = $"<div class=""new-form-ux"" xmlns=""http://www.w3.org/1999/xhtml"">{HTMLContent.Content}</div>"
        End If
        CurrentPage = PageIndex
        Dim index As Integer = PageIndex - 1
        ' Tabs are rebuilt from the keys, one per page, labeled with the "P3" text and the number.
        ' Selecting index PageIndex - 1 assumes keys run 1..N without gaps.
        tabPages.Tabs.Clear()
        For Each Page As Integer In Pages.Keys
            tabPages.Tabs.Add(New RadTab(String.Concat(DrataVia.SelbeRa.Management.MngGlossary.GetText("P3"), " ", Page)))
        Next
        tabPages.Tabs(index).Selected = True
    End Sub

    ''' <summary>
    ''' Rewrites older .gif tool icons under the old resource folder into the .png icons of the
    ''' FormsWeb folder.
    ''' </summary>
    Private Function ReplaceDivHeightWidth(ByVal htmContent As String) As String
        htmContent = htmContent.Replace("/WFResources/SelbeRa/Tools/", "/WFResources/FormsWeb/Tools/")
        htmContent = htmContent.Replace("check.gif", "check.png")
        htmContent = htmContent.Replace("formfilho.gif", "childform.png")
        htmContent = htmContent.Replace("formgrid.gif", "formgrid.png")
        htmContent = htmContent.Replace("combo.gif", "dropdown.png")
        htmContent = htmContent.Replace("html.gif", "htmledit.png")
        htmContent = htmContent.Replace("label.gif", "label.png")
        htmContent = htmContent.Replace("listaacesso.gif", "listasel.png")
        htmContent = htmContent.Replace("radio.gif", "radio.png")
        htmContent = htmContent.Replace("textbox.gif", "textbox.png")
        htmContent = htmContent.Replace("upload.gif", "upload.png")

        Dim mc As MatchCollection
        ' Matches a div start tag whose id begins with "DI" (the V is optional in the pattern), up
        ' to the first ">".
        mc = Regex.Matches(htmContent, "<div id=""DIV*(?<ctt>.+?)>", RegexOptions.IgnoreCase)
        If mc.Count = 0 Then
            Return htmContent
        End If
        ' Turns fixed sizes into minimums, so content can grow the box. For example,
        ' style="height:15px;width:100px" becomes style="min-height:15px;min-width:100px". Each
        ' replacement applies to every identical tag text in the content.
        For i As Integer = 0 To mc.Count - 1
            If Not mc(i).Value.ToLower.Contains("min-height") AndAlso Not mc(i).Value.Contains("min-width") Then
                Dim strMatch As String = mc(i).Value
                If Not strMatch.ToLower.Contains("min-height") Then strMatch = strMatch.Replace("HEIGHT", "height").Replace("height", "min-height")
                If Not strMatch.ToLower.Contains("min-width") Then strMatch = strMatch.Replace("WIDTH", "width").Replace("width", "min-width")
                htmContent = htmContent.Replace(mc(i).Value, strMatch)
            End If
        Next
        Return htmContent
    End Function

#Region "   FormPrep   "

    ''' <summary>
    ''' Check and fix style attributes of HTML controls in the output string, if needed
    ''' </summary>
    ''' <param name="htmlStr">Original string</param>
    ''' <returns>String with check and corrections</returns>
    ''' <remarks>
    ''' <para>Case 1: No "style" attribute specified. In this case, the default is
    ''' reproduction of the "width" and "height" attributes, if they exist and the editor has not
    ''' included them in styles. Both property values retain the same unit dimension (px or %).
    ''' Example: TEXTBOX [width="350"]; TEXTBOX [width="350" height="80"] .</para>
    ''' <para>Case 2: Editor define attribute "style" from other attributes "width" and "height".
    ''' </para>
    ''' </remarks>
    ''' 
    Private Function CheckStyleAttribute(ByVal htmlStr As String)

        ' Walks the HTML one tag at a time: text before each "<" is copied as is, and the tag up
        ' to its ">" is cut out, possibly rewritten, and then appended. For example, <img
        ' id="TEXTBOX1" width="350" height="80" /> ends up as <img id="TEXTBOX1"
        ' style="height:80px;width:350px;" />, apart from spacing.
        Dim outStr As String = String.Empty
        Dim inStr As String = htmlStr
        'Identifica os componentes HTML que contêm o caractere "<"
        Dim pos As Integer = inStr.IndexOf("<")  'Inicio do tag
        Dim ctrlStr As String = String.Empty 'Tag encontrada
        While (pos > -1)
            outStr = outStr & inStr.Substring(0, pos)
            inStr = inStr.Remove(0, pos)
            ctrlStr = inStr.Substring(0, inStr.IndexOf(">") + 1)
            inStr = inStr.Remove(0, inStr.IndexOf(">") + 1)
            'Identifica os componentes que podem precisar de ajustes nas definições de atributos
            If ctrlStr.ToUpper().Contains("ID=""TEXTBOX") OrElse ctrlStr.ToUpper().Contains("ID=""COMBO") OrElse ctrlStr.ToUpper().Contains("ID=""FORMCHILD") OrElse ctrlStr.ToUpper().Contains("ID=""RADIO") OrElse ctrlStr.ToUpper().Contains("ID=""CHECKBOX") OrElse ctrlStr.ToUpper().Contains("ID=""UPLOAD") OrElse ctrlStr.ToUpper().Contains("ID=""LISTAACESSO") OrElse ctrlStr.ToUpper().Contains("ID=""DIV") _
                    OrElse (Not ctrlStr.ToUpper().Contains("ID=""") AndAlso ctrlStr.LastIndexOf("/>") > -1) Then

                'Verifica a existência de definições de altura e largura do controle
                Dim styleValue As String = String.Empty

                ' The style value runs from just after style=" to the next quote. Width and height
                ' attributes are added in front of it only when the style does not already set
                ' that property.
                If ctrlStr.ToUpper().IndexOf("STYLE=""") > -1 Then
                    styleValue = ctrlStr.Substring(ctrlStr.ToUpper.IndexOf("STYLE=""") + 7)
                    styleValue = styleValue.Substring(0, styleValue.ToUpper().IndexOf(""""))
                    If Not Regex.IsMatch(styleValue, "(^|;)\s*width\s*:", RegexOptions.IgnoreCase) Then WriteWidthHeightStyle("width", ctrlStr, styleValue)
                    If Not Regex.IsMatch(styleValue, "(^|;)\s*height\s*:", RegexOptions.IgnoreCase) Then WriteWidthHeightStyle("height", ctrlStr, styleValue)
                    styleValue = "style=""" + styleValue + """"
                    ctrlStr = Regex.Replace(ctrlStr, "([s*S*]+[t*T*]+[y*Y*]+[l*L*]+[e*E*]+="".*?(?=\"")"")", styleValue)
                Else
                    ' With no style attribute, a new one is appended before "/>" only when width
                    ' or height yields a number. Height is tried in both branches, so either one
                    ' alone is enough.
                    Dim itemFlagged As Boolean = False
                    itemFlagged = WriteWidthHeightStyle("width", ctrlStr, styleValue)
                    If itemFlagged Then
                        WriteWidthHeightStyle("height", ctrlStr, styleValue)
                    Else
                        itemFlagged = WriteWidthHeightStyle("height", ctrlStr, styleValue)
                    End If
                    If itemFlagged Then
                        styleValue = " style=""" + styleValue + """ />"
                        ctrlStr = ctrlStr.Substring(0, ctrlStr.LastIndexOf("/>")) + styleValue
                    End If
                End If
                ' Numeric width and height attributes are dropped once they have been carried into
                ' the style. A trailing % is allowed, so values such as "auto" are kept.
                ctrlStr = Regex.Replace(ctrlStr, " ([w*W*]+[i*I*]+[d*D*]+[t*T*]+[h*H*]+)=""([0-9]+)%*""", String.Empty)
                ctrlStr = Regex.Replace(ctrlStr, " ([h*H*]+[e*E*]+[i*I*]+[g*G*]+[h*H*]+[t*T*]+)=""([0-9]+)%*""", String.Empty)
                ' The editor's max-width styles are dropped when they match these exact strings.
                ctrlStr = ctrlStr.Replace("style=""max-width: 100%;""", String.Empty)
                ctrlStr = ctrlStr.Replace("style=""max-width: none;""", String.Empty)

            End If
            outStr = outStr & ctrlStr
            pos = inStr.IndexOf("<")
        End While
        ' The text after the last tag, or all of it when there is no "<", follows.
        Return outStr & inStr
    End Function

    ''' <summary>
    ''' Define style attributes in a HTML control from other attributes "width" and "height" 
    ''' </summary>
    ''' <param name="propertyName">Property name: width or height</param>
    ''' <param name="propertyValue">Property value: 350 or 350%</param>
    ''' <param name="originalStyle">Original value of the "style" property</param>
    ''' <returns>True or False. The parameter "originalStyle" will be updated if necessary.</returns>
    ''' <remarks>Example: TEXTBOX width="350" --> style="width:350px;"</remarks>

    Private Function WriteWidthHeightStyle(ByVal propertyName As String, ByVal propertyValue As String, ByRef originalStyle As String) As Boolean
        ' Searches the whole tag text case-insensitively for name=". Skipping the name plus two
        ' characters passes over the "=" and the opening quote, and the value ends at the next
        ' quote. The new declaration is put in front of originalStyle, which is why height,
        ' written second, comes first.
        Dim propertyNumber As Integer = 0
        Dim propertyFlag As Integer = propertyValue.ToUpper().IndexOf(propertyName.ToUpperInvariant + "=")
        If propertyFlag > -1 Then
            Dim buffer As String = propertyValue.Substring(propertyFlag + propertyName.Length + 2)
            buffer = buffer.Substring(0, buffer.ToUpper.IndexOf(""""))
            Dim unitType As String = "px;"
            If buffer.Contains("%") Then
                unitType = "%;"
                buffer = buffer.Replace("%", String.Empty)
            End If
            ' Only digits with an optional % are written; "auto" or "10px" stay as they are. For
            ' example, "50%" gives "width:50%;".
            If Integer.TryParse(buffer, propertyNumber) Then
                originalStyle = propertyName.ToLower() + ":" + propertyNumber.ToString() + unitType + originalStyle
                Return True
            End If
        End If
        Return False
    End Function

#End Region


    ''' <summary>
    ''' Testing is allowed only for a saved form that has an alias and whose generated
    ''' &lt;alias&gt;.ascx file already exists in the form folder.
    ''' </summary>
    Private Function VerificaTestar() As Boolean
        If FormId > 0 Then
            Dim DlForm As New DLFormulario
            Dim cForm As New confFormulario
            cForm = DlForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)
            If cForm Is Nothing OrElse cForm.Id = 0 OrElse String.IsNullOrWhiteSpace(cForm.Apelido) Then Return False
            If File.Exists(Diretorios.GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, True) + cForm.Apelido.ToString + ".ascx") Then
                Return True
            End If
        End If
        Return False
    End Function

#Region "Toolbar Tools"

    ''' <summary>
    ''' Adds one editor button per module the user may use, but only to tool groups tagged
    ''' "WFControls". The tag is then set to a space, and the group gets the editor-ribbon class.
    ''' </summary>
    Private Sub AddToolbar()
        Dim DlModulo As New DLModulo
        Dim rsMod As New confModulo
        Dim dtMods As New DataTable
        dtMods = DlModulo.List(DataTools.CurrentUserId, "", True)

        HTMLContent.Modules.Clear()
        Dim strScripts As New StringBuilder

        ' Only when modules exist are resizing turned off and the edit modes limited to Design and
        ' HTML. With no modules, an empty script string is stored.
        If dtMods.Rows.Count > 0 Then
            Dim strCategoria As String = dtMods.Rows(0)("MOD_C_CATEGORIA").ToString
            For intTool As Integer = 0 To HTMLContent.Tools.Count - 1
                If HTMLContent.Tools(intTool).Tag = "WFControls" Then
                    HTMLContent.Tools(intTool).Tag = " "
                    HTMLContent.Tools(intTool).Attributes.Add("class", "editor-ribbon")
                    For intMods As Integer = 0 To dtMods.Rows.Count - 1
                        ' One confModulo instance is reused for every row; each row overwrites all
                        ' of the fields used below.
                        rsMod.ItemID = dtMods.Rows(intMods)("MOD_C_ITEMID").ToString
                        rsMod.Titulo = dtMods.Rows(intMods)("MOD_C_TITULO").ToString
                        rsMod.NomeControle = dtMods.Rows(intMods)("MOD_C_NOME_CONTROLE").ToString
                        rsMod.Icone = AppSettings.Paths.Root + "wfresources/formsweb/Tools/Icons/" + dtMods.Rows(intMods)("MOD_C_ICONE").ToString
                        rsMod.ImagemControle = AppSettings.Paths.Root + "wfresources/formsweb/Tools/" + dtMods.Rows(intMods)("MOD_C_IMAGEM_CONTROLE").ToString

                        Dim htmTool As New StringBuilder
                        Dim tool As EditorTool
                        ' DIV modules insert a dotted placeholder box, and other modules insert
                        ' their preview image. The id is left as a JavaScript expression, so
                        ' GetNewControlId assigns it in the browser when the block is inserted.
                        If rsMod.NomeControle.ToUpper = "DIV" Then
                            htmTool.AppendFormat("<div moditemid=""{0}"" formid=""{1}""", rsMod.ItemID, FormId)
                            htmTool.AppendFormat(" tipo=""{0}"" id=' +  GetNewControlId('{1}') + '", rsMod.NomeControle, rsMod.NomeControle)
                            htmTool.Append(" style=""border:gray 1px dotted;min-width:100px;min-height:15px"">&nbsp;</div>&nbsp;")
                        Else

                            htmTool.AppendFormat("<img moditemid=""{0}"" formid=""{1}""", rsMod.ItemID, FormId)
                            htmTool.AppendFormat(" tipo=""{0}"" id=' +  GetNewControlId('{1}') + '", rsMod.NomeControle, rsMod.NomeControle)
                            htmTool.AppendFormat(" src=""{0}"" />", rsMod.ImagemControle)
                        End If
                        tool = New EditorTool(Library.Text.ClearString(rsMod.NomeControle))
                        tool.ImageUrl = rsMod.Icone
                        tool.Text = rsMod.Titulo
                        HTMLContent.Tools(intTool).Tools.Add(tool)
                        ' The snippet sits inside a single-quoted JavaScript string. The unquoted
                        ' GetNewControlId call closes and reopens that string, so the id is
                        ' computed when the command runs.
                        strScripts.AppendFormat("   Telerik.Web.UI.Editor.CommandList[""{0}""] = function(commandName, editor, args) {{AddHTMLBlock(editor,'{1}');}}", Library.Text.ClearString(rsMod.NomeControle), htmTool.ToString)
                        strScripts.AppendLine()
                    Next
                End If
            Next

            HTMLContent.EnableResize = False
            HTMLContent.EditModes = EditModes.Design Or EditModes.HTML
            HTMLContent.ToolbarMode = CType(1, EditorToolbarMode)
        End If
        ' Kept in ViewState because AddToolbar runs only on the first request, and
        ' InicializaScripts re-emits the scripts on every request.
        ViewState.Add("EditorScripts", strScripts.ToString)
    End Sub

    Private Sub InicializaScripts()
        If ViewState("EditorScripts") IsNot Nothing Then
            Me.phEditorScripts.Controls.Add(New LiteralControl(CStr("<script type=""text/javascript"">" & ViewState("EditorScripts") & "</script>")))
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Renders the whole page into a string first, so that placeholders left in the HTML can be
    ''' replaced. For example, "/%%PORTAL%%img.png" with root "/app/" becomes "/app/img.png".
    ''' %%PAGEID%% and %%FORMID%% become the current page and form ids.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim sw As New StringWriter()
        Call MyBase.Render(New HtmlTextWriter(sw))
        Dim Str As String = sw.ToString.Replace("/%%PORTAL%%", AppSettings.Paths.Root)
        Str = Str.Replace("%%PAGEID%%", CurrentPage).Replace("%%FORMID%%", FormId)
        writer.Write(Str)
    End Sub
    ''' <summary>
    ''' The tab strip has already selected the clicked tab, so an index matching CurrentPage means
    ''' no change.
    ''' </summary>
    Private Sub tabPages_TabClick(sender As Object, e As RadTabStripEventArgs) Handles tabPages.TabClick
        'Armazena o código da página anterior
        If CInt(tabPages.SelectedTab.Index) + 1 = CurrentPage Then Return 'Nenhuma seleção realizada
        Dim nextPage As Integer = CInt(tabPages.SelectedTab.Index) + 1
        Dim currBuffer As Dictionary(Of Integer, String) = Pages
        ' An empty current page is deleted when other pages exist. The For limit is read once, so
        ' reassigning pages_count inside does not shorten the loop. For example, with pages 1..3,
        ' page 2 empty and tab 3 clicked, page 3 moves to key 2, key 3 is removed, and nextPage
        ' becomes 2.
        If HTMLContent.Content.Trim = String.Empty AndAlso currBuffer.Keys.Count > 1 Then
            Dim pages_count As Integer = currBuffer.Keys.Count
            For i As Integer = 1 To pages_count
                If i > CurrentPage Then
                    currBuffer(i - 1) = Pages(i)
                    pages_count = i
                End If
            Next
            If pages_count > 0 Then currBuffer.Remove(pages_count)
            If nextPage > CurrentPage Then
                nextPage = nextPage - 1
            End If
        Else
            ' Otherwise the editor content is stored as it is; normalization happens again when a
            ' page is loaded or saved.
            currBuffer(CurrentPage) = HTMLContent.Content
        End If
        Pages = currBuffer
        CarregarPagina(nextPage)

    End Sub

    ''' <summary>
    ''' Fecha a página atual e cria uma nova
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GerarPagina()
        ' The new key is Count + 1, so keys stay contiguous. For example, pages {1,2} gain page 3,
        ' which is then shown.
        Pages(CurrentPage) = CType(CheckStyleAttribute(HTMLContent.Content), String)
        Pages.Add(Pages.Keys.Count + 1, "")
        CarregarPagina(Pages.Keys.Count)
    End Sub

#Region "   Alerts   "

    ''' <summary>
    ''' Shows the message as a browser alert at startup. CRLF becomes \n and single quotes become
    ''' spaces so that the JavaScript string stays intact. Registration under the fixed key "Error"
    ''' keeps only the first alert registered in a response.
    ''' </summary>
    Private Sub Erro(ByVal strMessage As String, Optional ByVal msgDetail As String = Nothing)
        Dim msgStr As New StringBuilder
        msgStr.AppendFormat("alert('{0}", strMessage.Replace(vbCrLf, "\n").Replace("'", " "))
        If Not String.IsNullOrWhiteSpace(msgDetail) Then
            msgStr.AppendFormat("\n{0}", msgDetail.Replace(vbCrLf, "\n").Replace("'", " "))
        End If
        msgStr.Append("');")
        Page.ClientScript.RegisterStartupScript(GetType(String), "Error", msgStr.ToString(), True)
    End Sub

#End Region

    ''' <summary>
    ''' Stores the current editor content in Pages, then checks every page before generating
    ''' anything. It returns an empty string on success and the error text otherwise. With Silent
    ''' set, most alerts are suppressed.
    ''' </summary>
    Private Function SalvarPagina(ByVal Silent As Boolean) As String
        ' Return: String error message
        Dim DbgBase As Dictionary(Of Integer, String) = Pages
        HTMLContent.Content = CType(CheckStyleAttribute(HTMLContent.Content), String)
        DbgBase(CurrentPage) = HTMLContent.Content
        Pages = DbgBase

        Dim dbg As New ENGCODE.CodeConfigInterface(PortalId, AreaID, FormId)

        Dim DbgPages As String = "<PAGES>"
        Dim ModelLoaded As New CollectionControlForm
        ' All pages load their controls into one shared ModelLoaded collection. The first page
        ' that fails XHTML or control loading stops the save.
        For Each key As Integer In DbgBase.Keys
            Dim ErrMessage As String = SelbeRa.Toolbox.Convert.CheckValidXHTML(DbgBase(key))
            If Not String.IsNullOrWhiteSpace(ErrMessage) Then
                If Not Silent Then
                    Erro(ErrMessage)
                End If
                Return ErrMessage
            ElseIf Not dbg.LoadControlList(DbgBase(key), ModelLoaded) Then
                If Not Silent Then
                    Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("E21"))
                End If
                Return DrataVia.SelbeRa.Management.MngGlossary.GetText("E21")
            End If
        Next
        ' Empty pages are skipped. The others become elements named by a four-digit key, such as
        ' PAGE0003 for key 3, with the encoded page inside CDATA.
        For Each key As Integer In DbgBase.Keys
            If DbgBase(key).Trim <> "" Then
                Dim page As String = dbg.GenerateXMLHTML(DbgBase(key), ModelLoaded, key)
                page = page.Replace("<br xmlns=""http://www.w3.org/1999/xhtml"" />", "<br />")
                If page = "" Then
                    ' This alert is registered whether or not Silent is set.
                    Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("E26"))
                End If
                Dim cd As String = page
                DbgPages += vbCrLf & "     <PAGE" + key.ToString("0000") + "><![CDATA[" + System.Xml.XmlConvert.EncodeName(cd) + "]]></PAGE" + key.ToString("0000") + ">"
            End If
        Next
        DbgPages += vbCrLf & "</PAGES>"
        ' Errors from cleaning the model and from generating the HTML are joined; any non-blank
        ' text counts as failure.
        Dim ErrDescription As String = dbg.CleanXMLHTML(ModelLoaded)
        ErrDescription += dbg.GenerateHTML(DbgPages)
        If ErrDescription.Trim <> "" Then
            If Not Silent Then
                Erro(ErrDescription)
            End If
            Return ErrDescription
        Else
            If Not Silent Then
                Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("saveok"))
            End If
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Order matters: old generated files are deleted, then the pages are saved silently. Each page
    ''' is validated, then the object XML, before the script, facade and ASCX are generated. Each
    ''' later generation step runs only if the previous one returned no error.
    ''' </summary>
    Private Sub GerarForm()
        Try
            Monitoring.Events.Raise(EventTypes.Information, $"SelbeRa.FormsCreation", $"{FormId} creation started.", EventCodes.PublicandoForm, Nothing)

            DeleteFormFiles()
            Dim msgerror As String = SalvarPagina(True)
            If msgerror <> "" Then
                Erro(msgerror)
                Exit Sub
            End If
            Dim dbg As New ENGCODE.CodeConfigInterface(PortalId, AreaID, FormId)
            Dim Modl As New CollectionControlForm
            ' Reads keys 1..Count, which relies on the contiguous page keys kept by GerarPagina
            ' and the tab removal logic.
            For key As Integer = 1 To Pages.Count 'Valida Controles nas páginas
                msgerror = dbg.ValidateXMLHTML(Pages(key), Modl)
                If msgerror.Trim <> "" Then
                    Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("E4"), DrataVia.SelbeRa.Management.MngGlossary.GetText("E20") + msgerror)
                    Exit Sub
                End If
            Next
            ' Removes object entries that no page uses; msgerror is then set from ValidateForm.
            msgerror = ValidateXML() 'Valida objetos do XML com o HTML
            msgerror = ValidateForm(PortalId, AreaID, FormId)
            Dim formPath As String = Diretorios.GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, True)
            If msgerror.Trim = "" Then 'Chama métodos de geração de pacote
                Dim gen As New Engine.CodeGeneration(FormId, formPath)
                msgerror = gen.GenerateScript
                If msgerror.Trim = "" Then
                    msgerror = gen.GenerateValueObjectFacade()
                End If
                If msgerror.Trim = "" Then
                    msgerror = gen.GenerateASCX
                End If
            End If
            If msgerror.Trim <> "" Then
                Erro(msgerror)
            Else
                ' Appends an audit line with the user id, the round-trip timestamp and the client
                ' IP. A failure to write it is caught and ignored, so it does not block
                ' publication.
                Dim sw As StreamWriter = Nothing
                Try
                    If Not Directory.Exists(formPath) Then Directory.CreateDirectory(formPath)
                    Dim filename As String = Path.Combine(formPath, "GenData.alvitix")
                    If Not File.Exists(filename) Then File.WriteAllText(filename, String.Empty)
                    sw = File.AppendText(filename)
                    sw.WriteLine($"<!--(USID [{DataTools.CurrentUserId}] - {System.DateTime.Now.ToString("o")} - IP [{HttpContext.Current.Request.UserHostAddress}])-->")
                    sw.Flush()
                Catch ex As Exception
                Finally
                    If sw IsNot Nothing Then
                        sw.Close()
                        sw.Dispose()
                    End If
                End Try

                Page.ClientScript.RegisterStartupScript(GetType(String), "OK", "alert('" + DrataVia.SelbeRa.Management.MngGlossary.GetText("T97") + "');", True)
                lnkTest.Enabled = True
                ' The form is marked published with the current time and user, and the generate
                ' button gets its published style.
                Dim frm As Formulario = SelbeRa.Management.ORMForm.GetInfo(FormId)
                frm.DataPublicacao = Now
                frm.Publicador = DataTools.CurrentUserId
                SelbeRa.Management.ORMForm.Update(frm)
                lnkGenerate.Attributes.Add("style", "background-position-y:-40px;")

                ' Each publish provider gets the form configuration. A provider that throws is
                ' logged, and the remaining providers still run.
                Dim publishers = SelbeRa.Toolbox.PublishProviders.GetProviders
                If publishers IsNot Nothing AndAlso publishers.Any Then
                    Dim daForm As New DLFormulario
                    Dim cForm As New confFormulario
                    cForm = daForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)
                    If cForm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cForm.Apelido) Then
                        For Each provider In SelbeRa.Toolbox.PublishProviders.GetProviders
                            Try
                                provider.FormPublished(cForm)
                            Catch ex As Exception
                                Monitoring.Events.Raise(EventTypes.Error, "Form Publish Provider", ex.ToString, EventCodes.ProvedorPublicacao, Nothing)
                            End Try
                        Next
                    End If
                End If
            End If
            ' Reached after a generation error as well as after success, but not after the earlier
            ' Exit Sub returns.
            ExportBackup(FormId)
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.MainEditor.GerarForm", ex.ToString, EventCodes.PublicandoForm, Nothing)
            Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("E4"), ex.Message)
        Finally
            VerificaTestar()
        End Try

    End Sub

    ''' <summary>
    ''' Removes the generated files for the form's alias, plus Script.sql in the form folder. Errors
    ''' are logged and alerted, but GerarForm still continues.
    ''' </summary>
    Private Sub DeleteFormFiles()
        Try
            Dim Path As String = Diretorios.GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, True)

            Dim daForm As New DLFormulario
            Dim cForm As New confFormulario
            cForm = daForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)
            Dim basename As String = Path & cForm.Apelido
            DeleteFileIfExists(basename & ".ascx")
            DeleteFileIfExists(basename & "Facade.vb")
            DeleteFileIfExists(basename & "ProtoType.ascx")
            DeleteFileIfExists(basename & "ValueObject.vb")
            DeleteFileIfExists(Path & "Script.sql")
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.MainEditor.DeleteFormFiles", ex.ToString, EventCodes.PublicandoForm, Nothing)
            Erro(DrataVia.SelbeRa.Management.MngGlossary.GetText("E4"), ex.Message)
        End Try
    End Sub

    Private Sub DeleteFileIfExists(ByVal filename As String)
        If File.Exists(filename) Then File.Delete(filename)
    End Sub

    ''' <summary>
    ''' Removes from the config XML each child of the first Objetos element whose element name does
    ''' not appear in the model HTML (case-insensitive), except Chave. For example, an entry
    ''' TEXTBOX3 is dropped when "TEXTBOX3" is absent from the HTML. Any exception yields the E22
    ''' text instead of an empty string.
    ''' </summary>
    Private Function ValidateXML() As String
        Dim validateErr As String = ""

        Try
            Dim Pathxml As String = GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, TipoArquivo.Configs)
            Dim Pathhtm As String = GetPathName(PortalId, AreaID, FormId, DataTools.CurrentUserId, TipoArquivo.ModelHTML)

            Dim xDoc As New XmlDocument
            Dim html As String = ""
            'FAZ A LIMPEZA DO XML
            Dim daForm As New DLFormulario
            Dim cForm As New confFormulario
            html = Toolbox.File.Read(Pathhtm, -1)
            cForm = daForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)

            xDoc.Load(Pathxml)
            ' The children are copied into a list first, so removing nodes does not disturb the
            ' loop.
            For Each el As XmlNode In xDoc.GetElementsByTagName("Objetos").Item(0).ChildNodes.Cast(Of XmlNode)().ToList()
                If InStr(1, html, el.LocalName, CompareMethod.Text) = 0 AndAlso el.LocalName <> "Chave" Then
                    xDoc.GetElementsByTagName("Objetos").Item(0).RemoveChild(el)
                End If
            Next
            xDoc.Save(Pathxml)

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.MainEditor.ValidateXML", ex.ToString, EventCodes.PublicandoForm, Nothing)
            validateErr = DrataVia.SelbeRa.Management.MngGlossary.GetText("E22")
        End Try

        Return validateErr 'Sem erros
    End Function

#Region "Validations"

    ''' <summary>
    ''' Checks each object entry for a missing alias (T94), an alias used more than once (T95), a
    ''' TextBox without MaxLenght (T96), an alias equal to one of the listed SQL words (for example
    ''' "Select"), and a missing TipoCampo. Each check overwrites errMsg, so only the last message
    ''' found is returned.
    ''' </summary>
    Public Shared Function ValidateForm(ByVal PortalID As Integer, ByVal AreaID As Integer, ByVal FormID As Integer) As String
        Dim errMsg As String = ""
        Dim sqlWords = New List(Of String) From {"CREATE", "TABLE", "SELECT", "FROM", "INNER", "LEFT", "RIGHT", "JOIN", "ON", "WHERE", "UNION", _
     "GROUP", "HAVING", "COUNT", "ORDER", "BY", "ASC", "DESC", "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE"}

        Dim objList As New System.Xml.XmlDocument
        Dim listLoaded As String = ""
        Dim t = 0
        Dim pathxml As String = GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, TipoArquivo.Configs)
        objList.Load(pathxml)
        For Each dl As XmlNode In objList.GetElementsByTagName("Objetos").Item(0).ChildNodes
            If dl("Apelido") Is Nothing OrElse dl("Apelido").InnerText = "" Then
                errMsg = DrataVia.SelbeRa.Management.MngGlossary.GetText("T94") + ":" + dl.Name
            ElseIf objList.SelectNodes("*/Objetos/*[Apelido='" + dl("Apelido").InnerText + "']").Count > 1 Then
                errMsg = DrataVia.SelbeRa.Management.MngGlossary.GetText("T95") + ":" + dl("Apelido").InnerText
            ElseIf dl("Tipo") IsNot Nothing AndAlso dl("Tipo").InnerText = "TextBox" Then
                If dl("MaxLenght") Is Nothing OrElse dl("MaxLenght").InnerText = "" Then
                    errMsg = DrataVia.SelbeRa.Management.MngGlossary.GetText("T96") + ":" + dl("Apelido").InnerText
                End If
            End If
            If dl("Apelido") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dl("Apelido").InnerText) Then
                If sqlWords.Any(Function(x) x = dl("Apelido").InnerText.ToUpper) Then
                    errMsg = String.Format(DrataVia.SelbeRa.Management.MngGlossary.GetText("erraliassql"), dl("Apelido").InnerText)
                End If
            End If
            If dl("TipoCampo") Is Nothing OrElse dl("TipoCampo").InnerText = "" Then
                ' A missing TipoCampo is accepted only for FormChild, FormGrid, Label and DIV.
                If dl("Tipo").InnerText <> "FormChild" AndAlso dl("Tipo").InnerText <> "FormGrid" AndAlso dl("Tipo").InnerText <> "Label" AndAlso dl("Tipo").InnerText.ToUpper <> "DIV" Then
                    errMsg = DrataVia.SelbeRa.Management.MngGlossary.GetText("E1") + ":" + dl.Name
                End If
            End If
            If dl.Name <> "Chave" Then t += 1
        Next
        Return errMsg
    End Function

    ''' <summary>
    ''' With a positive AutoBackupCount (default 5), exports the form and copies the export into
    ''' &lt;export folder&gt;\&lt;id&gt;\!BACKUP as &lt;alias&gt;_&lt;yyyyMMddHHmm&gt;.fex. A second
    ''' export in the same minute overwrites the first. Failures are logged only as warnings.
    ''' </summary>
    Private Shared Sub ExportBackup(ByVal idForm As Object)
        Try
            Dim daForm As New DLFormulario
            Dim formalias As String = daForm.GetInfo_FormID(CInt(idForm), DataTools.CurrentUserId).Apelido
            Dim autoBackupCount As Integer = Library.Settings.GetSetting("WF.Lorvavex.AutoBackupCount", 5)
            If autoBackupCount > 0 Then
                Dim backupname As String = Engine.Exportation.Export(CInt(idForm))
                If Not String.IsNullOrWhiteSpace(backupname) AndAlso File.Exists(backupname) Then
                    Dim backupFolder As String = backupname.Substring(0, backupname.LastIndexOf("\"))
                    backupFolder = Path.Combine(backupFolder, $"{idForm.ToString}\!BACKUP")
                    If Not Directory.Exists(backupFolder) Then Directory.CreateDirectory(backupFolder)
                    Dim dest As String = Path.Combine(backupFolder, $"{formalias}_{System.DateTime.Now.ToString("yyyyMMddHHmm")}.fex")
                    File.Copy(backupname, dest, True)
                    Dim files As String() = Directory.GetFiles(backupFolder)
                    Dim fexfiles As New List(Of String)
                    For i As Integer = 0 To files.Length - 1
                        If files(i).EndsWith(".fex", StringComparison.InvariantCultureIgnoreCase) Then fexfiles.Add(files(i))
                    Next
                    ' Files are sorted by full path; with one alias prefix, this puts the oldest
                    ' timestamps first. For example, 7 files with a limit of 5 give i from 1 down
                    ' to 0, deleting the two oldest.
                    If fexfiles.Count > autoBackupCount Then
                        fexfiles = fexfiles.OrderBy(Function(l) l).Select(Function(l) l).ToList
                        For i As Integer = fexfiles.Count - 1 - autoBackupCount To 0 Step -1
                            If i < 0 Then Exit For
                            File.Delete(fexfiles(i))
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Warning, "MainEditor.ExportBackup()", ex.ToString, EventCodes.PublicandoForm, Nothing)
        End Try
    End Sub
#End Region

    Private Sub FormSettings_Saved(sender As Object, e As FormSettings.FormSettingsSavedArgs) Handles FormSettings.Saved
        ' Registered through ScriptManager so that it also runs after a partial postback of
        ' uppFormInfo. A missing onFormSaved function is ignored by the try block.
        ScriptManager.RegisterStartupScript(uppFormInfo, uppFormInfo.GetType, "FormSettings", "try {window.onFormSaved();} catch (error) { }", True)
    End Sub

    ''' <summary>
    ''' Refreshes the embedded data sources frame.
    ''' </summary>
    Private Sub btnRefreshDataSources_Click(sender As Object, e As EventArgs) Handles btnRefreshDataSources.Click
        dataSourcesFrame.RefreshContent()
    End Sub

    Private Sub btnRefreshFormulas_Click(sender As Object, e As EventArgs) Handles btnRefreshFormulas.Click
        formulasFrame.RefreshContent()
    End Sub

End Class
End Namespace
