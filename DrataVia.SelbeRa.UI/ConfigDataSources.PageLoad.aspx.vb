' Code-behind for a popup page that configures a data source of one of several kinds: stored
' procedure, XML, web service, form, formula or REST. Each request first applies glossary texts to
' the controls. On the first load it fills the dropdowns, reads query values, and then loads an
' existing source when NOMEPROC is given, or shows the insert buttons when it is not. Settings
' that must survive postbacks are kept in ViewState through the properties below. CloseAndRebind
' ends the dialog by emitting a client script call.
#Region " Imports "
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

Imports Telerik.Web.UI

Imports DrataVia.DataAccess
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Management
Imports WFOBJ = DrataVia.WFWorkFlow.Objects

Imports DrataVia.Library
Imports System.Web.UI
#End Region
Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits Page

#Region "Métodos"


    ''' <summary>
    ''' Fecha a popup e atualliza o grid.
    ''' </summary>
    Public Sub CloseAndRebind()
        ' Lower-casing the Boolean gives a JavaScript literal, so the script reads
        ' CloseAndRebind(true) in formula mode and CloseAndRebind(false) otherwise. The "Close"
        ' key means a second registration in the same request emits the script only once.
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Close", String.Format("CloseAndRebind({0});", isFormula.ToString.ToLower), True)
    End Sub

#End Region
#Region "Parâmetros"

    Public Property FormID() As Integer
        Get
            ' CInt of a missing ViewState entry yields 0, so this reads as 0 until it is set.
            ' AreaID and PortalID behave the same way.
            Return CInt(ViewState("FormID"))
        End Get
        Set(value As Integer)
            ' StateBag.Add replaces the value when the key already exists, so setters can be
            ' called repeatedly.
            ViewState.Add("FormID", value)
        End Set
    End Property

    Public Property AreaID() As Integer
        Get
            Return CInt(ViewState("AreaID"))
        End Get
        Set(value As Integer)
            ViewState.Add("AreaID", value)
        End Set
    End Property

    Public Property PortalID() As Integer
        Get
            Return CInt(ViewState("PortalID"))
        End Get
        Set(value As Integer)
            ViewState.Add("PortalID", value)
        End Set
    End Property

    Public Property DataSourceId() As Integer
        Get
            If ViewState("DataSourceId") Is Nothing Then
                ' -1 is the value returned when no data source id has been stored. This differs
                ' from the 0 that the properties above return.
                Return -1
            End If
            Return CInt(ViewState("DataSourceId"))
        End Get
        Set(value As Integer)
            ViewState.Add("DataSourceId", value)
        End Set
    End Property

    Public Property WebParams() As String
        Get
            If ViewState("webparams") Is Nothing Then
                ' When unset, this returns the string "-1", not Nothing or an empty string.
                ' WebRetValues and RestConfig follow the same rule.
                Return CStr(-1)
            End If
            Return CStr(ViewState("webparams"))
        End Get
        Set(value As String)
            ViewState.Add("webparams", value)
        End Set
    End Property
    Public Property WebRetValues() As String
        Get
            If ViewState("webretvalues") Is Nothing Then
                Return CStr(-1)
            End If
            Return CStr(ViewState("webretvalues"))
        End Get
        Set(value As String)
            ViewState.Add("webretvalues", value)
        End Set
    End Property
    Public Property RestConfig() As String
        Get
            If ViewState("restconfig") Is Nothing Then
                Return CStr(-1)
            End If
            Return CStr(ViewState("restconfig"))
        End Get
        Set(value As String)
            ViewState.Add("restconfig", value)
        End Set
    End Property

    Public Property strNomeMethod() As String
        Get
            ' The ViewState key is "strnomeproc", not a key matching the property name. When
            ' unset, this returns Nothing, which the IsNullOrWhiteSpace check in Page_Load
            ' handles.
            Return CStr(ViewState("strnomeproc"))
        End Get
        Set(value As String)
            ViewState.Add("strnomeproc", value)
        End Set
    End Property


    Public Property strNomeMethodEdit() As String
        Get
            Return CStr(ViewState("strnomemethodedit"))
        End Get
        Set(value As String)
            ViewState.Add("strnomemethodedit", value)
        End Set
    End Property

#End Region

    Private ReadOnly Property IsFormula As Boolean
        Get
            ' Request searches the query string, form, cookies and server variables. A missing
            ' value leaves Nothing, which does not equal "true", so the result is False. "TRUE"
            ' and "True" both give True.
            Return (Request("formula")?.ToLower = "true")
        End Get
    End Property

    ''' <summary>
    ''' The glossary texts are applied on every request, before the first-load branch. All other
    ''' setup happens only when the request is not a postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ''Garante que a internacionalização esteja sendo chamada.
        TrataRegionalization()

        If Not Page.IsPostBack Then
            hdApiResult.Value = String.Empty
            Regionalization()
            ' The dropdowns are filled ahead of the property, connection and loader calls below.
            LoadCombos()
            'seta as propriedades de acordo com o valor passado na variável
            AtribuirPropriedades()

            GetConnectionStrings()

            ' This reads rdlTipoAutenticacao.SelectedItem, so the list must have a selected item
            ' at this point. It sits outside the Try, so a failure here is not caught by it.
            CheckAuthentication()


            Try

                ' NOMEPROC arrives encrypted in the query string and is decoded with
                ' Encryption.DecQueryStr. When it is absent, strNomeProc keeps its prior value.
                If Not String.IsNullOrWhiteSpace(Request("NOMEPROC")) Then
                    strNomeProc = Encryption.DecQueryStr(Request("NOMEPROC").ToString)
                End If
                ' SOURCETYPE selects a loader. Any value other than the four listed runs no
                ' loader.
                strSourceType = Request("SOURCETYPE")
                'Se estiver editando, carrega um procedimento existente no campo
                If strSourceType = "PROCEDURE" Then
                    RecuperaDadosProcedure(strNomeProc)
                ElseIf strSourceType = "WEBSERVICE" Then
                    RecuperaDadosWebService(strNomeProc)
                ElseIf strSourceType = "FORMULARIO" Then
                    IniciarPainelFormularios(strNomeProc)
                ElseIf strSourceType = "REST" Then
                    RecuperaDadosRest(strNomeProc)
                End If

                If Not String.IsNullOrWhiteSpace(strNomeMethod) Then
                    'Chama o metodo para realizar a carga de todos os dados.
                    PopulaCampos(strNomeMethod.Split(" "c)(0), strSourceType)
                    ' Once an existing method has been loaded, the insert panel is hidden.
                    pnlInsert.Visible = False
                End If

            Catch ex As NullReferenceException
                ' Only a NullReferenceException is caught, and it clears strNomeMethod. Other
                ' exceptions leave Page_Load. The button setup below runs in both cases.
                strNomeMethod = ""
            End Try


            ' An insert button appears only when no procedure name was given. In formula mode only
            ' btnInserirFormula can appear; otherwise it stays hidden and the other five can
            ' appear.
            btnInserirSQL.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (Not isFormula))
            btnInserirXML.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (Not isFormula))
            btnInserirWEB.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (Not isFormula))
            btnInsertForm.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (Not isFormula))
            btnInserirFormula.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (isFormula))
            btnInserirRest.Visible = (String.IsNullOrWhiteSpace(strNomeProc) AndAlso (Not isFormula))

            If isFormula Then
                ' The click handler is called directly with Nothing arguments, so formula mode
                ' opens its panel without any user action.
                btnInserirFormula_Click(Nothing, Nothing)

            End If

        Else
            ' The posted text is copied into the rendered value attribute so the field shows it
            ' again after a postback. A password-mode TextBox would otherwise render empty.
            txtSenha.Attributes("value") = txtSenha.Text
        End If

        ' O código abaixo isenta a página de ser capturado por proxy mais não impede que seja salva no cache web, por isso a use a função SetCacheability
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        ' SetNoStore adds the no-store directive to Cache-Control, telling browsers and proxies
        ' not to keep a copy of this response.
        Response.Cache.SetNoStore()


    End Sub

    Public Sub Regionalization()
        ' This check repeats the one in Page_Load, so the method does nothing when called during a
        ' postback.
        If Not Page.IsPostBack Then

            litMainInfo.Text = MngGlossary.GetText("restconfiginfo")
            litName.Text = MngGlossary.GetText("name")
            litMethod.Text = MngGlossary.GetText("method")
            litReqType.Text = MngGlossary.GetText("requestcontenttype")
            litContent.Text = MngGlossary.GetText("content")
            litResult.Text = MngGlossary.GetText("resultoutputs")
            btntest.Text = MngGlossary.GetText("T65")
            btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
            litParameters.Text = MngGlossary.GetText("parameters")
            litName.Text = MngGlossary.GetText("name")
            litValue.Text = MngGlossary.GetText("msgvalue")
            litTestValue.Text = MngGlossary.GetText("testvalue")
            btnAdd.Text = MngGlossary.GetText("restaddparam")
            btnAdd.ToolTip = MngGlossary.GetText("addparam")
            litRetorno.Text = MngGlossary.GetText("expectedret")
            litReturnFmt.Text = MngGlossary.GetText("retfmt")

        End If
    End Sub

    Public Sub LoadCombos()
        If Not Page.IsPostBack Then

            ddlMethod.Items.Add("GET")
            ddlMethod.Items.Add("POST")
            ddlMethod.Items.Add("PUT")
            ddlMethod.Items.Add("DELETE")
            ' The "custom" entry carries an empty value, so choosing it selects no HTTP method
            ' from the list.
            ddlMethod.Items.Add(New ListItem($"-{MngGlossary.GetText("custom")}-", String.Empty))
            ' FORM_URLENCODED_CONTENTTYPE is the first item, so it is the default selection.
            ddlRequestContentType.Items.Add(New ListItem($"{MngGlossary.GetText("defaultValue")} (application/x-www-form-urlencoded)", FORM_URLENCODED_CONTENTTYPE))
            ddlRequestContentType.Items.Add(New ListItem("XML (application/xml)", "application/xml"))
            ddlRequestContentType.Items.Add(New ListItem("JSON (application/json)", "application/json"))
            ddlRequestContentType.Items.Add(New ListItem($"-{MngGlossary.GetText("custom")}-", String.Empty))
            ' Each result-type value is a comma-separated list of MIME types. The first entry
            ' accepts both XML and JSON.
            ddlResultType.Items.Add(New ListItem("XML ou JSON", "text/xml,application/xml,application/json"))
            ddlResultType.Items.Add(New ListItem("XML", "text/xml,application/xml"))
            ddlResultType.Items.Add(New ListItem("JSON", "application/json"))

        End If
    End Sub

    Private Sub CheckAuthentication()
        ' Values "1" and "3" turn on the user and password validators and show their panel. Other
        ' values turn them off, so an empty user name then passes validation.
        Dim bolhabilita As Boolean = String.Equals(rdlTipoAutenticacao.SelectedItem.Value, "1") OrElse String.Equals(rdlTipoAutenticacao.SelectedItem.Value, "3")
        rfvUsuario.Enabled = bolhabilita
        rfvSenha.Enabled = bolhabilita
        pnlAuthentication.Visible = bolhabilita
        ' This uses the position rather than the value: only the fourth item, labelled for WSSE in
        ' TrataRegionalization, shows the XML level panel.
        pnlNivelXml.Visible = (rdlTipoAutenticacao.SelectedIndex = 3)
    End Sub

    ''' <summary>
    ''' Popula os objetos com os dados referentes a idioma.
    ''' </summary>
    Private Sub TrataRegionalization()

        ' This runs on every request, postbacks included, so each step here must tolerate being
        ' repeated.
        Me.Page.Title = MngGlossary.GetText("T70")

        btnInserirSQL.Text = MngGlossary.GetText("T28")
        ' Subtitles copy their button's text, so each button must be set before its label.
        lblSubTitleSql.Text = btnInserirSQL.Text

        btnInserirXML.Text = MngGlossary.GetText("T64")
        lblSubTitleXML.Text = btnInserirXML.Text

        btnInserirWEB.Text = MngGlossary.GetText("T136")
        btnInserirRest.Text = MngGlossary.GetText("T162")
        lblSubTitleWEB.Text = btnInserirWEB.Text
        lblSubTitleRest.Text = btnInserirRest.Text

        btnInserirFormula.Text = MngGlossary.GetText("formula")
        btnInsertForm.Text = MngGlossary.GetText("form")
        lblSubTitleForm.Text = btnInsertForm.Text
        lblSubTitleFORMULA.Text = btnInserirFormula.Text


        btntest.Text = MngGlossary.GetText("T65")
        btnTestWeb.Text = MngGlossary.GetText("T65")
        btnTestRest.Text = MngGlossary.GetText("T65")
        btnFormulaTest.Text = MngGlossary.GetText("T65")

        btnok.Text = MngGlossary.GetText("B1")
        btnokxml.Text = MngGlossary.GetText("B1")
        btnOkWeb.Text = MngGlossary.GetText("B1")
        btnOKRest.Text = MngGlossary.GetText("B1")
        btnFormulaOK.Text = MngGlossary.GetText("B1")

        btnconfig.Text = MngGlossary.GetText("B11")

        btnSearchWeb.Text = MngGlossary.GetText("B18")

        btncancelsql.Text = MngGlossary.GetText("B2")
        btncancelxml.Text = MngGlossary.GetText("B2")
        btnCancelWeb.Text = MngGlossary.GetText("B2")
        btnCancelRest.Text = MngGlossary.GetText("B2")
        btnFormulaCancel.Text = MngGlossary.GetText("B2")

        lbltestparam.Text = MngGlossary.GetText("T66")
        lblTestParamsWeb.Text = MngGlossary.GetText("T66")

        lblfilename.Text = MngGlossary.GetText("T67")
        lblprocname.Text = MngGlossary.GetText("T68")
        lblconnection.Text = MngGlossary.GetText("T69")

        lblParamSaida.Text = MngGlossary.GetText("T71")
        lblParamSaidaWeb.Text = MngGlossary.GetText("T71")
        lblParamSaidaFormula.Text = MngGlossary.GetText("T71")

        lblMethodsWeb.Text = MngGlossary.GetText("T138")
        lblMethodsRest.Text = MngGlossary.GetText("T138")
        lblUrlWeb.Text = MngGlossary.GetText("T137")
        lblUrlRest.Text = MngGlossary.GetText("T137")
        lblFormulaMetodos.Text = MngGlossary.GetText("formulas")
        lblFormulaParams.Text = MngGlossary.GetText("params")

        lblXmlForm.Text = MngGlossary.GetText("form")

        obrprocname.Text = MngGlossary.GetText("T72")

        ' The placeholder is inserted only into an empty list, so repeated requests do not stack
        ' copies of it.
        If lstMethodsWeb.Items.Count = 0 Then
            lstMethodsWeb.Items.Insert(0, MngGlossary.GetText("T141"))
        End If

        If lstMethodsRest.Items.Count = 0 Then
            lstMethodsRest.Items.Insert(0, MngGlossary.GetText("T141"))
        End If

        ' These glossary texts are kept in fields for other methods to use. They are reassigned on
        ' every request.
        strParametros = MngGlossary.GetText("T73")
        strContexto = MngGlossary.GetText("T74")
        strTeste = MngGlossary.GetText("T65")
        strDefault = MngGlossary.GetText("T146")

        strProcNaoExiste = MngGlossary.GetText("T93")
        strMsgArquivo = MngGlossary.GetText("T75") 'Arquivo não pode ser encontrado.
        strMsgArquivo1 = MngGlossary.GetText("T76") 'Erro ao tentar normalizar arquivo.

        lblAutenticacaoUsuario.Text = MngGlossary.GetText("user")
        lblAutenticacaoSenha.Text = MngGlossary.GetText("password")

        ' Items are addressed by index 0 to 3, so the list must already hold at least four items.
        rdlTipoAutenticacao.Items(0).Text = MngGlossary.GetText("noauthentication")
        rdlTipoAutenticacao.Items(1).Text = MngGlossary.GetText("basicauthentication")
        rdlTipoAutenticacao.Items(2).Text = MngGlossary.GetText("windowsauthentication")
        rdlTipoAutenticacao.Items(3).Text = MngGlossary.GetText("wsseauthentication")

        lblUserAgent.Text = MngGlossary.GetText("useragent")
        lblConfigurarUserAgent.Text = MngGlossary.GetText("configuraruseragent")

        lblNivelXml.Text = MngGlossary.GetText("nivelxml")
        lblAlterarNivelXml.Text = MngGlossary.GetText("alterarnivelxml")

        rblAuthType.Items(0).Text = MngGlossary.GetText("noauthentication")
        rblAuthType.Items(1).Text = MngGlossary.GetText("basicauthentication")
        rblAuthType.Items(2).Text = MngGlossary.GetText("windowsauthentication")

        ' The count check allows the certificate option to be added only while the list has its
        ' three base items, which prevents a duplicate on later requests.
        If rblAuthType.Items.Count = 3 Then
            ' The default is an empty string, so with no setting the option is never offered.
            ' Otherwise the user must be in one of the listed roles, and the option is added with
            ' value "4".
            Dim groups As String = Settings.GetSetting(Of String)("Lorvavex.Rest.Certificate.AccessGroup", "")
            If (Not String.IsNullOrWhiteSpace(groups) AndAlso AccessManagement.Security.IsInRoles(groups)) Then
                lblCertificate.Text = MngGlossary.GetText("certificate")
                rblAuthType.Items.Add(New ListItem() With {.Text = MngGlossary.GetText("certificate"), .Value = "4"})
            End If
        End If

        lblAuthUser.Text = MngGlossary.GetText("user")
        lblAuthPWD.Text = MngGlossary.GetText("password")

    End Sub

    Protected Sub rdlTipoAutenticacao_OnSelectedIndexChanged() Handles rdlTipoAutenticacao.SelectedIndexChanged
        ' A selection change reapplies the validator and panel rules without a full reload of the
        ' page.
        CheckAuthentication()
    End Sub

End Class
End Namespace
