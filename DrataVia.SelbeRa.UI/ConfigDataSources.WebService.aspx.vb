' Backs the web-service source editor: it lists the methods of a service at a URL, binds the
' chosen method's parameters to a grid with context choices, runs a test call, and turns the
' result description into field rows and RETURNVALUE definitions. ListWebMethods and
' TestWebService each build the service field from the authentication option chosen in
' rdlTipoAutenticacao, and btnTestWeb_Click passes that field and the test result to
' ListResultOnScreen. ConfigContexts, AddContextValue and AddToContext fill the Contextos
' dictionary, which lstParamWeb_ItemDataBound reads, so it must be filled before the grid binds or
' the context lists come out empty. The ViewState strings WebParams and WebRetValues carry the
' parameter signature in and the result definition out across postbacks.
Imports wffms = DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.Engine.WFWorkflow
Imports DrataVia.SelbeRa.EnumsForms
Imports System
Imports System.Web.SessionState
Imports DrataVia.SelbeRa.Management.WFWorkflow
Imports System.Web.UI.WebControls

Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits System.Web.UI.Page

#Region "Controls"
#End Region

    ''' <summary>
    ''' Header rows get the localized captions that TrataRegionalization stored; each data row gets
    ''' the parameter name, a þ-separated details string and a context dropdown.
    ''' </summary>
    Protected Sub lstParamWeb_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles lstParamWeb.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            ' FindControl results are used without a check here, so the header template must
            ' contain all four labels or this throws.
            CType(e.Item.FindControl("lblParametros"), System.Web.UI.WebControls.Label).Text = strParametros
            CType(e.Item.FindControl("lblParDefValue"), System.Web.UI.WebControls.Label).Text = strDefault
            CType(e.Item.FindControl("lblContexto"), System.Web.UI.WebControls.Label).Text = strContexto
            CType(e.Item.FindControl("lblTeste"), System.Web.UI.WebControls.Label).Text = strTeste
        End If
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim TextBox1 As System.Web.UI.WebControls.TextBox = CType(e.Item.FindControl("txtParName"), System.Web.UI.WebControls.TextBox)
            ' The name box becomes editable only when the fourth authentication option is
            ' selected; otherwise it keeps its markup setting.
            If rdlTipoAutenticacao.SelectedIndex = 3 Then TextBox1.ReadOnly = False
            If Not TextBox1 Is Nothing Then
                TextBox1.Text = e.Item.DataItem("Parameter_name")
            End If
            Dim Label1 As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lblpardets"), System.Web.UI.WebControls.Label)
            If Not Label1 Is Nothing Then
                ' The details string is "name þ type þ length þ", for example "idþInt32þ4þ";
                ' btnTestWeb_Click splits it on þ and takes element 1 as the type.
                Label1.Text = e.Item.DataItem("Parameter_name") & "þ" & e.Item.DataItem("Type") & "þ" & e.Item.DataItem("Length") & "þ"
            End If
            Dim cbx As System.Web.UI.WebControls.DropDownList = CType(e.Item.FindControl("lstContext"), System.Web.UI.WebControls.DropDownList)
            If Not cbx Is Nothing Then
                ' Each Contextos key becomes the option text and its path the option value, so the
                ' chosen value is a placeholder such as "##GUID##".
                For Each k As String In Contextos.Keys
                    cbx.Items.Add(New ListItem(k, Contextos(k)))
                Next

                ' The empty-valued entry, added by ConfigContexts under the T21 caption, is
                ' preselected so a parameter starts with no context.
                If Not cbx.Items.FindByValue("") Is Nothing Then
                    cbx.Items.FindByValue("").Selected = True
                End If
            End If


        End If
    End Sub


    Protected Sub btnTestWeb_Click(sender As Object, e As System.EventArgs) Handles btnTestWeb.Click
        Dim lblParamInfo As System.Web.UI.WebControls.Label, j As Int16
        ' The array has one slot per grid row; with zero rows the upper bound is -1 and the array
        ' is empty.
        Dim ParamList(lstParamWeb.Items.Count - 1) As Object
        Dim Res As String
        If lstParamWeb.Items.Count > 0 Then
            ' Slot j follows row order, and TestWebService pairs these slots with the WebParams
            ' entries by the same index.
            For j = 0 To CType(lstParamWeb.Items.Count - 1, Int16)
                lblParamInfo = CType(lstParamWeb.Items(j).FindControl("lblpardets"), System.Web.UI.WebControls.Label)
                Dim ParameterInfo As String, ParameterType As String
                ParameterInfo = lblParamInfo.Text
                Dim q = ParameterInfo.Split("þ"c)
                ParameterType = q(1)
                ParamList(j) = FormsControl.GetValueAsObject(CType(lstParamWeb.Items(j).FindControl("txtpartstvalue"), System.Web.UI.WebControls.TextBox).Text, ParameterType)
            Next
        End If
        ' TestWebService returns Nothing on any failure or array parameter, which makes
        ' ListResultOnScreen return False and hide the output panel.
        Res = TestWebService(ParamList)
        ParametrosSaidaWeb.Visible = ListResultOnScreen(service, Res, ParamList, btnOkWeb, lstMethodsWeb, lblCamposWeb, lblFormatWeb)
        ' Index 0 is the T140 placeholder that ListWebMethods inserts, so the test button stays
        ' only while a real method is selected.
        btnTestWeb.Visible = lstMethodsWeb.SelectedIndex > 0
        parametrosWeb1.Visible = lstParamWeb.Items.Count > 0
    End Sub


    ''' <summary>
    ''' The result XML's root holds the kind (NORETURN, LIST, OBJECT or VALUE) in its first child
    ''' and the field structure in its second; each field becomes an HTML row in lblCampos and a
    ''' RETURNVALUE element in lblResultFormat, owned by the selected method. Nothing returns False
    ''' and leaves the labels as they were; any other string returns True.
    ''' </summary>
    Private Function ListResultOnScreen(wsService As Library.WebServices, wsResult As String, wsParametros() As Object, btnOK As System.Web.UI.WebControls.Button, lstMethods As System.Web.UI.WebControls.DropDownList, lblCampos As System.Web.UI.WebControls.Label, lblResultFormat As System.Web.UI.WebControls.Label) As Boolean
        Dim Res As Boolean = False

        ' A non-blank result must be well-formed XML; LoadXml throws otherwise, and nothing in
        ' this method catches it.
        If wsResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(wsResult) Then
            Dim xmlResult = New System.Xml.XmlDocument
            xmlResult.LoadXml(wsResult)

            Dim xField, x As System.Xml.XmlNode

            ' xField is the second child of the document's first node, where the field structure
            ' lives.
            xField = xmlResult.FirstChild.ChildNodes(1)
            lblCampos.Text = String.Empty
            lblResultFormat.Text = String.Empty


            ' Example: kind NORETURN yields one row "NORETURN" and <RETURNVALUE NAME="NORETURN"
            ' OWNER="method"/>.
            If xmlResult.FirstChild.ChildNodes(0).InnerText = "NORETURN" Then
                lblCampos.Text = "<tr><td>NORETURN</td></tr>"
                lblResultFormat.Text = String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", "NORETURN", lstMethods.SelectedItem.ToString)

            ElseIf xmlResult.FirstChild.ChildNodes(0).InnerText = "LIST" Then
                ' Field names come from the children of the first entry under xField, so the first
                ' list item acts as the template; an entry with Id and Nome children gives the
                ' fields Id and Nome.
                For Each x In xField.ChildNodes(0).ChildNodes
                    lblCampos.Text &= String.Format("<tr><td>{0}</td></tr>", System.Web.HttpUtility.HtmlEncode(x.Name))
                    lblResultFormat.Text &= String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", x.Name, lstMethods.SelectedItem.ToString)
                Next

            ElseIf xmlResult.FirstChild.ChildNodes(0).InnerText = "OBJECT" Then
                Dim objTypeName As String

                ' This XPath is evaluated from the document, so it matches only a root element
                ' named RETURNINFO with a DEFINITION child.
                If Not xmlResult.SelectSingleNode("RETURNINFO/DEFINITION") Is Nothing Then

                    For Each x In xField.ChildNodes
                        ' Content starting with CDATA marks a simple field; any other child is a
                        ' nested object whose fields are flattened as Type__Field, so Cliente with
                        ' Nome gives Cliente__Nome.
                        If x.InnerXml.StartsWith("<![CDATA[") Then
                            lblCampos.Text &= String.Format("<tr><td>{0}</td></tr>", System.Web.HttpUtility.HtmlEncode(x.Name))
                            lblResultFormat.Text &= String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", x.Name, lstMethods.SelectedItem.ToString)
                        Else

                            objTypeName = x.Name

                            For Each y As Object In x.ChildNodes(0).ChildNodes

                                lblCampos.Text &= String.Format("<tr><td>{0}__{1}</td></tr>", System.Web.HttpUtility.HtmlEncode(objTypeName), System.Web.HttpUtility.HtmlEncode(CStr(y.Name)))
                                ' String.Format calls ListItem.ToString, which yields the item
                                ' text, so OWNER matches the other branches.
                                lblResultFormat.Text &= String.Format("<RETURNVALUE NAME=""{0}__{1}"" OWNER=""{2}""/>", objTypeName, y.Name, lstMethods.SelectedItem)
                            Next

                        End If

                    Next


                Else
                    For Each x In xField.ChildNodes
                        lblCampos.Text &= String.Format("<tr><td>{0}</td></tr>", System.Web.HttpUtility.HtmlEncode(x.Name))
                        lblResultFormat.Text &= String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", x.Name, lstMethods.SelectedItem.ToString)
                    Next
                End If
            ElseIf xmlResult.FirstChild.ChildNodes(0).InnerText = "VALUE" Then
                ' For a single value, the returned text itself becomes the one field name.
                lblCampos.Text = String.Format("<tr><td>{0}</td></tr>", System.Web.HttpUtility.HtmlEncode(xField.InnerText))
                lblResultFormat.Text = String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", System.Web.HttpUtility.HtmlAttributeEncode(xField.InnerText), lstMethods.SelectedItem.ToString)

            End If

            ' The definition is kept in ViewState so it survives the postback of the OK step.
            WebRetValues = lblResultFormat.Text

            Res = True
            btnOK.Visible = True
        ElseIf wsResult IsNot Nothing AndAlso String.IsNullOrWhiteSpace(wsResult) Then
            lblCampos.Text = String.Format("<tr><td>{0}</td></tr>", MngGlossary.GetText("T10"))
            lblResultFormat.Text = String.Format("<RETURNVALUE NAME=""{0}"" OWNER=""{1}""/>", "String", lstMethods.SelectedItem.ToString)
            WebRetValues = lblResultFormat.Text
            Res = True
            btnOK.Visible = True
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Converts each test value to the type named in its WebParams entry and calls the selected
    ''' method with the chosen authentication. WebParams entries are ";"-separated, and each is
    ''' þ-separated with the type at position 1.
    ''' </summary>
    Private Function TestWebService(ByVal parametersWeb() As Object) As String
        Try
            Dim Resp As String
            Dim parameterList As String() = WebParams.Split(";"c)

            ' When the counts differ, the method is called with Nothing instead of parameters; for
            ' example, an unset WebParams is "-1", which splits into one entry, so an empty grid
            ' (0 values) takes the else branch.
            If parametersWeb.Length = parameterList.Length Then
                Dim objList(parameterList.Length - 1) As Object

                For i As Int32 = 0 To parameterList.Length - 1

                    ' An entry without a þ has no element 1, and the resulting exception ends in
                    ' the Catch below.
                    Dim param() As String = parameterList(i).Split("þ"c)

                    ' Array types stop the test with the E40 alert before any call is made.
                    If param(1).Contains("[]") Then
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", String.Concat("alert('", MngGlossary.GetText("E40"), "');"), True)
                        Return Nothing
                    ElseIf param(1).Contains("String") Then
                        objList(i) = parametersWeb(i)
                    ElseIf param(1).Contains("Int16") Then
                        Dim result As Int16
                        ' Numeric text that does not parse falls back to 0; Bool falls back to
                        ' False and Date to the current time.
                        If Not Int16.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CShort(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Int32") Then
                        Dim result As Int32
                        If Not Int32.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CInt(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Int64") Then
                        Dim result As Int64
                        If Not Int64.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CLng(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Bool") Then
                        Dim result As Boolean
                        If Not Boolean.TryParse(parametersWeb(i), result) Then
                            objList(i) = False
                        Else
                            objList(i) = CBool(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Date") Then
                        Dim result As Date
                        If Not System.DateTime.TryParse(parametersWeb(i), result) Then
                            objList(i) = Date.Now
                        Else
                            objList(i) = CDate(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Byte") AndAlso Not param(1).Contains("SByte") Then
                        Dim result As Byte
                        If Not Byte.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CByte(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Char") Then
                        ' Char and Single are converted without a TryParse fallback, so a
                        ' conversion failure goes to the Catch below.
                        objList(i) = CChar(parametersWeb(i))
                    ElseIf param(1).Contains("Double") Then
                        Dim result As Double
                        If Not Double.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CDbl(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Decimal") Then
                        Dim result As Decimal
                        If Not Decimal.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CDec(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Object") Then
                        objList(i) = parametersWeb(i)
                    ElseIf param(1).Contains("SByte") Then
                        Dim result As SByte
                        If Not SByte.TryParse(parametersWeb(i), result) Then
                            objList(i) = 0
                        Else
                            objList(i) = CSByte(parametersWeb(i))
                        End If
                    ElseIf param(1).Contains("Single") Then
                        objList(i) = CType(parametersWeb(i), Single)
                    End If
                Next

                ' "1" is Basic, "2" Digest, "3" WSE3 with the XML level, and any other value calls
                ' with no credentials; Digest reads the user and password boxes even though
                ' CheckAuthentication hides their panel for that value.
                If rdlTipoAutenticacao.SelectedValue = "1" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Basic, txtUserAgent.Text)
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), objList, WebServices.WebServiceAuthenticationType.Basic)
                ElseIf rdlTipoAutenticacao.SelectedValue = "2" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Digest, txtUserAgent.Text)
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), objList, WebServices.WebServiceAuthenticationType.Digest)
                ElseIf rdlTipoAutenticacao.SelectedValue = "3" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.WSE3, txtUserAgent.Text)
                    ' The XML level text is used only for WSE3; CheckAuthentication shows its
                    ' panel for the fourth item.
                    service.NivelXml = txtNivelXml.Text
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), objList, WebServices.WebServiceAuthenticationType.WSE3)
                Else
                    service = New WebServices(txtUrlWeb.Text, "")
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), objList, WebServices.WebServiceAuthenticationType.None)
                End If
            Else
                ' Same authentication branches as above, but the call gets Nothing as its
                ' parameter list.
                If rdlTipoAutenticacao.SelectedValue = "1" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Basic, txtUserAgent.Text)
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), Nothing, WebServices.WebServiceAuthenticationType.Basic)
                ElseIf rdlTipoAutenticacao.SelectedValue = "2" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Digest, txtUserAgent.Text)
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), Nothing, WebServices.WebServiceAuthenticationType.Digest)
                ElseIf rdlTipoAutenticacao.SelectedValue = "3" Then
                    service = New WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.WSE3, txtUserAgent.Text)
                    service.NivelXml = txtNivelXml.Text
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), Nothing, WebServices.WebServiceAuthenticationType.WSE3)
                Else
                    service = New WebServices(txtUrlWeb.Text, "")
                    Resp = service.GetMethodResultDefinition(lstMethodsWeb.SelectedItem.ToString(), Nothing, WebServices.WebServiceAuthenticationType.None)
                End If
            End If
            Return Resp
        Catch ex As Exception
            ' Every exception is logged and turned into Nothing, so the caller sees a failed test
            ' as having no result.
            Monitoring.Events.Raise(EventTypes.Error, "ConfigDataSources.TestWebService()", ex.ToString, EventCodes.ConfigDataSources_TestWebService, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the context choices: fixed entries first, then the aliased fields from the form's FCA
    ''' XML, then the context-manager variables; a key already present keeps its first value.
    ''' </summary>
    Private Sub ConfigContexts()
        AddToContext(MngGlossary.GetText("T21"), "")
        AddToContext("ParentGUID", "##PARENTGUID##")
        AddToContext("GUID", "##GUID##")
        AddToContext("ItemProcessID", "%%WFLParams.ItemProcesso.Id%%")

        'Carga dos valores padrões
        Dim xmlContext As New System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlElement
        ' The path depends on PortalID, AreaID and FormID from ViewState, which read as 0 if never
        ' set, and on the current user.
        Dim xmlFCAPath As String = Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.XmlFca)

        If System.IO.File.Exists(xmlFCAPath) Then
            xmlContext.Load(xmlFCAPath)
            xmlNode = xmlContext.DocumentElement
            If xmlNode.HasChildNodes Then
                'Lista os campos Combo
                For Each itmAdd In xmlNode.SelectNodes("Objetos/*[Tipo='Combo']")
                    AddContextValue(itmAdd, True)
                Next
                'Lista os campos Radio
                For Each itmAdd In xmlNode.SelectNodes("Objetos/*[Tipo='Radio']")
                    AddContextValue(itmAdd, True)
                Next
                'Lista os campos Checkbox
                For Each itmAdd In xmlNode.SelectNodes("Objetos/*[Tipo='CheckBox']")
                    AddContextValue(itmAdd, True)
                Next
                'Lista os campos TextBox
                For Each itmAdd In xmlNode.SelectNodes("Objetos/*[Tipo='TextBox']")
                    AddContextValue(itmAdd, False)
                Next
                'Lista os campos ListaAcesso
                For Each itmAdd In xmlNode.SelectNodes("Objetos/*[Tipo='ListaAcesso']")
                    AddContextValue(itmAdd, True)
                Next
            End If
            xmlNode = Nothing
        End If
        For Each ctxVar As DrataVia.Library.ContextManagement.ContextVariable In Library.ContextManagement.ContextManager.ListContextVariables(Nothing)
            ' Variables whose path contains "%#" are left out, and a name already used by an
            ' earlier entry is not overwritten.
            If Not ctxVar.Path.Contains("%#") AndAlso Not Contextos.ContainsKey(ctxVar.Name) Then
                Contextos.Add(ctxVar.Name, ctxVar.Path)
            End If
        Next

    End Sub

    ''' <summary>
    ''' A field without an alias, or with a blank one, is skipped. For element c12 with Tipo Combo
    ''' and Apelido Cidade, the key "Combo - Cidade" maps to "##c12##", and with addText "Combo -
    ''' Cidade [text]" maps to "##c12_[text]##".
    ''' </summary>
    Private Sub AddContextValue(nodeInfo As System.Xml.XmlNode, addText As Boolean)
        If Not nodeInfo("Apelido") Is Nothing AndAlso Not nodeInfo("Apelido").InnerText.Trim = "" Then
            Dim chave As String = String.Format("{0} - {1}", nodeInfo("Tipo").InnerText, nodeInfo("Apelido").InnerText)
            If Not Contextos.ContainsKey(chave) Then
                Contextos.Add(chave, String.Format("##{0}##", nodeInfo.Name))
                If addText Then Contextos.Add(String.Format("{0} - {1} [text]", nodeInfo("Tipo").InnerText, nodeInfo("Apelido").InnerText), String.Format("##{0}_[text]##", nodeInfo.Name))
            End If
        End If
    End Sub

    Private Sub AddToContext(key As String, value As String)
        ' Duplicate keys are ignored, so the first value registered wins.
        If Not Contextos.ContainsKey(key) Then Contextos.Add(key, value)
    End Sub

    ''' <summary>
    ''' Builds the service for the URL with the chosen authentication and binds its methods to the
    ''' list. It then hides the test, OK and parameter panels so results from an earlier method do
    ''' not linger; failures are logged and shown with the E38 alert.
    ''' </summary>
    Private Sub ListWebMethods()
        Try

            If rdlTipoAutenticacao.SelectedValue = "1" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Basic, txtUserAgent.Text)
            ElseIf rdlTipoAutenticacao.SelectedValue = "2" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.Digest, txtUserAgent.Text)
            ElseIf rdlTipoAutenticacao.SelectedValue = "3" Then
                service = New Library.WebServices(txtUrlWeb.Text, txtUsuario.Text.Trim, txtSenha.Text.Trim, WebServices.WebServiceAuthenticationType.WSE3, txtUserAgent.Text)
            Else
                ' Without authentication the service is built from the URL alone, with no user
                ' agent.
                service = New Library.WebServices(txtUrlWeb.Text, "")
            End If

            If Not service Is Nothing AndAlso service.Methods.Count > 0 Then
                ' The T140 placeholder goes into the service's own list at index 0 unless it is
                ' already there, which keeps the SelectedIndex > 0 test in btnTestWeb_Click
                ' meaningful.
                If Not service.Methods(0) = MngGlossary.GetText("T140") Then service.Methods.Insert(0, MngGlossary.GetText("T140"))
                lstMethodsWeb.DataSource = service.Methods.ToArray
                lstMethodsWeb.DataBind()
            Else
                ' An empty method list is reported with the T139 text instead of binding.
                Erro(MngGlossary.GetText("T139"), "")
            End If
            btnOkWeb.Visible = False
            btnTestWeb.Visible = False
            parametrosWeb1.Visible = False
            ParametrosSaidaWeb.Visible = False
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "SelbeRa.UI.ConfigDataSources.GetWebService", ex.ToString, EventCodes.ConfigDataSources_lnkListMethodsWeb_Click, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", String.Concat("alert('", MngGlossary.GetText("E38"), "');"), True)
        End Try
    End Sub

End Class
End Namespace
