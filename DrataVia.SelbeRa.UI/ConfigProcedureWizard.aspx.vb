' Lets an administrator define, reload and save web-service data sources stored as DATASOURCE
' elements under DATASOURCES in the XML from GetXML. LoadWebParameters builds a
' Library.WebServices proxy from the URL and authentication fields, reads the selected method's
' parameters and fills lstParamWeb and WebParams. SaveWebServiceData turns that grid into a
' PARAMETERS attribute, replaces the node named by strNomeMethod and saves the file.
' RecuperaDadosWebService does the reverse: it restores the fields, reloads the parameters,
' reapplies the saved values and hands SUBTYPE FORMULA nodes to RecuperaFormula. The formula
' region lists the methods of a separate formula service and keeps its parameter list in
' ViewState.
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Management

Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources : Inherits System.Web.UI.Page

#Region "Atributos e propriedades"
#End Region

#Region "Page"

    ''' <summary>
    ''' Rebuilds the parameter grid for the method selected in lstMethodsWeb;
    ''' RecuperaDadosWebService also calls it before reapplying saved values. Any exception is
    ''' logged as a database error event and shown as the E39 glossary alert, and the visibility
    ''' updates at the end of the Try are then skipped.
    ''' </summary>
    Private Sub LoadWebParameters()
        Try
            ' Authentication choices "1" and "2" both build a proxy with the trimmed user name and
            ' password; any other choice builds one from the URL alone. SaveWebServiceData repeats
            ' this block, so the page-level service field always matches the form at save time.
            If rdlTipoAutenticacao.SelectedValue = "1" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, Library.WebServices.WebServiceAuthenticationType.None, "")
            ElseIf rdlTipoAutenticacao.SelectedValue = "2" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, Library.WebServices.WebServiceAuthenticationType.None, "")
            Else
                service = New Library.WebServices(txtUrlWeb.Text, "")
            End If
            ' parms stays Nothing when the selected text equals the glossary text T140 or is
            ' blank; the grid is then not rebound and WebParams stays empty.
            Dim parms As Dictionary(Of String, System.Type) = Nothing
            If lstMethodsWeb.SelectedItem.ToString <> MngGlossary.GetText("T140") AndAlso Not String.IsNullOrWhiteSpace(lstMethodsWeb.SelectedItem.ToString()) Then
                parms = service.GetParameters(lstMethodsWeb.SelectedItem.ToString)
            End If
            ' WebParams is rebuilt from scratch on every call as "@nameþtypeþ" entries joined by
            ' ';'. For example, parameters a (System.String) and b (System.Int32) give
            ' "@aþSystem.Stringþ;@bþSystem.Int32þ".
            WebParams = String.Empty
            If parms IsNot Nothing AndAlso parms.Count > 0 Then
                Dim mytable = New DataTable
                mytable.TableName = lstMethodsWeb.SelectedItem.ToString
                mytable.Columns.Add("Parameter_name")
                mytable.Columns.Add("Type")
                mytable.Columns.Add("Length")
                mytable.Columns.Add("Prec")
                mytable.Columns.Add("Scale")
                mytable.Columns.Add("Param_order")
                mytable.Columns.Add("Collation")
                ' Keys and Values are read with the same index, so each row pairs a name with its
                ' own type. The full type name is stored, Length is fixed to "0" and the remaining
                ' columns are blank.
                For index As Integer = 0 To parms.Count - 1
                    If index = 0 Then
                        WebParams += String.Format("@{0}þ{1}þ", parms.Keys(index).ToString, parms.Values(index).FullName)
                    Else
                        WebParams += String.Format(";@{0}þ{1}þ", parms.Keys(index).ToString, parms.Values(index).FullName)
                    End If
                    Dim newrow As DataRow = mytable.NewRow
                    newrow(0) = parms.Keys(index).ToString
                    newrow(1) = parms.Values(index).FullName
                    newrow(2) = "0"
                    newrow(3) = String.Empty
                    newrow(4) = String.Empty
                    newrow(5) = String.Empty
                    newrow(6) = String.Empty
                    mytable.Rows.Add(newrow)
                Next
                If mytable Is Nothing OrElse mytable.TableName = "" Then
                    Exit Sub
                End If
                If mytable.Rows.Count = 0 Then
                    phParametros.Visible = False
                    btntest.Visible = True
                    btnTestWeb.Visible = lstMethodsWeb.SelectedIndex > 0
                Else
                    ConfigContexts()
                    lstParamWeb.DataSource = mytable
                    lstParamWeb.DataBind()
                    lblCampos.Text = String.Empty
                    parametrosWeb1.Visible = True
                    btnOkWeb.Visible = False
                End If

            End If
            ' These settings run after every successful call and override the ones made above. The
            ' test button needs a selection past the first list entry, and the parameter panel
            ' shows only when the grid has rows.
            btnTestWeb.Visible = lstMethodsWeb.SelectedIndex > 0
            parametrosWeb1.Visible = lstParamWeb.Items.Count > 0
            ' A txtNivelXml value of "0" means the XML level option is off, which is the value
            ' chkNivelXml_CheckedChanged writes when the box is unchecked.
            pnlNivelXml.Visible = txtNivelXml.Text <> "0"
            ' Here the toggle follows the fourth radio option (index 3), while
            ' RecuperaDadosWebService tests the stored value "3".
            pnlToggleNivelXml.Visible = rdlTipoAutenticacao.SelectedIndex = 3
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.ConfigDataSources.LoadWebParameters", ex.ToString, Monitoring.EventCodes.SelbeRaDatabaseError, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Mensagem", "alert('" & MngGlossary.GetText("E39") & "');", True)
        End Try

    End Sub
    ''' <summary>
    ''' Writes the current web-service configuration as one DATASOURCE node and saves the XML. It
    ''' returns False after showing the E37 alert when the document has no DATASOURCES root, and
    ''' also after logging any exception.
    ''' </summary>
    Private Function SaveWebServiceData() As Boolean
        Try
            Dim xml As System.Xml.XmlDocument = GetXML(True)
            If xml("DATASOURCES") Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Mensagem", "alert('" & MngGlossary.GetText("E37") & "');", True)
                Return False
            End If
            ' GET SINGLE DATASOURCE
            Dim nodoTrabalho As System.Xml.XmlNode
            ' Any existing node whose NAME equals strNomeMethod is removed first, so saving an
            ' edited data source replaces it instead of adding a duplicate.
            If xml.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE'and @NAME='{0}']", strNomeMethod)) IsNot Nothing Then
                nodoTrabalho = xml.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE'and @NAME='{0}']", strNomeMethod))
                nodoTrabalho.ParentNode.RemoveChild(nodoTrabalho)
            End If

            ' GET NEW DATASOURCE
            Dim parameters As String = String.Empty
            ' Each row adds the lblpardets text, then the chosen context value (or the typed value
            ' when the context value is empty), then þ and the test value. Readers split on þ and
            ' take piece 3 as the value and piece 4 as the test value. For example, a label
            ' "@aþSystem.Int32þ0þ" with value 7 and test 3 gives "@aþSystem.Int32þ0þ7þ3".
            For i As Int16 = 0 To lstParamWeb.Items.Count - 1
                If parameters <> String.Empty Then
                    parameters &= ";"
                End If
                Dim paramContext As String = CType(lstParamWeb.Items(i).FindControl("lstContext"), DropDownList).SelectedValue
                If paramContext = String.Empty Then
                    paramContext = CType(lstParamWeb.Items(i).FindControl("txtparvalue"), TextBox).Text
                End If
                parameters &= String.Format("{0}{1}þ{2}", CType(lstParamWeb.Items(i).FindControl("lblpardets"), Label).Text, paramContext, CType(lstParamWeb.Items(i).FindControl("txtpartstvalue"), TextBox).Text)
            Next
            nodoTrabalho = xml.CreateElement("DATASOURCE")
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("TYPE")).Value = "WEBSERVICE"
            ' NAME is the selected method plus a suffix. A new data source gets the child count
            ' taken after the removal above, so method GetX with two remaining nodes becomes "GetX
            ' (2)". An edited one keeps the second space-separated word of its old name, so "GetX
            ' (2)" keeps "(2)" even if another method is now selected.
            If strNomeMethod Is Nothing OrElse String.IsNullOrWhiteSpace(strNomeMethod) Then
                nodoTrabalho.Attributes.Append(xml.CreateAttribute("NAME")).Value = String.Format("{0} ({1})", lstMethodsWeb.SelectedItem.ToString, xml("DATASOURCES").ChildNodes.Count)
            Else
                nodoTrabalho.Attributes.Append(xml.CreateAttribute("NAME")).Value = String.Format("{0} {1}", lstMethodsWeb.SelectedItem.ToString, strNomeMethod.Split(" "c)(1))
            End If
            If rdlTipoAutenticacao.SelectedValue = "1" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, Library.WebServices.WebServiceAuthenticationType.None, "")
            ElseIf rdlTipoAutenticacao.SelectedValue = "2" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, Library.WebServices.WebServiceAuthenticationType.None, "")
            Else
                service = New Library.WebServices(txtUrlWeb.Text, "")
            End If
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("AUTHENTICATIONMODE")).Value = rdlTipoAutenticacao.SelectedValue
            ' The credential is stored as Base64 of "user:password" in UTF-8 for every
            ' authentication mode. RecuperaDadosWebService decodes it only for modes "1" and "3".
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("CREDENTIAL")).Value = Convert.ToBase64String(System.Text.Encoding.GetEncoding("UTF-8").GetBytes(txtUsuario.Text.Trim() & ":" & txtSenha.Text.Trim()))
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("URL")).Value = txtUrlWeb.Text
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("USERAGENT")).Value = txtUserAgent.Text
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("NIVELXML")).Value = txtNivelXml.Text
            nodoTrabalho.Attributes.Append(xml.CreateAttribute("PARAMETERS")).Value = parameters
            Dim NodoRetorno As System.Xml.XmlElement = xml.CreateElement("RETURNVALUES")
            ' WebRetValues is inserted as raw inner XML, so it has to be a well-formed fragment;
            ' otherwise the assignment throws and the method returns False.
            NodoRetorno.InnerXml = WebRetValues
            nodoTrabalho.AppendChild(NodoRetorno)

            xml("DATASOURCES").AppendChild(nodoTrabalho)
            ' The file is written only after the node is complete, so an exception earlier in the
            ' method leaves the saved file unchanged.
            xml.Save(GetXMLPath(True))
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.ConfigDataSources.SalvaDadosProcedure", ex.ToString, Monitoring.EventCodes.SelbeRaDatabaseError, Nothing)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the saved DATASOURCE named methodName into the web-service panel. strNomeMethod is set
    ''' first so that a later SaveWebServiceData replaces this node; when no node matches, nothing
    ''' else changes.
    ''' </summary>
    Private Sub RecuperaDadosWebService(ByVal methodName As String)
        Try
            strNomeMethod = methodName
            Dim xml As System.Xml.XmlNode = GetXML(False).SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE' and @NAME='{0}']", methodName))

            If xml Is Nothing Then
                Exit Sub
            End If
            ' Formula data sources share TYPE WEBSERVICE but are edited in the formula panel. The
            ' method list is enabled here, and RecuperaFormula locks it again once the saved
            ' method is found.
            If xml.Attributes("SUBTYPE") IsNot Nothing AndAlso xml.Attributes("SUBTYPE").Value.Equals("FORMULA") Then
                ddlFormulaMetodos.Enabled = True
                RecuperaFormula(xml)
                Exit Sub
            End If
            ' A URL that starts with "/" is relative to the application. The leading slashes are
            ' trimmed and BaseAppUrl is prepended, so "/ws/a.asmx" becomes BaseAppUrl followed by
            ' "ws/a.asmx".
            If xml.Attributes("URL") IsNot Nothing AndAlso xml.Attributes("URL").Value.StartsWith("/") Then
                txtUrlWeb.Text = Library.Settings.BaseAppUrl & xml.Attributes("URL").Value.TrimStart("/"c)
            Else
                txtUrlWeb.Text = xml.Attributes("URL").Value
            End If

            If xml.Attributes("AUTHENTICATIONMODE") IsNot Nothing Then
                rdlTipoAutenticacao.SelectedValue = xml.Attributes("AUTHENTICATIONMODE").Value
                ' Only modes "1" and "3" restore the stored user name and password and show the
                ' authentication panel; other modes ignore CREDENTIAL.
                If xml.Attributes("AUTHENTICATIONMODE").Value = "1" OrElse xml.Attributes("AUTHENTICATIONMODE").Value = "3" Then
                    Dim byteStringDecode As Byte() = Convert.FromBase64String(xml.Attributes("CREDENTIAL").Value)
                    ' Splitting into at most two parts cuts only at the first colon, so "u:p:w"
                    ' yields user "u" and password "p:w".
                    Dim usuarioSenha() As String = System.Text.Encoding.UTF8.GetString(byteStringDecode).Split(New Char() {":"c}, 2)
                    txtUsuario.Text = usuarioSenha(0)
                    txtSenha.Text = usuarioSenha(1)
                    pnlAuthentication.Visible = True
                End If
            End If

            ' A missing USERAGENT leaves the box empty and the checkbox unchecked. This mirrors
            ' chkUserAgent_CheckedChanged, which clears the text when the box is unchecked.
            txtUserAgent.Text = If(xml.Attributes("USERAGENT") IsNot Nothing, xml.Attributes("USERAGENT").Value, Nothing)
            chkUserAgent.Checked = Not String.IsNullOrWhiteSpace(txtUserAgent.Text)
            pnlUserAgent.Visible = chkUserAgent.Checked

            txtNivelXml.Text = If(xml.Attributes("NIVELXML") IsNot Nothing, xml.Attributes("NIVELXML").Value, Nothing)
            ' The checkbox is on only when NIVELXML is present, not blank and not "0"; "0" is the
            ' value chkNivelXml_CheckedChanged writes when the box is switched off.
            chkNivelXml.Checked = Not String.IsNullOrWhiteSpace(If(xml.Attributes("NIVELXML") IsNot Nothing, xml.Attributes("NIVELXML").Value, Nothing)) AndAlso If(xml.Attributes("NIVELXML") IsNot Nothing, xml.Attributes("NIVELXML").Value, Nothing) <> "0"
            pnlNivelXml.Visible = chkNivelXml.Checked

            ' Controle de exibição do painel com opção NivelXML
            pnlToggleNivelXml.Visible = xml.Attributes("AUTHENTICATIONMODE").Value = "3"


            ListWebMethods()
            ' The method list is reloaded before the selection is made. The first space-separated
            ' word of NAME is the method, so "GetX (2)" selects "GetX".
            methodName = methodName.Split(" "c)(0)
            If lstMethodsWeb.Items.FindByText(methodName) IsNot Nothing Then
                lstMethodsWeb.ClearSelection()
                lstMethodsWeb.Items.FindByText(methodName).Selected = True
            End If
            ' LoadWebParameters rebuilds the grid for the selected method, and then saved values
            ' are applied by position. Row i reads entry i, so the PARAMETERS entries must follow
            ' the grid's order and be at least as many as its rows.
            LoadWebParameters()
            lstParamWeb.DataBind()
            If xml.Attributes("PARAMETERS").Value <> "" Then
                Dim parameters() As String = xml.Attributes("PARAMETERS").Value.Split(";"c)
                For i As Int16 = 0 To lstParamWeb.Items.Count - 1
                    Dim paramContext As DropDownList = CType(lstParamWeb.Items(i).FindControl("lstContext"), DropDownList)
                    ' If piece 3 matches a context item's value, that context is selected and the
                    ' typed value is cleared. Otherwise piece 3 is restored as a typed value,
                    ' reversing the choice SaveWebServiceData made.
                    If parameters(i).Split("þ"c)(3) <> "" And paramContext.Items.FindByValue(parameters(i).Split("þ"c)(3)) IsNot Nothing Then
                        paramContext.ClearSelection()
                        paramContext.Items.FindByValue(parameters(i).Split("þ"c)(3)).Selected = True
                        CType(lstParamWeb.Items(i).FindControl("txtparvalue"), TextBox).Text = ""
                    Else
                        CType(lstParamWeb.Items(i).FindControl("txtparvalue"), TextBox).Text = parameters(i).Split("þ"c)(3)
                    End If
                    ' Piece 4, the test value, is restored in both cases.
                    CType(lstParamWeb.Items(i).FindControl("txtpartstvalue"), TextBox).Text = parameters(i).Split("þ"c)(4)
                Next
            End If
            pnlWEB.Visible = True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.ConfigDataSources.RecuperaDadosWebService", ex.ToString, Monitoring.EventCodes.SelbeRaDatabaseError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecking clears the user agent, so a later save writes an empty USERAGENT and a reload
    ''' leaves the box unchecked.
    ''' </summary>
    Protected Sub chkUserAgent_CheckedChanged(sender As Object, e As EventArgs)
        If chkUserAgent.Checked Then
            pnlUserAgent.Visible = True
        Else
            pnlUserAgent.Visible = False
            txtUserAgent.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Unchecking writes "0" rather than a blank, the value that both LoadWebParameters and
    ''' RecuperaDadosWebService read as off.
    ''' </summary>
    Protected Sub chkNivelXml_CheckedChanged(sender As Object, e As EventArgs)
        If chkNivelXml.Checked Then
            pnlNivelXml.Visible = True
        Else
            pnlNivelXml.Visible = False
            txtNivelXml.Text = "0"
        End If
    End Sub

#End Region

#Region "Fórmulas"

    ''' <summary>
    ''' Auto-properties in this region are plain page members and do not survive postbacks; only
    ''' FParams is kept in ViewState.
    ''' </summary>
    Private Property SelectedMethodFormula As String

    Private Property _urlFormula As String
    ''' <summary>
    ''' Resolved once per request. The SelbeRa.FormulaServiceRootUrl setting is used when it is set,
    ''' with a slash appended if missing, so ".../app" becomes
    ''' ".../app/WFContent/WebServices/SelbeRaFormulas.asmx". Otherwise BaseAppUrl is used as the
    ''' root.
    ''' </summary>
    Private ReadOnly Property UrlFormula As String
        Get
            If String.IsNullOrWhiteSpace(_urlFormula) Then
                Dim baseUrl As String = Library.Settings.GetSetting("SelbeRa.FormulaServiceRootUrl", String.Empty)
                If String.IsNullOrWhiteSpace(baseUrl) Then
                    _urlFormula = String.Format("{0}WFContent/WebServices/SelbeRaFormulas.asmx", Library.Settings.BaseAppUrl)
                Else
                    If Not baseUrl.EndsWith("/") Then
                        baseUrl &= "/"
                    End If
                    _urlFormula = String.Format("{0}WFContent/WebServices/SelbeRaFormulas.asmx", baseUrl)
                End If
            End If
            Return _urlFormula
        End Get
    End Property


    Private Property _fParams As List(Of FormulaParams)
    ''' <summary>
    ''' ViewState is read only on the first access in a request, and the cached list is served after
    ''' that; the setter stores the same list in both places. LoadFormulaParams fills _fParams
    ''' directly and then assigns it here so that it persists, which requires FormulaParams to be
    ''' serializable.
    ''' </summary>
    Private Property FParams As List(Of FormulaParams)
        Get
            If _fParams Is Nothing Then
                _fParams = TryCast(ViewState("fparams"), List(Of FormulaParams))
            End If
            Return _fParams
        End Get
        Set(ByVal value As List(Of FormulaParams))
            _fParams = value
            If ViewState("fparams") Is Nothing Then
                ViewState.Add("fparams", _fParams)
            Else
                ViewState("fparams") = _fParams
            End If
        End Set
    End Property
    Private Property SelectedFParams As List(Of FormulaParams)

    Private Property _formulaWS As Library.WebServices
    ''' <summary>
    ''' Created lazily from UrlFormula with the URL-only constructor, unlike the user-and-password
    ''' form used for ordinary web services.
    ''' </summary>
    Private ReadOnly Property FormulaWS As Library.WebServices
        Get
            If _formulaWS Is Nothing Then
                _formulaWS = New Library.WebServices(UrlFormula, "")
            End If
            Return _formulaWS
        End Get
    End Property

    ''' <summary>
    ''' Header rows get localized captions. Each data row shows one FormulaParams entry and offers
    ''' every Contextos entry, with the key as text and the value as value.
    ''' </summary>
    Protected Sub rptFormulaParams_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFormulaParams.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("lblParametros"), Label).Text = strParametros
            CType(e.Item.FindControl("lblTipoParam"), Label).Text = "Tipo"
            CType(e.Item.FindControl("lblParDefValue"), Label).Text = strDefault
            CType(e.Item.FindControl("lblContexto"), Label).Text = strContexto
            CType(e.Item.FindControl("lblTeste"), Label).Text = strTeste
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim fp = TryCast(e.Item.DataItem, FormulaParams)
            If fp IsNot Nothing Then
                TryCast(e.Item.FindControl("lblParam"), Label).Text = fp.ParamName
                TryCast(e.Item.FindControl("lblParamType"), Label).Text = fp.ParamType
                TryCast(e.Item.FindControl("txtValueTest"), TextBox).Text = fp.ParamValueTest
                Dim txtValue = TryCast(e.Item.FindControl("txtValue"), TextBox)
                Dim ddlValue = TryCast(e.Item.FindControl("ddlValue"), DropDownList)
                For Each k As String In Contextos.Keys
                    ddlValue.Items.Add(New ListItem(k, Contextos(k)))
                Next
                ddlValue.ClearSelection()
                ' A saved value equal to a context value selects that context. Any other value
                ' goes into the text box with the empty-valued item selected, matching
                ' SaveWebServiceData, where an empty context value means the text box is used.
                If ddlValue.Items.FindByValue(fp.ParamValue) IsNot Nothing Then
                    ddlValue.Items.FindByValue(fp.ParamValue).Selected = True
                Else
                    txtValue.Text = fp.ParamValue
                    ddlValue.Items.FindByValue("").Selected = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the formula panel for a saved FORMULA node. Other panels are hidden, the method list
    ''' is reloaded and reset to its placeholder, and the method named by the first word of NAME is
    ''' selected and locked. If that method no longer exists, the list stays on the placeholder and
    ''' LoadFormulaParams binds no parameters.
    ''' </summary>
    Private Sub RecuperaFormula(ByVal objNode As System.Xml.XmlNode)
        pnlFormula.Visible = False
        pnlInsert.Visible = False
        pnlSQL.Visible = False
        pnlWEB.Visible = False
        pnlXML.Visible = False
        LoadFormulas()
        ddlFormulaMetodos.SelectedIndex = 0
        If objNode IsNot Nothing Then
            Dim strExecutar As String = objNode.Attributes("NAME").Value
            SelectedMethodFormula = strExecutar.Split(" "c)(0)
            If ddlFormulaMetodos.Items.FindByValue(SelectedMethodFormula) IsNot Nothing Then
                ddlFormulaMetodos.ClearSelection()
                ddlFormulaMetodos.Items.FindByValue(SelectedMethodFormula).Selected = True
                ddlFormulaMetodos.Enabled = False
            End If
            LoadFormulaParams()
            pnlFormula.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Starts a new formula data source: only the formula panel stays visible and its method list
    ''' is reloaded.
    ''' </summary>
    Protected Sub btnInserirFormula_Click(sender As Object, e As EventArgs) Handles btnInserirFormula.Click
        pnlSQL.Visible = False
        pnlWEB.Visible = False
        pnlXML.Visible = False
        pnlInsert.Visible = False
        pnlFormula.Visible = True
        LoadFormulas()
    End Sub
    ''' <summary>
    ''' The formula service's methods are sorted alphabetically and the selectformula placeholder is
    ''' inserted at index 0, which is why SelectedIndex &gt; 0 means a real method. A missing or
    ''' empty method list yields only the placeholder.
    ''' </summary>
    Private Sub LoadFormulas()
        Dim methods As List(Of String) = New List(Of String)
        If FormulaWS IsNot Nothing Then
            methods = FormulaWS.Methods
        End If
        If methods Is Nothing OrElse Not methods.Any Then
            methods = New List(Of String)
        End If
        methods = (From mtd In methods Order By mtd).ToList
        methods.Insert(0, MngGlossary.GetText("selectformula"))
        ddlFormulaMetodos.DataSource = methods
        ddlFormulaMetodos.DataBind()
    End Sub

    ''' <summary>
    ''' Builds FParams for the selected formula method. There is one entry per service parameter
    ''' with its name and full type name, saved values are merged in by RecuperaFormulaParams, and
    ''' the result is bound to the repeater. In every case testing is enabled and OK is disabled.
    ''' </summary>
    Private Sub LoadFormulaParams()
        ' Assigning the backing field skips ViewState; the list reaches ViewState only through the
        ' FParams assignment further down. With the placeholder selected, ViewState keeps the
        ' previous list.
        _fParams = New List(Of FormulaParams)
        rptFormulaParams.Visible = False
        If ddlFormulaMetodos.SelectedIndex > 0 Then
            SelectedMethodFormula = ddlFormulaMetodos.SelectedValue
            If FormulaWS IsNot Nothing Then
                Dim parms = FormulaWS.GetParameters(SelectedMethodFormula)
                If parms IsNot Nothing AndAlso parms.Any Then
                    For i As Integer = 0 To parms.Count - 1
                        _fParams.Add(New FormulaParams() With {.ParamName = parms.ElementAt(i).Key, .ParamType = parms.ElementAt(i).Value.FullName})
                    Next
                    ConfigContexts()
                End If
            End If
            RecuperaFormulaParams()
            FParams = _fParams
            rptFormulaParams.DataSource = FParams
            rptFormulaParams.DataBind()
            rptFormulaParams.Visible = True
        End If
        btnFormulaTest.Enabled = True
        btnFormulaOK.Enabled = False
    End Sub
    ''' <summary>
    ''' Merges values saved in the node named by strNomeMethod into _fParams by parameter name
    ''' rather than by position, so parameters that changed order still match. Saved entries
    ''' matching no name, or more than one, are ignored. For example, "aþSystem.Int32þ0þ7þ3" sets
    ''' ParamValue 7 and ParamValueTest 3 on parameter a.
    ''' </summary>
    Private Sub RecuperaFormulaParams()
        If _fParams.Any Then
            Dim xml As System.Xml.XmlNode = GetXML(False).SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE' and @NAME='{0}']", strNomeMethod))
            If xml IsNot Nothing Then
                Dim params As System.Xml.XmlAttribute = xml.Attributes("PARAMETERS")
                If params IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(params.Value) Then
                    Dim paramList As String() = params.Value.Split(";"c)
                    For i As Integer = 0 To paramList.Length - 1
                        Dim savedParam As String() = paramList(i).Split("þ"c)
                        Dim fpSavedParam As New FormulaParams With {
                            .ParamName = savedParam(0),
                            .ParamType = savedParam(1),
                            .ParamValue = savedParam(3),
                            .ParamValueTest = savedParam(4)
                        }
                        Dim fpParam = (From fp As FormulaParams In _fParams Where fp.ParamName = fpSavedParam.ParamName Select fp).ToList()
                        If fpParam IsNot Nothing AndAlso fpParam.Count = 1 Then
                            fpParam(0).ParamValue = fpSavedParam.ParamValue
                            fpParam(0).ParamValueTest = fpSavedParam.ParamValueTest
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Choosing the placeholder disables both buttons and hides the parameters; any real method
    ''' reloads them.
    ''' </summary>
    Protected Sub ddlFormulaMetodos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFormulaMetodos.SelectedIndexChanged
        If ddlFormulaMetodos.SelectedIndex = 0 Then
            btnFormulaTest.Enabled = False
            btnFormulaOK.Enabled = False
            rptFormulaParams.Visible = False
        Else
            LoadFormulaParams()
        End If
    End Sub

#End Region


End Class
End Namespace
