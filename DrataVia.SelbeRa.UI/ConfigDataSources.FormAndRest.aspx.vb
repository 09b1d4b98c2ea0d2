' Drives the form and REST data source editors of a configuration page, both saved as DATASOURCE
' entries under a DATASOURCES root in an XML document from GetXML and written back to
' GetXMLPath(True). For forms, CarregarFormularios fills the form list. CarregarItem then restores
' a saved entry, and CarregarCampos loads that form's columns into the field and sort lists.
' btnOKForm_Click swaps the entry with the same name for a rebuilt one. For REST, the
' Configuration property moves a RestApi object to and from the controls, and Test_Click runs it
' and records the result in Tested. SaveRestData then writes the entry.
Option Explicit On

Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Web
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Objects
Imports DrataVia.Library

Namespace DrataVia.SelbeRa.UI
Partial Class ConfigDataSources
    Inherits System.Web.UI.Page

#Region "Form"
    ''' <summary>
    ''' Builds one item per saved form, with the text "title (alias)" and the alias as the value.
    ''' Rows with a blank alias are skipped. A placeholder goes first. For example, title "Pedidos"
    ''' and alias "ped" become "Pedidos (ped)" with value "ped".
    ''' </summary>
    Private Sub CarregarFormularios(isXmlForm As Boolean, nomeDataSource As String)
        Dim customDataSources As DataTable = New DLFormulario().List(DataTools.CurrentUserId, pblnApenasAtivos:=False, pblnFormSistema:=False)
        Dim datasourceItems As New List(Of ListItem)

        If (customDataSources IsNot Nothing AndAlso customDataSources.Rows.Count > 0) Then
            For i As Integer = 0 To customDataSources.Rows.Count - 1
                ' IIf evaluates both branches, so ToString is called even on DBNull; the Is
                ' DBNull.Value test alone picks the empty string.
                Dim alias1 = IIf(customDataSources.Rows(i)("FOR_C_APELIDO") Is DBNull.Value,
                                 String.Empty, customDataSources.Rows(i)("FOR_C_APELIDO").ToString())
                Dim titulo = IIf(customDataSources.Rows(i)("FOR_C_TITULO") Is DBNull.Value,
                                 String.Empty, customDataSources.Rows(i)("FOR_C_TITULO").ToString())
                If String.IsNullOrWhiteSpace(alias1) Then
                    Continue For
                End If

                datasourceItems.Add(New ListItem(String.Format("{0} ({1})", titulo, alias1), CType(alias1, String)))
            Next

            If datasourceItems.Any Then
                ' Sorting is by display text, so the title, not the alias, decides the order.
                datasourceItems = datasourceItems.OrderBy(Function(x) x.Text).ToList()
            End If
        End If

        ' The placeholder is inserted after sorting so it always stays at index 0 with an empty
        ' value; the other methods treat index 0 as "nothing chosen".
        datasourceItems.Insert(0, New ListItem(DrataVia.SelbeRa.Management.MngGlossary.GetText("selectform"), String.Empty))

        ' The XML-form list is only bound; no saved entry is restored for it.
        If isXmlForm Then
            ddlXmlForm.DataTextField = "Text"
            ddlXmlForm.DataValueField = "Value"
            ddlXmlForm.DataSource = datasourceItems
            ddlXmlForm.DataBind()

            Exit Sub
        End If

        ddlForms.DataTextField = "Text"
        ddlForms.DataValueField = "Value"
        ddlForms.DataSource = datasourceItems
        ddlForms.DataBind()

        ' Runs after binding because CarregarItem selects items by value in ddlForms.
        CarregarItem(nomeDataSource)
    End Sub

    ''' <summary>
    ''' Resets the form editor to the placeholder, then restores the FORMULARIO entry named
    ''' nomeDataSource, if any. The name is kept in hidFormDataSourceName so the OK and Cancel
    ''' handlers can tell an edit from a new entry.
    ''' </summary>
    Private Sub CarregarItem(nomeDataSource As String)
        ddlForms.SelectedIndex = 0
        ddlOrderByFieldForms.ClearSelection()
        rdbOrderByFieldsForms.ClearSelection()
        rdbOrderByFieldsForms.SelectedIndex = 0
        dataFieldsForms.SelectedValues = New List(Of String)()

        Dim formConfig As DataSourceFormConfig = Nothing

        If Not String.IsNullOrWhiteSpace(nomeDataSource) Then
            hidFormDataSourceName.Value = nomeDataSource
            ' The name is passed through XPathLiteral so quotes in it cannot break the XPath
            ' expression.
            Dim xmlConfig = GetXML(False).SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='FORMULARIO' and @NAME={0}]", XPathLiteral(nomeDataSource)))

            If xmlConfig IsNot Nothing Then
                Try
                    formConfig = DataSourceFormConfig.RecuperaConfig(XElement.Parse(xmlConfig.OuterXml))
                Catch ex As Exception
                    ' A parse failure is logged and shown as an alert. formConfig stays Nothing,
                    ' so the page falls to the default sort choice below.
                    Monitoring.Events.Raise(Monitoring.EventTypes.Error, "ConfigDataSources.CarregarItem - Formulario", ex.ToString(), Monitoring.EventCodes.UnknownError, Nothing)

                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "alertaErro",
                                                            "alert('" + HttpUtility.JavaScriptStringEncode(String.Format(DrataVia.SelbeRa.Management.MngGlossary.GetText("notpossiblereadformds"), nomeDataSource)) + "');", True)

                End Try
            End If
        End If

        If formConfig IsNot Nothing Then

            ' The rest of the restore runs only if the saved alias is still among the listed
            ' forms.
            If ddlForms.Items.FindByValue(formConfig.FormAlias) IsNot Nothing Then
                ' The form list is locked while editing, because the entry is tied to its form.
                ddlForms.Enabled = False
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(formConfig.FormAlias).Selected = True

                ' CarregarCampos clears and refills the field and sort lists, so it must run
                ' before the saved fields and sort field are selected.
                CarregarCampos()

                If Not String.IsNullOrWhiteSpace(formConfig.FormFields) Then

                    ' FormFields is stored comma-joined by btnOKForm_Click. For example, "Nome,
                    ' Idade" is split and trimmed to "Nome" and "Idade".
                    Dim fields = formConfig.FormFields.Split(","c)
                    If (fields.Count > 0) Then
                        dataFieldsForms.SelectedValues = fields.Select(Function(f) f.Trim())
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(formConfig.FormFieldSort) AndAlso ddlOrderByFieldForms.Items.FindByValue(formConfig.FormFieldSort) IsNot Nothing Then
                    ddlOrderByFieldForms.Items.FindByValue(formConfig.FormFieldSort).Selected = True
                End If

                rdbOrderByFieldsForms.ClearSelection()
                rdbOrderByFieldsForms.SelectedValue = formConfig.SortAscending
            End If
        Else
            ' With no saved config, the sort list defaults to a column whose text is
            ' CodigoAutomatico, compared without regard to case. If no such column is listed,
            ' nothing is selected.
            For i = 0 To ddlOrderByFieldForms.Items.Count - 1
                If ddlOrderByFieldForms.Items(i).Text.Equals("CodigoAutomatico", StringComparison.InvariantCultureIgnoreCase) Then
                    ddlOrderByFieldForms.Items(i).Selected = True
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Empties the field checklist and the sort dropdown and hides divFields, then refills them
    ''' with the selected form's columns. Both controls get the same sorted names. With the
    ''' placeholder selected, both stay empty.
    ''' </summary>
    Private Sub CarregarCampos()
        ddlOrderByFieldForms.Items.Clear()
        dataFieldsForms.ListItems = New List(Of ListItem)()
        dataFieldsForms.AutoPostBack = False
        divFields.Visible = False

        Dim list As New List(Of String)

        If ddlForms.SelectedIndex <> 0 Then
            ' GerarScriptListarColunas builds the command text from the form alias and the
            ' provider type. The first column of each returned row is read as a column name.
            Dim tableName As String = DataSourceFormConfig.GerarScriptListarColunas(ddlForms.SelectedValue, DataTools.GetProviderType)
            Dim c As String = SelbeRa.Structs.Constantes.GetConnectionAlias()
            Dim dt As DataTable = DAContext.ExecuteDataTable(c, New DACommand(tableName), "")

            If dt IsNot Nothing Then
                For i = 0 To dt.Rows.Count - 1
                    list.Add(dt.Rows(i)(0).ToString())
                Next
            End If

            If list.Any Then
                list = list.OrderBy(Function(x) x).ToList()

                ' The field section is shown only when at least one column came back.
                divFields.Visible = True
            End If
        End If

        dataFieldsForms.ListItems = list.Select(Function(f) New ListItem(f.Trim(), f.Trim())).ToArray()

        ddlOrderByFieldForms.DataSource = list
        ddlOrderByFieldForms.DataBind()
    End Sub

    ''' <summary>
    ''' Rejects the save unless a form and at least one field are chosen. It then removes any entry
    ''' with the same name and appends the rebuilt one, so saving an edit replaces it rather than
    ''' duplicating it.
    ''' </summary>
    Protected Sub btnOKForm_Click(sender As Object, e As System.EventArgs)

        If ddlForms.SelectedIndex = 0 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alerta",
                                                    String.Format("alert('{0}');", DrataVia.SelbeRa.Management.MngGlossary.GetText("selectformdatasource")), True)
            Exit Sub
        End If

        If dataFieldsForms.SelectedValues.Count() = 0 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "alerta",
                                                    String.Format("alert('{0}');", DrataVia.SelbeRa.Management.MngGlossary.GetText("selecttextvalue")), True)
            Exit Sub
        End If

        Dim xmlDoc As XmlDocument = GetXML(True)

        If xmlDoc.Item("DATASOURCES") Is Nothing Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Mensagem", "alert('" & DrataVia.SelbeRa.Management.MngGlossary.GetText("E37") & "');", True)
        End If

        ' When hidFormDataSourceName is empty, XPathLiteral gives '' and only an entry with an
        ' empty NAME would match.
        Dim existingSetting = xmlDoc.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='FORMULARIO' and @NAME={0}]", XPathLiteral(hidFormDataSourceName.Value)))

        If existingSetting IsNot Nothing Then
            existingSetting.ParentNode.RemoveChild(existingSetting)
        End If

        Dim formConfig As New DataSourceFormConfig()

        If Not String.IsNullOrWhiteSpace(hidFormDataSourceName.Value) Then
            formConfig.DataSourceName = hidFormDataSourceName.Value
        Else
            ' A new entry is named from the alias and the number of DATASOURCE children counted
            ' after the removal above. For example, alias "ped" with three existing entries gives
            ' "ped (3)".
            formConfig.DataSourceName = String.Format("{0} ({1})", ddlForms.SelectedValue, xmlDoc("DATASOURCES").ChildNodes.Count)
        End If

        formConfig.FormAlias = ddlForms.SelectedValue
        formConfig.FormFields = String.Join(",", dataFieldsForms.SelectedValues)
        formConfig.FormFieldSort = ddlOrderByFieldForms.SelectedValue
        formConfig.SortAscending = rdbOrderByFieldsForms.SelectedValue

        ' GerarXml returns a LINQ XElement. It is reparsed into an XmlDocument so ImportNode can
        ' move it into xmlDoc, because the two XML APIs cannot share nodes directly.
        Dim formToadd As XElement = DataSourceFormConfig.GerarXml(formConfig)

        If formToadd IsNot Nothing Then
            Dim xmlToAdd As New XmlDocument()

            ' The resolver is cleared only when that setting is on, so external references are not
            ' resolved while the generated XML is parsed.
            If Settings.GetSetting(Of Boolean)("Lorvavex.Security.PreventXXEReferences", False) Then
                xmlToAdd.XmlResolver = Nothing
            End If

            xmlToAdd.LoadXml(formToadd.ToString())
            xmlDoc("DATASOURCES").AppendChild(xmlDoc.ImportNode(xmlToAdd.FirstChild, True))
        End If

        xmlDoc.Save(GetXMLPath(True))

        ' GerarScript runs only after the XML file has been saved, and it gets the same config
        ' that was written.
        DataSourceFormConfig.GerarScript(formConfig)

        Me.CloseAndRebind()
    End Sub

    Protected Sub btnCancelForm_Click(sender As Object, e As EventArgs)
        ' An empty stored name means a new entry, so the page returns to the insert panel on the
        ' server side. An edit is closed by the client-side CancelEdit script instead.
        If String.IsNullOrWhiteSpace(hidFormDataSourceName.Value) Then
            pnlForm.Visible = False
            pnlInsert.Visible = True
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
        End If
    End Sub
#End Region
#Region "REST"
    ''' <summary>
    ''' The method comes from the dropdown. When the dropdown value is blank, the free-text box
    ''' supplies it.
    ''' </summary>
    Public Property RequestMethod As String
        Get
            Dim result As String = ddlMethod.SelectedValue

            If String.IsNullOrWhiteSpace(result) Then
                result = txtMethod.Text
            End If

            Return result
        End Get
        Set(value As String)
            ' A blank value selects the first entry. For any other value, if the dropdown does not
            ' end up on it, the dropdown is set to its empty entry and the value goes into the
            ' text box instead.
            If String.IsNullOrWhiteSpace(value) Then
                ddlMethod.SelectedIndex = 0
            Else
                ddlMethod.SelectedValue = value

                If ddlMethod.SelectedValue <> value Then
                    ddlMethod.SelectedValue = String.Empty
                    txtMethod.Text = value
                End If
            End If
        End Set
    End Property

    ' Tipo da requisição
    Public Property RequestContentType As String
        Get
            ' Same dropdown-then-text-box rule as RequestMethod, for the request content type.
            Dim result As String = ddlRequestContentType.SelectedValue

            If String.IsNullOrWhiteSpace(result) Then
                result = txtRequestContentType.Text
            End If

            Return result
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                ddlRequestContentType.SelectedIndex = 0
            Else
                ddlRequestContentType.SelectedValue = value

                If ddlRequestContentType.SelectedValue <> value Then
                    ddlRequestContentType.SelectedValue = String.Empty
                    txtRequestContentType.Text = value
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Set by Test_Click to show whether the last test succeeded with data; it is read when
    ''' hdApiResult is set.
    ''' </summary>
    Private Property Tested As Boolean
        Get
            Return _Tested
        End Get
        Set(value As Boolean)
            _Tested = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the test result or from a loaded config, and copied into every RestApi that
    ''' Configuration builds.
    ''' </summary>
    Private Property AttachmentFormat As String
        Get
            Return _AttachmentFormat
        End Get
        Set(value As String)
            _AttachmentFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The getter builds a new RestApi from the current controls each time it is read, so Id is
    ''' always 0 and the name is also used as the attachment alias.
    ''' </summary>
    Private Property Configuration As RestApi
        Get
            Dim result As DrataVia.Objects.RestApi = New DrataVia.Objects.RestApi() With {.Id = 0,
                                                                                               .Name = txtName.Text,
                                                                                               .Url = txtUrlRest.Text,
                                                                                               .Method = RequestMethod,
                                                                                               .ContentType = RequestContentType,
                                                                                               .Parameters = GetRestAPIParams(),
                                                                                               .Content = txtContent.Text,
                                                                                               .Headers = restHeaders.Items,
                                                                                               .Accept = ddlResultType.SelectedValue,
                                                                                               .DesiredAttachmentAlias = txtName.Text,
                                                                                               .AttachmentFormat = AttachmentFormat,
                                                                                               .Authentication = CStr(GetAuthInfo())
                                                                                              }
            ' A certificate is attached only for the "CER|" authentication prefix that GetAuthInfo
            ' produces.
            If result.Authentication.StartsWith("CER|") Then
                result.Certificate = ddlCertificates.SelectedValue
            End If

            ' serviceOutputs is passed the built object before it is returned.
            serviceOutputs.ReadConfig(result)

            Return result
        End Get
        Set(value As DrataVia.Objects.RestApi)
            ' A Nothing value is replaced by an empty RestApi so every control below is reset
            ' rather than left with old values.
            Dim cfg As DrataVia.Objects.RestApi = If(value, New DrataVia.Objects.RestApi() With {.Id = 0})

            txtName.Text = If(cfg.Name, String.Empty)
            txtUrlRest.Text = If(cfg.Url, String.Empty)
            Me.RequestMethod = cfg.Method
            Me.RequestContentType = cfg.ContentType
            SetRestAPIParams(cfg.Parameters)
            txtContent.Text = If(cfg.Content, String.Empty)
            restHeaders.Items = cfg.Headers
            ddlResultType.SelectedValue = If(cfg.Accept, String.Empty)
            AttachmentFormat = If(cfg.AttachmentFormat, String.Empty)
            SetAuthInfo(cfg.Authentication)

            ' serviceOutputs receives value as passed, not the substituted cfg.
            serviceOutputs.LoadConfig(value)
        End Set
    End Property

    ''' <summary>
    ''' Encodes the authentication choice by its radio index. Index 0, or no selection (-1), gives
    ''' an empty string; 2 gives "WIN|"; 3 gives "CER|". Any other index gives "FRM|user|password";
    ''' for example, user "ana" and password "x" give "FRM|ana|x".
    ''' </summary>
    Private Function GetAuthInfo()
        If rblAuthType.SelectedIndex < 1 Then
            Return String.Empty

        ElseIf rblAuthType.SelectedIndex = 2 Then
            Return "WIN|"

        ElseIf rblAuthType.SelectedIndex = 3 Then
            Return "CER|"

        Else
            Return String.Format("FRM|{0}|{1}", txtAuthUser.Text, txtAuthPWD.Text)

        End If
    End Function

    ''' <summary>
    ''' Reverses GetAuthInfo. It selects the matching radio index, shows the credentials panel only
    ''' for the FRM form and the certificate panel only for CER.
    ''' </summary>
    Private Sub SetAuthInfo(authCfg As String)
        If String.IsNullOrWhiteSpace(authCfg) Then
            rblAuthType.SelectedIndex = 0
            pnlAuth.Visible = False
            pnlCertificate.Visible = False

        ElseIf authCfg.StartsWith("WIN|") Then
            rblAuthType.SelectedIndex = 2
            pnlAuth.Visible = False
            pnlCertificate.Visible = False

        ElseIf authCfg.StartsWith("CER|") Then
            rblAuthType.SelectedIndex = 3
            pnlAuth.Visible = False
            pnlCertificate.Visible = True

            ' The certificate list is loaded only when certificate authentication is being shown.
            LoadCertificates()

        Else
            ' For "FRM|ana|x" the split gives "FRM", "ana" and "x", so parts(1) is the user and
            ' parts(2) the password.
            Dim parts = authCfg.Split(CChar("|"))

            rblAuthType.SelectedIndex = 1
            pnlAuth.Visible = True
            pnlCertificate.Visible = False

            txtAuthUser.Text = parts(1)
            txtAuthPWD.Text = parts(2)

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Switches from the insert panel to a blank REST editor, with the output parameters hidden
    ''' until a test succeeds.
    ''' </summary>
    Protected Sub btnInserirRest_Click(sender As Object, e As System.EventArgs) Handles btnInserirRest.Click
        pnlInsert.Visible = False
        pnlRest.Visible = True
        txtUrlRest.Text = String.Empty
        ParametrosSaidaRest.Visible = False
    End Sub

    Protected Sub btnCancelRest_Click(sender As Object, e As System.EventArgs) Handles btnCancelRest.Click
        ' An empty name is treated as a new entry, so the page returns to the insert panel.
        ' Otherwise the client-side CancelEdit script closes the edit.
        If txtName.Text.Equals(String.Empty) Then
            pnlInsert.Visible = True
            pnlRest.Visible = False
            ParametrosSaidaRest.Visible = False
        Else
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Close", "CancelEdit();", True)
        End If
    End Sub


    Protected Sub MethodValidation_ServerValidate(source As Object, args As ServerValidateEventArgs)
        ' Valid when either the method dropdown or its free-text box gives a method.
        args.IsValid = Not String.IsNullOrWhiteSpace(Me.RequestMethod)
    End Sub

    Protected Sub ReqTypeValidation_ServerValidate(source As Object, args As ServerValidateEventArgs)
        ' A content type is required only when there is body text. For example, an empty body
        ' passes even with no content type.
        args.IsValid = (Not String.IsNullOrWhiteSpace(Me.RequestContentType)) OrElse (String.IsNullOrWhiteSpace(txtContent.Text))
    End Sub

    ''' <summary>
    ''' Runs the current configuration once. A failed status, an empty result for the chosen result
    ''' type, or an exception each adds an invalid CustomValidator carrying the message and leaves
    ''' Tested false.
    ''' </summary>
    Protected Sub Test_Click(sender As Object, e As System.EventArgs)
        Page.Validate()

        If Page.IsValid Then
            Dim cfg = Me.Configuration

            Try
                Dim resp = Execute(cfg, Nothing)
                ' Collects each row's test text, in row order. When the repeater has no rows, the
                ' bounds 0 To -1 give an empty array.
                Dim dynamicValues(0 To rptItems.Items.Count - 1) As Object
                Dim value As String

                If rptItems.Items.Count > 0 Then
                    For i As Integer = 0 To rptItems.Items.Count - 1
                        Dim context = CType(rptItems.Items(i).FindControl("txtKey"), TextBox).Text
                        Dim valueSet As String = CType(rptItems.Items(i).FindControl("txtTest"), TextBox).Text

                        dynamicValues(i) = valueSet
                    Next
                End If

                If Not resp.IsSuccessStatusCode Then
                    Dim cv As CustomValidator
                    cv = New CustomValidator()
                    cv.IsValid = False
                    ' With Display None the validator draws nothing inline; its ErrorMessage
                    ' reaches the user only through the page's validator collection.
                    cv.Display = ValidatorDisplay.None
                    cv.Text = ""
                    cv.ErrorMessage = $"O teste deve ter sucesso, mas retornou o HTTP STATUS {resp.HttpStatusCode} {vbCrLf} {If(resp.Result, String.Empty)}"
                    Me.Page.Validators.Add(cv)
                    Me.Tested = False
                Else
                    Me.Tested = True

                    ' The response text is kept only when a result type (Accept) is chosen.
                    If Not String.IsNullOrWhiteSpace(cfg.Accept) Then
                        value = resp.Result

                        ' The session key matches the value later put in hdApiResult, so the two
                        ' refer to the same stored output.
                        Session("RESTAPIOUTPUT") = If(value, String.Empty)

                        SetAttachmentConfiguration(cfg, value)
                        ' The format found for the response is copied back so later reads of
                        ' Configuration include it.
                        AttachmentFormat = cfg.AttachmentFormat

                        If String.IsNullOrWhiteSpace(value) Then
                            Dim cv As CustomValidator
                            cv = New CustomValidator()
                            cv.IsValid = False
                            cv.Display = ValidatorDisplay.None
                            cv.Text = ""
                            cv.ErrorMessage = "Este request não retornou dados no formato informado no campo Tipo de Resultado"
                            Me.Page.Validators.Add(cv)
                            Me.Tested = False
                        End If
                    End If
                    ' ListResultOnScreen decides whether the output parameter section is shown,
                    ' and it is given the OK button and labels for the result.
                    ParametrosSaidaRest.Visible = ListResultOnScreen(resp.Result, btnOKRest, lblFormatRest, cfg, lblCamposRest)

                End If
            Catch ex As Exception
                Dim cv As CustomValidator
                cv = New CustomValidator()
                cv.IsValid = False
                cv.Display = ValidatorDisplay.None
                cv.Text = ""
                cv.ErrorMessage = $"Ocorreu o seguinte erro durante o teste: {vbCrLf}{ex.Message}"
                Me.Page.Validators.Add(cv)
                Me.Tested = False
            End Try
        End If

        ' Configuration is rebuilt from the controls here. The key is exposed only when the test
        ' passed and a result type is set; otherwise the hidden field is cleared.
        hdApiResult.Value = If(Me.Tested AndAlso Not String.IsNullOrWhiteSpace(Configuration.Accept),
                               "RESTAPIOUTPUT", String.Empty)
    End Sub

    ''' <summary>
    ''' The dialog closes only when the save succeeds; on failure the editor stays open.
    ''' </summary>
    Protected Sub Ok_Click(sender As Object, e As EventArgs)
        If SaveRestData() Then
            hdApiResult.Value = String.Empty
            CloseAndRebind()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the REST entry named strNomeMethodEdit with one built from the editor and saves the
    ''' file. It returns False when the root is missing or any step throws; errors are logged.
    ''' </summary>
    Private Function SaveRestData() As Boolean
        Try
            Dim xmlDoc As XmlDocument
            Dim restNodeRoot As XmlElement
            Dim rptNode As XmlElement

            xmlDoc = GetXML(True)

            If xmlDoc.Item("DATASOURCES") Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Mensagem", "alert('" & DrataVia.SelbeRa.Management.MngGlossary.GetText("E37") & "');", True)
                Return False
            End If

            If xmlDoc.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='REST'and @NAME={0}]", XPathLiteral(strNomeMethodEdit))) IsNot Nothing Then
                restNodeRoot = CType(xmlDoc.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='REST'and @NAME={0}]", XPathLiteral(strNomeMethodEdit))), System.Xml.XmlElement)
                restNodeRoot.ParentNode.RemoveChild(restNodeRoot)
            End If

            ' For two rows with default "1", test "2", context "X" and default "a", test "b",
            ' context "Y", value ends as "1þ2þX;aþbþY".
            Dim value As String = String.Empty
            Dim rows As Int16

            If rptItems.Items.Count > 0 Then
                For rows = 0 To rptItems.Items.Count - 1
                    Dim context = CType(rptItems.Items(rows).FindControl("txtKey"), TextBox).Text
                    ' Each row adds its default value, test value and context joined by "þ", and
                    ' rows are separated by ";", as the readers of PARAMETERS split them. The key
                    ' is not written into this attribute.
                    If rows > 0 Then value += ";"
                    value += CType(rptItems.Items(rows).FindControl("txtValue"), TextBox).Text & "þ" &
                        CType(rptItems.Items(rows).FindControl("txtTest"), TextBox).Text & "þ" &
                        CType(rptItems.Items(rows).FindControl("lstContext"), DropDownList).SelectedValue

                Next
            End If

            ' The new entry keeps TYPE and NAME as attributes, with the parameter string, and
            ' carries the return values and the REST config as inner XML of the RETURNVALUES and
            ' CONFIG children.
            restNodeRoot = xmlDoc.CreateElement("DATASOURCE")
            restNodeRoot.Attributes.Append(xmlDoc.CreateAttribute("TYPE")).Value = "REST"
            restNodeRoot.Attributes.Append(xmlDoc.CreateAttribute("NAME")).Value = String.Format("{0}", txtName.Text)
            restNodeRoot.Attributes.Append(xmlDoc.CreateAttribute("PARAMETERS")).Value = value
            rptNode = xmlDoc.CreateElement("RETURNVALUES")
            rptNode.InnerXml = WebRetValues
            Dim configNode = xmlDoc.CreateElement("CONFIG")
            configNode.InnerXml = RestConfig

            restNodeRoot.AppendChild(rptNode)
            restNodeRoot.AppendChild(configNode)

            ' The entry is appended at the end, so an edited entry moves after the others.
            xmlDoc("DATASOURCES").AppendChild(restNodeRoot)

            xmlDoc.Save(GetXMLPath(True))

            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.ConfigDataSources.SalvaDadosProcedure", ex.ToString(), Monitoring.EventCodes.UnknownError, Nothing)
            Return False
        End Try
    End Function

    ' Dados de cada Item do Repeater (Parametro a Parametro)
    Private Function GetRestAPIParams() As List(Of RestApi.ParamInfo)
        ' Reads every data row back from the repeater. Header rows are skipped by the item-type
        ' test, so the list holds one ParamInfo per visible parameter row.
        Dim result As New List(Of RestApi.ParamInfo)()

        For Each item As RepeaterItem In rptItems.Items
            If item.ItemType = ListItemType.Item OrElse item.ItemType = ListItemType.AlternatingItem Then
                result.Add(New RestApi.ParamInfo() With {
                           .Key = ReadText(item, "txtKey"),
                           .Value = ReadText(item, "txtValue"),
                           .Context = ReadText(item, "lstContext"),
                           .TestValue = ReadText(item, "txtTest")
                })
            End If
        Next

        Return result
    End Function

    Private Sub SetRestAPIParams(value As IList(Of DrataVia.Objects.RestApi.ParamInfo))
        ' Rebinding recreates the rows, which is why callers first read the typed values with
        ' GetRestAPIParams.
        rptItems.DataSource = value
        rptItems.DataBind()
    End Sub

    ''' <summary>
    ''' A "remove" command (any letter case) rebinds the rows without the clicked one, using its
    ''' ItemIndex. The index is checked against the count first.
    ''' </summary>
    Private Sub rptItems_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptItems.ItemCommand
        If "remove".Equals(e.CommandName, StringComparison.OrdinalIgnoreCase) Then
            Dim uniqueId = e.CommandArgument

            ' O parametro removido só é permanentemente removido quando houver algum postback, então, podemos remove-lo aqui agora, pois, do contrário ele será apresentado na última posição, como se o que foi removido possuísse valores preenchidos
            Dim value = GetRestAPIParams()
            Dim selectedIndex As Integer = e.Item.ItemIndex

            If value.Count > selectedIndex Then
                value.RemoveAt(e.Item.ItemIndex)
            End If

            SetRestAPIParams(value)
            ' Changing parameters clears hdApiResult, so a stored test result is no longer
            ' exposed.
            hdApiResult.Value = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' The header gets its column captions. Each data row's context dropdown is filled from
    ''' Contextos, with keys as text and mapped values as values, and the row's saved context is
    ''' selected when present.
    ''' </summary>
    Protected Sub rptItems_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptItems.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("litParameter"), Label).Text = strParametros
            CType(e.Item.FindControl("litValue"), Label).Text = strDefault
            CType(e.Item.FindControl("litContext"), Label).Text = strContexto
            CType(e.Item.FindControl("litTestValue"), Label).Text = strTeste
        Else
            If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

                Dim data = CType(e.Item.DataItem, DrataVia.Objects.RestApi.ParamInfo)
                Dim text As String
                Dim cbox As DropDownList
                Dim actualValue As String

                ' ConfigContexts is called once per data row, before Contextos is read.
                ConfigContexts()

                actualValue = data.Context

                cbox = CType(e.Item.FindControl("lstContext"), DropDownList)

                If cbox IsNot Nothing Then

                    For Each key In Contextos.Keys
                        text = key

                        cbox.Items.Add(New ListItem(text, Contextos(text)))

                    Next


                    If cbox.Items.FindByValue(actualValue) IsNot Nothing Then
                        cbox.Items.FindByValue(actualValue).Selected = True
                    End If

                    cbox.DataBind()

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one empty parameter row. The existing rows are read first so their typed values
    ''' survive the rebind.
    ''' </summary>
    Protected Sub Add_Click(sender As Object, e As EventArgs)
        Const dfValueConstant As String = ""
        Dim value = New RestApi.ParamInfo() With {
                        .Key = dfValueConstant,
                        .Value = dfValueConstant,
                        .TestValue = dfValueConstant,
                        .Context = dfValueConstant
                    }

        Dim values = GetRestAPIParams()

        values.Add(value)
        SetRestAPIParams(values)
        hdApiResult.Value = String.Empty
    End Sub

    ''' <summary>
    ''' Works for both text boxes and dropdowns because both implement ITextControl; for a
    ''' DropDownList, Text is its selected value. A missing control yields an empty string.
    ''' </summary>
    Private Function ReadText(item As RepeaterItem, name As String) As String
        Dim result As String = String.Empty
        Dim ctrl As ITextControl = TryCast(item.FindControl(name), ITextControl)

        If ctrl IsNot Nothing Then
            result = If(ctrl.Text, String.Empty)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Without a context the row's test value is used, and with one its default value; either is
    ''' then resolved by TrataCamposDinamicos.
    ''' </summary>
    Private Function ReadValue(item As RestApi.ParamInfo, context As ItemParametro) As String
        Return ReadValue(If(context Is Nothing, item.TestValue, item.Value), context)
    End Function

    Private Function ReadValue(value As String, context As ItemParametro) As String
        Return DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(value, context)
    End Function

    ''' <summary>
    ''' Quotes a string as an XPath literal. "ab" becomes 'ab', and a'b becomes "a'b". When both
    ''' quote kinds appear, as in x'y"z, the value becomes concat('x', "'", 'y"z').
    ''' </summary>
    Friend Shared Function XPathLiteral(value As String) As String
        If value Is Nothing Then Return "''"
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "', ""'"", '") & "')"
    End Function
End Class
End Namespace
