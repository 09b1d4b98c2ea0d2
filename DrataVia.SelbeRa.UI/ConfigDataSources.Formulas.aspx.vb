' Collects the formula's parameters from a repeater, tests them against a web service method and
' saves them as a DATASOURCE element of subtype FORMULA in the page's XML. ReadRepeaterParams must
' run before either button handler reads the parameters. It copies the textbox and dropdown values
' into the _fParams items and writes the list back through FParams. The test button calls
' FormulaWS with the test values and enables OK. OK replaces any data source of the same name,
' saves the file and closes the editor.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Data
Imports System.Net
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpUtility
Imports System.Xml.XPath
Imports System.Linq
Imports System.Xml.Linq
Imports System.Net.Http
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DrataVia.Monitoring.Events
Imports DrataVia.Library.WebServices
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.MngGlossary
Imports DrataVia.Objects
Imports DrataVia.Globalization
Imports DrataVia.WebControls
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.UI.FormsCommonUI
Imports DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl
Imports DrataVia.SelbeRa.Toolbox.Web.UI.FormDataTypeEnum
Imports DrataVia.Monitoring
Imports DrataVia.Library


Namespace DrataVia.SelbeRa.UI

    Partial Public Class ConfigDataSources
        Inherits System.Web.UI.Page

#Region "Formulas"

        ''' <summary>
        ''' Reads the full parameter set (False), so ParamValue is refreshed as well as
        ''' ParamValueTest before the XML is written.
        ''' </summary>
        Protected Sub btnFormulaOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFormulaOK.Click
            ReadRepeaterParams(False)
            Try
                Dim xmlDoc As XmlDocument = GetXML(True)
                ' Without a DATASOURCES root nothing is saved; the user only gets the glossary
                ' message E37.
                If xmlDoc("DATASOURCES") Is Nothing Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", "alert('" & MngGlossary.GetText("E37") & "');", True)
                    Exit Sub
                End If
                Dim datasource As XmlNode
                ' Removing an existing WEBSERVICE node with the same name makes saving an edit
                ' replace it instead of adding a duplicate; the new node is appended last, so its
                ' position in the file changes.
                If xmlDoc.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE'and @NAME='{0}']", strNomeMethod)) IsNot Nothing Then
                    datasource = xmlDoc.SelectSingleNode(String.Format("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE'and @NAME='{0}']", strNomeMethod))
                    datasource.ParentNode.RemoveChild(datasource)
                End If
                Dim strParams As String = String.Empty

                If FParams IsNot Nothing Then
                    ' Monta o array de parâmetros da Fórmula.
                    For i As Integer = 0 To FParams.Count - 1 Step 1
                        ' Each parameter becomes five fields joined by þ, with the third always 0,
                        ' and parameters are joined by semicolons; e.g. A/Int/5/3 and B/String/x/y
                        ' give "AþIntþ0þ5þ3;BþStringþ0þxþy".
                        strParams += If((Not String.IsNullOrWhiteSpace(strParams)), ";", "") & String.Format("{0}þ{1}þ{2}þ{3}þ{4}", FParams.ElementAt(i).ParamName, FParams.ElementAt(i).ParamType, 0, FParams.ElementAt(i).ParamValue, FParams.ElementAt(i).ParamValueTest)
                    Next
                End If

                datasource = xmlDoc.CreateElement("DATASOURCE")
                datasource.Attributes.Append(xmlDoc.CreateAttribute("TYPE")).Value = "WEBSERVICE"
                ' With no current name, one is built from the selected method and the child count
                ' taken after the removal above; e.g. method Soma with 3 existing data sources
                ' gives "Soma (3)".
                If strNomeMethod Is Nothing OrElse String.IsNullOrWhiteSpace(strNomeMethod) Then
                    datasource.Attributes.Append(xmlDoc.CreateAttribute("NAME")).Value = String.Format("{0} ({1})", ddlFormulaMetodos.SelectedValue, xmlDoc("DATASOURCES").ChildNodes.Count)
                Else
                    datasource.Attributes.Append(xmlDoc.CreateAttribute("NAME")).Value = String.Format("{0}", strNomeMethod)
                End If

                datasource.Attributes.Append(xmlDoc.CreateAttribute("SUBTYPE")).Value = "FORMULA"
                datasource.Attributes.Append(xmlDoc.CreateAttribute("URL")).Value = UrlFormula
                datasource.Attributes.Append(xmlDoc.CreateAttribute("PARAMETERS")).Value = strParams

                ' WebRetValues is parsed as markup here, so it must be a well-formed XML fragment;
                ' otherwise the exception falls to the Catch and nothing is saved.
                Dim retValues As XmlElement = xmlDoc.CreateElement("RETURNVALUES")
                retValues.InnerXml = WebRetValues
                datasource.AppendChild(retValues)

                xmlDoc("DATASOURCES").AppendChild(datasource)
                ' The file is saved before the editor closes, so a failed save leaves the editor
                ' open.
                xmlDoc.Save(GetXMLPath(True))
                Me.CloseAndRebind()
            Catch ex As Exception
                ' Failures are only raised as a monitoring event; the user sees no message.
                Raise(EventTypes.Error, "SelbeRa.UI.ConfigDataSources.SalvaDadosProcedure", ex.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' Runs the selected method with the test values; ListResultOnScreen's return value decides
        ''' whether the output parameter panel is shown.
        ''' </summary>
        Protected Sub btnFormulaTest_Click(sender As Object, e As EventArgs) Handles btnFormulaTest.Click

            ReadRepeaterParams(True)

            ' With no parameters, Values stays Nothing and is passed to the service as such.
            Dim Values As Object() = Nothing

            If _fParams IsNot Nothing Then
                ReDim Values(_fParams.Count - 1)

            For j As Integer = 0 To _fParams.Count - 1 Step 1
                ' Each test text is converted to an object according to the parameter's declared
                ' type string.
                Values(j) = GetValueAsObject(_fParams.ElementAt(j).ParamValueTest, _fParams.ElementAt(j).ParamType)
            Next
            End If

            ' The call is made without authentication.
            Dim result As String = Me.FormulaWS.GetMethodResultDefinition(Me.ddlFormulaMetodos.SelectedValue, Values, WebServices.WebServiceAuthenticationType.None)

            ' Populo o restante da tela caso não exista erro na resposta.
            Me.ParametrosSaidaFormula1.Visible = (ListResultOnScreen(Me.FormulaWS, result, Values, Me.btnFormulaOK, Me.ddlFormulaMetodos, Me.lblCamposFormula, Me.lblFormatFormula))

            ' OK is enabled even when ListResultOnScreen reported a problem and hid the output
            ' panel.
            Me.btnFormulaOK.Enabled = True ' Habilito o botão OK

        End Sub

        ''' <summary>
        ''' With testValuesOnly True only ParamValueTest is refreshed; this method does nothing when
        ''' FParams is Nothing or empty.
        ''' </summary>
        Private Sub ReadRepeaterParams(ByVal testValuesOnly As Boolean)
            If FParams IsNot Nothing AndAlso (FParams.Count > 0) Then
                ' Repeater rows are matched to _fParams by index, so the list's order must match
                ' the bound rows.
                For i As Integer = 0 To rptFormulaParams.Items.Count - 1 Step 1
                    ' Obtém o valor teste do parâmetro.
                    _fParams.ElementAt(i).ParamValueTest = CType(rptFormulaParams.Items(i).FindControl("txtValueTest"), TextBox).Text
                    If Not testValuesOnly Then
                        Dim ddlValue As DropDownList = CType(rptFormulaParams.Items(i).FindControl("ddlValue"), DropDownList)
                        ' An empty dropdown selection means the user typed a constant; otherwise
                        ' the chosen data source column value is stored.
                        If ddlValue.SelectedValue.Equals(String.Empty) Then ' Caso esteja em branco, ou seja, o parâmetro não é valor de um Data Source,
                            _fParams.ElementAt(i).ParamValue = CType(rptFormulaParams.Items(i).FindControl("txtValue"), TextBox).Text ' Obtém o valor constante informado pelo usuário.
                        Else ' Se foi informado um Data Source, utilizo o valor da coluna do DataSource
                            _fParams.ElementAt(i).ParamValue = ddlValue.SelectedValue
                        End If
                    End If
                Next
                ' The updated list is written back through FParams so later steps see the new
                ' values.
                FParams = _fParams
            End If
        End Sub

        ''' <summary>
        ''' Only asks the client page to run CancelEdit; nothing is saved.
        ''' </summary>
        Protected Sub btnFormulaCancel_Click(sender As Object, e As System.EventArgs) Handles btnFormulaCancel.Click
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
        End Sub

        ''' <summary>
        ''' Builds an alert of the form "id!" with the description on a second line when one is
        ''' given.
        ''' </summary>
        Private Sub Erro(ByVal MensagemId As String, Optional ByVal Descricao As String = "")
            Dim Erro1 As String = "alert('" & MensagemId & "!"
            If Descricao <> "" Then
                Erro1 += "\n" & Descricao
            End If
            Erro1 += "');"
            ' Scripts registered under the same type and key are kept once per request, so only
            ' the first ErrorMsg alert is shown.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ErrorMsg", Erro1, True)
        End Sub

        ''' <summary>
        ''' Refreshes regionalization first, then fills lblCampos from RecuperaCampos using the
        ''' RETURNVALUE table kept in dttReturnValues.
        ''' </summary>
        Private Sub PopulaCampos(ByVal DataSourceName As String, ByVal TypeSourceName As String)
            Try
                ' Atualiza os dados relativo a Regionalization
                TrataRegionalization()

                Dim dtsXml As DataSet = Me.GetXMLDataSet()

                If dtsXml.Tables.Count > 0 Then
                    'Separa a Tabela RETURNVALUES
                    For dttCounter As Integer = 0 To dtsXml.Tables.Count - 1 Step 1
                        ' Stops at the first RETURNVALUE table; if none exists, dttReturnValues
                        ' keeps its previous value.
                        If dtsXml.Tables(dttCounter).TableName = "RETURNVALUE" Then
                            dttReturnValues = dtsXml.Tables(dttCounter)
                            Exit For
                        End If
                    Next
                    lblCampos.Text = RecuperaCampos(DataSourceName)

                Else 'Se não existem campos para serem
                    ' With an empty data set, the field label is cleared.
                    lblCampos.Text = ""
                End If

            Catch ex As Exception
                Raise(EventTypes.Error, "SelbeRa.UI.ConfigDataSources.PopulaCampos", ex.ToString())
            End Try
        End Sub


        ''' <summary>
        ''' Holds one formula parameter as four strings. It is Serializable so the list can be kept
        ''' in serialized page or session state between postbacks.
        ''' </summary>
        <Serializable()>
        Private Class FormulaParams
            Private _ParamName As String
            Property ParamName() As String
                Get
                    Return _ParamName
                End Get
                Set(value As String)
                    _ParamName = value
                End Set
            End Property
            Private _ParamType As String
            Property ParamType() As String
                Get
                    Return _ParamType
                End Get
                Set(value As String)
                    _ParamType = value
                End Set
            End Property
            Private _ParamValue As String
            Property ParamValue() As String
                Get
                    Return _ParamValue
                End Get
                Set(value As String)
                    _ParamValue = value
                End Set
            End Property
            Private _ParamValueTest As String
            Property ParamValueTest() As String
                Get
                    Return _ParamValueTest
                End Get
                Set(value As String)
                    _ParamValueTest = value
                End Set
            End Property

        End Class

#End Region


    End Class

End Namespace
