' Edits a per-form XML file of DATASOURCE entries, each of type PROCEDURE or XML and each holding
' a RETURNVALUES list of the fields it yields. AtribuirPropriedades must run first, because
' PortalID, AreaID and FormID feed every Ferramentas.Diretorios.GetPathName call that finds that
' file. For a procedure, ConfiguraConnection binds its parameters to the lstParam repeater,
' btntest runs it with test values and records its columns in lblformat, and SalvaDadosProcedure
' writes the entry. For XML, a file is either uploaded or generated from a form's columns, and
' SalvaDadosXML turns its XPaths into return values. The button handlers switch which panel is
' visible.
Imports DrataVia.DataAccess.Entity
Imports System.IO
Imports System.Xml
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.DataAccess.Controls
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports DrataVia.DataAccess
Imports System.Linq
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.ValueObject
Imports DrataVia.ValdaRex.Controls
Imports System.Text
Imports DrataVia.SelbeRa.UI
Imports System.Collections.Specialized
Imports Telerik.Web.UI
Imports System.Web.UI

Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits System.Web.UI.Page

#Region "Private Methods"

    ''' <summary>
    ''' Keeps the current FormID when the query string has none, then loads PortalID and AreaID for
    ''' that form and the current user, since later path lookups need both.
    ''' </summary>
    Private Sub AtribuirPropriedades()
        If Not Request.QueryString("FormID") Is Nothing Then
            FormID = Request.QueryString("FormID")
        End If

        Dim objDL As New DLFormulario
        Dim objP As New confFormulario
        ' The object created just above is replaced by the lookup result, so only the returned
        ' record's values are used.
        objP = objDL.GetInfo_FormID(FormID, DataTools.CurrentUserId)
        PortalID = objP.PortalID
        AreaID = objP.AreaID

    End Sub

    Private Sub GetConnectionStrings()
        ' Fills the alias list only while it is empty, so later postbacks neither duplicate the
        ' entries nor lose the current selection.
        If lstconnection.Items.Count <= 0 Then
            Dim Cm As New DrataVia.ConnectionString.Connection

            Dim strAliases As ArrayList = Cm.ListAliases()
            For i As Integer = 0 To strAliases.Count - 1
                lstconnection.Items.Add(New ListItem(strAliases(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Starts a new procedure entry: the name box is cleared and the parameter and output sections
    ''' stay hidden until a procedure is configured.
    ''' </summary>
    Private Sub btnInserirSQL_Click(sender As Object, e As EventArgs) Handles btnInserirSQL.Click
        phParametros.Visible = False
        phParamSaida.Visible = False
        pnlInsert.Visible = False
        txtprocname.Text = String.Empty
        pnlSQL.Visible = True
    End Sub

    Private Sub btncancelsql_Click(sender As Object, e As EventArgs) Handles btncancelsql.Click
        ' An empty procedure name means nothing has been chosen yet, so the page returns to the
        ' insert panel; otherwise the client-side CancelEdit script closes the editor.
        If txtprocname.Text.Equals(String.Empty) Then
            pnlInsert.Visible = True
            pnlSQL.Visible = False
            phParamSaida.Visible = False
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' Rebinds only on a True result; on failure SalvaDadosProcedure has already logged the
        ' error or shown an alert.
        Dim salvo As Boolean = SalvaDadosProcedure()
        If salvo = True Then
            CloseAndRebind()
        End If
    End Sub

    Private Sub btnconfig_Click(sender As Object, e As EventArgs) Handles btnconfig.Click
        ConfiguraConnection()
    End Sub

    Private Sub lstParam_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles lstParam.ItemDataBound
        ' Header rows get the localized column titles; data rows get the parameter name plus a
        ' hidden detail prefix that later code extends.
        If e.Item.ItemType = ListItemType.Header Then
            CType(e.Item.FindControl("lblParametros"), Label).Text = strParametros
            CType(e.Item.FindControl("lblParDefValue"), Label).Text = strDefault
            CType(e.Item.FindControl("lblContexto"), Label).Text = strContexto
            CType(e.Item.FindControl("lblTeste"), Label).Text = strTeste
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim obj As Label = CType(e.Item.FindControl("lblparname"), Label)
            Dim objParam As ProcedureParams = e.Item.DataItem
            If Not obj Is Nothing Then
                obj.Text = objParam.ParamName
            End If
            obj = CType(e.Item.FindControl("lblpardets"), Label)
            If Not obj Is Nothing Then
                ' Builds the prefix "nameþtypeþ9999þ". For a parameter @Id whose type text is T,
                ' it is "@IdþTþ9999þ"; saving appends the value, "þ" and the test value, giving
                ' "@IdþTþ9999þ5þ10", so field 3 holds the value and field 4 the test value.
                obj.Text = String.Format("{0}þ{1}þ9999þ", objParam.ParamName, objParam.ParamType.ToString())
            End If
            Dim ddlctx As DropDownList = CType(e.Item.FindControl("lstContext"), DropDownList)
            If Not ddlctx Is Nothing Then
                Dim k As String
                ' Each context key becomes the item text and its mapped string the item value; an
                ' item with an empty value, when present, is preselected to mean "no context, use
                ' the typed value".
                For Each k In Contextos.Keys
                    ddlctx.Items.Add(
                        New ListItem(k, Contextos(k))
                    )
                Next
                If ddlctx.Items.FindByValue("") IsNot Nothing Then
                    ddlctx.Items.FindByValue("").Selected = True
                End If

            End If

        End If

    End Sub

    Private Sub btntest_Click(sender As Object, e As EventArgs) Handles btntest.Click
        Dim i As Int16
        Dim colnum As Int16
        Dim colname As String
        Dim strParam As New ArrayList
        For i = 0 To lstParam.Items.Count - 1
            strParam.Add(CType(lstParam.Items(i).FindControl("lblpardets"), Label).Text & CType(lstParam.Items(i).FindControl("txtpartstvalue"), TextBox).Text)
        Next
        Try
            Dim Dados As DataTable = DataTools.Execute(lstconnection.SelectedItem.Text, txtprocname.Text, strParam)
            If Not Dados Is Nothing Then
                colname = DrataVia.Library.Text.ClearString(txtprocname.Text).ToUpper()
                Dim strTabela As String = "<table border=""0"" cellpadding=""2"" cellspacing=""2"" width=""100%"" class=""grid"">"
                lblformat.Text = ""
                lblCampos.Text = ""
                ' For every result column there is one display row and one RETURNVALUE element
                ' whose OWNER is the procedure name; for columns ID and NOME of procedure P,
                ' lblformat gets two elements. SalvaDadosProcedure later saves this text as the
                ' RETURNVALUES content.
                For colnum = 0 To Dados.Columns.Count - 1
                    strTabela &= "<tr><td>" & Dados.Columns(colnum).ColumnName & "</td></tr>"
                    lblformat.Text &= "<RETURNVALUE NAME=""" & Dados.Columns(colnum).ColumnName & """ OWNER=""" & txtprocname.Text & """ />"
                Next
                strTabela &= "</table>"
                lblCampos.Text = strTabela
                phParamSaida.Visible = True
            End If
            ' OK becomes available once the run doesn't throw, even when it returns no table.
            btnok.Visible = True

        Catch ex As Exception
            ' Single quotes in the message become double quotes so the text cannot end the
            ' JavaScript string literal early; the full exception is also logged.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", "<script>alert('" & Replace(ex.Message, "'", """") & "');</script>")
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa Procedure Execute", ex.ToString(), EventCodes.CodeError)
        End Try

    End Sub

    ''' <summary>
    ''' Configura a procedure indicada de acordo com o momento.
    ''' </summary>
    Private Sub ConfiguraConnection()
        ' The inner Try swallows lookup failures on purpose, so that a missing procedure or a bad
        ' connection reaches the Nothing branch and shows strProcNaoExiste instead of the generic
        ' E37 alert.
        Try

            Dim ProcPars As List(Of ProcedureParams) = Nothing

            Try
                ProcPars = DAContext.GetProcedureParams(lstconnection.SelectedItem.Text, txtprocname.Text)
            Catch ex As Exception
            End Try


            If ProcPars Is Nothing Then
                Erro(strProcNaoExiste, "")
                Return
            End If
            ' A procedure with no parameters can still be tested. Otherwise ConfigContexts runs
            ' before DataBind, because ItemDataBound reads Contextos while filling each row's
            ' dropdown.
            If ProcPars.Count = 0 Then
                phParametros.Visible = False
                btntest.Visible = True
            Else
                ConfigContexts()
                lstParam.DataSource = ProcPars
                lstParam.DataBind()
                btntest.Visible = True
                phParametros.Visible = True

            End If

        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", "alert('" & MngGlossary.GetText("E37") & "');", True)
        End Try


    End Sub

    Private Sub RecuperaDadosProcedure(ProcedureName As String)
        Try
            strNomeMethod = ProcedureName
            ' GetXML(False) never creates the file; if it is missing the document is empty, the
            ' query finds nothing and the method returns without changing the form.
            Dim XmlP As XmlNode = GetXML(False).SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='PROCEDURE' and @NAME='" & ProcedureName & "']")
            If XmlP Is Nothing Then
                Return
            End If

            ' Carrega as informações de conexão
            GetConnectionStrings()

            If Not lstconnection.Items.FindByText(XmlP.Attributes("CONNECTION").Value) Is Nothing Then
                lstconnection.ClearSelection()
                lstconnection.Items.FindByText(XmlP.Attributes("CONNECTION").Value).Selected = True
            End If

            ' The full stored name, suffix included, goes to ViewState so the save can find and
            ' replace this same entry; the text box shows only the part before " (", so "P_LISTA
            ' (3)" appears as "P_LISTA".
            ViewState("ProcName") = XmlP.Attributes("NAME").Value
            txtprocname.Text = Split(XmlP.Attributes("NAME").Value, " (")(0)


            'Configura as informações de parametro

            ConfiguraConnection()

            If XmlP.Attributes("PARAMETERS").Value <> "" Then

                Dim Pars() As String = XmlP.Attributes("PARAMETERS").Value.Split(";")

                ' Saved values are matched to rows by position only; rows past the number of saved
                ' records keep their defaults.
                For i As Int16 = 0 To lstParam.Items.Count - 1
                    If i < Pars.Count Then
                        ' Valor do DropDown
                        ' 25/05/2006 Alterado para preencher os campos de contextos e valores por default.
                        Dim ddl As DropDownList = CType(lstParam.Items(i).FindControl("lstContext"), DropDownList)
                        ddl.ClearSelection()

                        ' Field 3 chooses the mode. If it is empty, "no context" is selected. If
                        ' it matches a context value, that context is selected. Anything else is a
                        ' literal, so "no context" is selected and the text goes into txtparvalue.
                        ' For "@IdþTþ9999þ5þ10", 5 is shown as a typed value.
                        If Pars(i).Split("þ")(3) = String.Empty Then
                            ddl.Items.FindByValue(String.Empty).Selected = True
                            CType(lstParam.Items(i).FindControl("txtparvalue"), TextBox).Text = ""
                        Else
                            If Not ddl.Items.FindByValue(Pars(i).Split("þ")(3)) Is Nothing Then
                                ddl.Items.FindByValue(Pars(i).Split("þ")(3)).Selected = True
                                CType(lstParam.Items(i).FindControl("txtparvalue"), TextBox).Text = ""
                            Else
                                ddl.Items.FindByValue(String.Empty).Selected = True
                                CType(lstParam.Items(i).FindControl("txtparvalue"), TextBox).Text = Pars(i).Split("þ")(3)
                            End If
                        End If

                        ' Field 4 restores the test value, 10 in the example above.
                        CType(lstParam.Items(i).FindControl("txtpartstvalue"), TextBox).Text = Pars(i).Split("þ")(4)

                    End If
                Next
            End If

            pnlSQL.Visible = True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.RecuperaDadosProcedure", ex.ToString(), EventCodes.CodeError)
        End Try


    End Sub

    ''' <summary>
    ''' Salva os dados da procedure informada 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SalvaDadosProcedure() As Boolean
        Try

            ' Passing True creates a file with an empty DATASOURCES root when none exists, so a
            ' first save has a root to append to.
            Dim XmlP As XmlDocument = GetXML(True)
            ' The bang operator is the default-indexer lookup XmlP("DATASOURCES"); it is Nothing
            ' when the load failed and GetXML returned an empty document.
            If XmlP!DATASOURCES Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Mensagem", "alert('" & MngGlossary.GetText("E37") & "');", True)
                Return False
            End If

            ' Removing the entry under its stored name first makes the save replace it instead of
            ' adding a duplicate.
            Dim NoSource As XmlNode = XmlP.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='PROCEDURE' and @NAME='" & ViewState("ProcName") & "']")
            If Not NoSource Is Nothing Then
                NoSource.ParentNode.RemoveChild(NoSource)
            End If

            ' Records are joined with ";", one per row, each the detail prefix plus value plus "þ"
            ' plus test value. A selected context value wins over the typed text.
            Dim ParList As String = ""
            For i As Int16 = 0 To lstParam.Items.Count - 1
                If ParList <> "" Then
                    ParList &= ";"
                End If
                Dim pValue As String
                pValue = CType(lstParam.Items(i).FindControl("lstContext"), DropDownList).SelectedValue
                If pValue = "" Then
                    pValue = CType(lstParam.Items(i).FindControl("txtparvalue"), TextBox).Text
                End If
                ParList &= CType(lstParam.Items(i).FindControl("lblpardets"), Label).Text & pValue & "þ" & CType(lstParam.Items(i).FindControl("txtpartstvalue"), TextBox).Text
            Next

            NoSource = XmlP.CreateElement("DATASOURCE")
            NoSource.Attributes.Append(XmlP.CreateAttribute("TYPE")).Value = "PROCEDURE"
            ' A new entry gets the procedure name plus " (n)", where n is the number of child
            ' nodes left after the removal, so with two existing entries it becomes "P (2)". An
            ' edit keeps the text after the first space of the stored name, so "P (2)" renamed to
            ' Q becomes "Q (2)".
            If ViewState("ProcName") Is Nothing Then
                NoSource.Attributes.Append(XmlP.CreateAttribute("NAME")).Value = txtprocname.Text & " (" & XmlP!DATASOURCES.ChildNodes.Count & ")"
            Else
                NoSource.Attributes.Append(XmlP.CreateAttribute("NAME")).Value = txtprocname.Text & " " & ViewState("ProcName").ToString.Split(" ")(1)
            End If

            NoSource.Attributes.Append(XmlP.CreateAttribute("CONNECTION")).Value = lstconnection.SelectedItem.Text
            NoSource.Attributes.Append(XmlP.CreateAttribute("PARAMETERS")).Value = ParList

            ' The return values come as raw markup from the last test run held in lblformat.
            Dim noreturn As XmlElement = XmlP.CreateElement("RETURNVALUES")
            noreturn.InnerXml = lblformat.Text
            NoSource.AppendChild(noreturn)
            XmlP("DATASOURCES").AppendChild(NoSource)

            XmlP.Save(GetXMLPath(True))
            CloseAndRebind()

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.SalvaDadosProcedure", ex.ToString(), EventCodes.CodeError)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows the XML source panel and fills the form list used by the "form" option.
    ''' </summary>
    Private Sub btnInserirXML_Click(sender As Object, e As EventArgs) Handles btnInserirXML.Click
        pnlInsert.Visible = False
        pnlSQL.Visible = False
        pnlXML.Visible = True
        CarregarXmlFormularios()
    End Sub

    Protected Sub rdbXmlType_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim valor As String = rdbXmlType.SelectedValue

        ' Values other than "form" and "file" leave both sub-panels as they are.
        If valor.Equals("form") Then
            pnlXmlFile.Visible = False
            pnlXmlForm.Visible = True
        ElseIf valor.Equals("file") Then
            pnlXmlFile.Visible = True
            pnlXmlForm.Visible = False
        End If
    End Sub


    Private Sub btncancelxml_Click(sender As Object, e As EventArgs) Handles btncancelxml.Click
        ' With no file chosen the page goes back to the insert panel; otherwise the client script
        ' closes the editor.
        If String.IsNullOrWhiteSpace(impupload.Value) Then
            pnlXML.Visible = False
            pnlInsert.Visible = True
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
        End If


    End Sub

    Private Sub btnokxml_Click(sender As Object, e As EventArgs) Handles btnokxml.Click
        Dim resultado As Boolean = False

        ' In "form" mode a skeleton file is generated. In "file" mode the upload is checked: it
        ' must have a name and an extension equal to "xml" in any case, so "dados.XML" passes
        ' while "dados" and "dados.txt" fail.
        If rdbXmlType.SelectedValue.Equals("form") Then
            resultado = SalvarDadosXMLForm()
        ElseIf rdbXmlType.SelectedValue.Equals("file") Then
            If impupload.PostedFile.FileName = String.Empty Then
                Erro(strMsgArquivo, "")
                Return
            End If

            Dim fileExtension As String = String.Empty
            If impupload.PostedFile.FileName.Contains(".") Then
                fileExtension = impupload.PostedFile.FileName.Substring(impupload.PostedFile.FileName.LastIndexOf(".") + 1)
            End If

            If String.IsNullOrWhiteSpace(fileExtension) OrElse Not fileExtension.ToLower().Trim().Equals("xml") Then
                Erro(MngGlossary.GetText("errinvalidext"), "")
                Return
            End If

            ' Only the file name is kept from the posted path, and it is placed in the form's
            ' directory; a file of the same name there is overwritten.
            Dim strCaminho As String = Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, True) & Path.GetFileName(impupload.PostedFile.FileName)
            impupload.PostedFile.SaveAs(strCaminho)
            resultado = SalvaDadosXML(strCaminho)
        End If

        ' Any False result shows strMsgArquivo1, which the form-generation path sets before each
        ' of its own failures.
        If Not resultado Then
            Erro(strMsgArquivo1, "")
        Else
            CloseAndRebind()
        End If
    End Sub


    ''' <summary>
    ''' Recupera os formularios do workflow e portal atual e os adiciona no combo de escolha de formulários
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CarregarXmlFormularios()
        CarregarFormularios(True, Nothing)
    End Sub

    Private Function SalvarDadosXMLForm() As Boolean

        ' Index 0 counts as no selection, so the first list entry can never be chosen as a form.
        If ddlXmlForm.SelectedIndex = 0 Then
            strMsgArquivo1 = MngGlossary.GetText("selectform")
            Return False
        End If

        Dim formAlias As String = ddlXmlForm.SelectedValue

        ' Recuperando dataTable
        Dim sql As String = DataSourceFormConfig.GerarScriptListarColunas(ddlXmlForm.SelectedValue, DataTools.GetProviderType)

        ' Column names come from a script built for the current provider and run on the alias from
        ' Constantes.GetConnectionAlias. A query error stops here with its own message.
        Dim dados As DataTable = Nothing

        Try
            Dim connectionName As String = Constantes.GetConnectionAlias()
            dados = DAContext.ExecuteDataTable(connectionName, New DACommand(sql), "")
        Catch ex As Exception
            strMsgArquivo1 = MngGlossary.GetText("errsearchformdata")
            Return False
        End Try

        Dim lstColunas As New List(Of String)


        If dados IsNot Nothing Then
            ' The first cell of each row is used as a field name; a Nothing table gives an empty
            ' list, and the skeleton then holds only the Item element.
            For i As Integer = 0 To dados.Rows.Count - 1
                lstColunas.Add(dados.Rows(i)(0).ToString())
            Next
        End If


        Dim content As String = GetXmlFormObjectString(ddlXmlForm.SelectedValue, lstColunas)

        Return SalvarArquivoXMLForm(ddlXmlForm.SelectedValue, content)
    End Function

    ''' <summary>
    ''' Cria a string do arquivo de request XML à partir dos campos do formulario escolhido
    ''' </summary>
    ''' <param name="formAlias"></param>
    ''' <param name="lstFields"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetXmlFormObjectString(formAlias As String, lstFields As List(Of String)) As String

        ' For alias CLIENTE with fields NOME and EMAIL, the result is the declaration,
        ' "<CLIENTE><Item>", "<NOME><![CDATA[]]></NOME>", the same for EMAIL, then
        ' "</Item></CLIENTE>". Blank names are skipped, names are used as element names as they
        ' stand, and a Nothing list gives an empty string.
        Dim xmlContent As New StringBuilder

        If Not lstFields Is Nothing Then
            xmlContent.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            xmlContent.AppendLine(String.Format("<{0}><Item>", formAlias))

            For i As Integer = 0 To lstFields.Count - 1
                Dim fieldname As String = lstFields.ElementAt(i)

                If Not String.IsNullOrWhiteSpace(fieldname) Then
                    xmlContent.AppendLine(String.Format("<{0}><![CDATA[]]></{0}>", fieldname))
                End If
            Next
            xmlContent.AppendLine(String.Format("</Item></{0}>", formAlias))


        End If

        Return xmlContent.ToString()

    End Function

    Private Function SalvarArquivoXMLForm(formAlias As String, content As String) As Boolean
        ' An empty skeleton is rejected here, which covers the Nothing field list above.
        If String.IsNullOrWhiteSpace(content) Then
            strMsgArquivo1 = MngGlossary.GetText("formnotgenerated")
            Return False
        End If

        Dim dirPath As String = Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.tpDatasources)
        ' The target folder is the datasources file path with its file name cut off, and it is
        ' created when missing.
        dirPath = dirPath.Replace("\XMLDatasources.xml", String.Empty)

        If Not Directory.Exists(dirPath) Then
            Directory.CreateDirectory(dirPath)
        End If

        ' Finds the first free numbered name. If CLIENTE-1.xml and CLIENTE-2.xml exist, "-1.xml"
        ' becomes "-2.xml" and then "-3.xml", and the loop stops at CLIENTE-3.xml.
        Dim filePath As String = String.Format("{0}\{1}-{2}.xml", dirPath, formAlias, 1)
        Dim i As Integer = 1

        While File.Exists(filePath)
            filePath = filePath.Replace(String.Format("-{0}.xml", i), String.Format("-{0}.xml", i + 1))
            i += 1
        End While


        Try
            File.WriteAllText(filePath, content)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "ConfigDataSources.SalvarArquivoXMLForm()", ex.ToString(), EventCodes.FileManipulation)
            strMsgArquivo1 = MngGlossary.GetText("errsaveformxml")
            Return False
        End Try


        ' The generated file is registered through the same path as an uploaded file.
        Return SalvaDadosXML(filePath)
    End Function

    ''' <summary>
    ''' Gera o XML de configuração do datasource de montagem recuperando os valores informados
    ''' No caminho físico do arquivo xml no servidor.
    ''' </summary>
    ''' <param name="strCaminhoFisico"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SalvaDadosXML(strCaminhoFisico As String) As Boolean
        Try

            Dim XmlP As New XmlDocument
            ' GetXMLPath(True) makes sure the configuration file exists before it is loaded.
            XmlP.Load(GetXMLPath(True))

            ' An XML entry is keyed by file name alone, so re-registering the same name replaces
            ' the old entry and its return values.
            Dim NoSource As XmlNode = XmlP.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='XML' and @NAME='" & System.IO.Path.GetFileName(strCaminhoFisico) & "']")
            If Not NoSource Is Nothing Then
                NoSource.ParentNode.RemoveChild(NoSource)
            End If


            Dim dataDoc As New XmlDocument
            ' With no resolver, external resources the data file refers to are not fetched while
            ' it loads.
            dataDoc.XmlResolver = Nothing
            dataDoc.Load(strCaminhoFisico)

            NoSource = XmlP.CreateElement("DATASOURCE")
            NoSource.Attributes.Append(XmlP.CreateAttribute("TYPE")).Value = "XML"
            NoSource.Attributes.Append(XmlP.CreateAttribute("NAME")).Value = System.IO.Path.GetFileName(strCaminhoFisico)
            NoSource.AppendChild(XmlP.CreateElement("RETURNVALUES"))

            ' Each XPath found in the data file becomes one RETURNVALUE whose OWNER is the file
            ' name, matching the OWNER filter used by RecuperaCampos.
            Dim xPaths As StringCollection = Management.XPathBuilder.GetXPath(dataDoc)
            Dim nnt As XmlElement
            For i As Integer = 0 To xPaths.Count - 1
                nnt = XmlP.CreateElement("RETURNVALUE")
                nnt.Attributes.Append(XmlP.CreateAttribute("NAME")).Value = xPaths(i).ToString()
                nnt.Attributes.Append(XmlP.CreateAttribute("OWNER")).Value = System.IO.Path.GetFileName(strCaminhoFisico)
                NoSource("RETURNVALUES").AppendChild(nnt)
            Next

            XmlP("DATASOURCES").AppendChild(NoSource)

            ' Saves to the same datasources path that GetXMLPath computes for the current user.
            XmlP.Save(Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.tpDatasources))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.SalvaDadosXML", ex.ToString(), EventCodes.CodeError)
            Return False
        End Try
        Return True
    End Function

    Private Function GetXML(CriaXML As Boolean) As XmlDocument
        ' A load error is logged and an empty document is returned, so callers see no nodes
        ' instead of an exception.
        Dim XML As New XmlDocument
        Try
            XML.Load(GetXMLPath(CriaXML))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.GetXML", ex.ToString(), EventCodes.CodeError)
        End Try
        Return XML
    End Function

    Private Function GetXMLPath(CriaXML As Boolean) As String
        Dim strRet As String = ""
        Try

            ' The form directory is checked with user id 0, while the returned file path uses the
            ' current user id.
            If Not Directory.Exists(Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, 0, True)) Then
                Directory.CreateDirectory(Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, 0, True))
            End If

            strRet = Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.tpDatasources)
            ' With CriaXML True a missing file is created with an empty DATASOURCES root. An error
            ' before the path is computed returns "", which makes the caller's load fail.
            If Not File.Exists(strRet) And CriaXML = True Then
                Dim MyXml As New XmlDocument
                MyXml.InnerXml = "<DATASOURCES></DATASOURCES>"
                MyXml.Save(strRet)
            End If

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.GetXMLPath", ex.ToString(), EventCodes.CodeError)
        End Try
        Return strRet
    End Function

    Private Function GetXMLDataSet() As DataSet
        ' Read errors are logged, and an empty DataSet is returned in their place.
        Dim Dataset As New DataSet
        Try

            Dataset.ReadXml(GetXMLPath(False))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.SystemError, "SelbeRa.UI.ConfigDataSources.GetXMLDataSet", ex.ToString(), EventCodes.CodeError)
        End Try

        Return Dataset
    End Function

    Private Function RecuperaCampos(OrigemId As String) As String
        ' Both a Nothing table and an empty table give "", so callers render nothing.
        If dttReturnValues Is Nothing Then
            Return ""
        ElseIf dttReturnValues.Rows.Count = 0 Then
            Return ""
        Else
            Dim RetVal As String
            Dim StrRetorno As String
            Dim Itens As New List(Of String)
            ' Keeps names whose OWNER equals OrigemId, without duplicates and in first-seen order;
            ' rows (A,P), (B,P), (A,P), (C,Q) with OrigemId P give the rows A and B.
            For Each Retorno In dttReturnValues.Rows
                If Retorno("OWNER") = OrigemId Then
                    If Not Itens.Contains(Retorno("NAME")) Then
                        Itens.Add(Retorno("NAME"))
                    End If
                End If
            Next
            StrRetorno = "<table border=""0"" cellpadding=""2"" cellspacing=""2"" >"
            For Each RetVal In Itens
                StrRetorno &= "<tr><td class=""fdeta-comment"">" & RetVal & "</td></tr>"
            Next
            StrRetorno &= "</table>"
            Return StrRetorno
        End If
    End Function

    Protected Sub btnInsertForm_Click(sender As Object, e As EventArgs) Handles btnInsertForm.Click
        ' Nothing as the name opens the panel for a new form datasource.
        IniciarPainelFormularios(Nothing)
    End Sub

    Protected Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs)
        CarregarCampos()
    End Sub

    ''' <summary>
    ''' Configura e mostra o painel para inserir novo datasource do tipo formulário.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IniciarPainelFormularios(nomeDataSource As String)
        ' Hides every other editor panel so only the form panel shows; the field area stays hidden
        ' until a form is chosen.
        pnlInsert.Visible = False
        pnlForm.Visible = True
        pnlFormula.Visible = False
        pnlSQL.Visible = False
        pnlWEB.Visible = False
        pnlXML.Visible = False
        divFields.Visible = False
        CarregarLabels()
        CarregarFormularios(False, nomeDataSource)

    End Sub


    ''' <summary>
    ''' Carrega os textos do glossário na página de listagem de formularios
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CarregarLabels()
        ' The texts come from glossary keys; only the OK caption is fixed.
        lblFormFields.Text = MngGlossary.GetText("formfields")
        lblusedFields.Text = MngGlossary.GetText("selectedfields")
        lblFormName.Text = MngGlossary.GetText("form")
        lblOrderByFieldForm.Text = MngGlossary.GetText("orderby")
        lblSubTitleForm.Text = MngGlossary.GetText("form")
        btnCancelForm.Text = MngGlossary.GetText("cancel")
        btnOKForm.Text = "OK"
    End Sub

#End Region

End Class

End Namespace
