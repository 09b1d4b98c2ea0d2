' Lists a form's data sources in a repeater and lets the user open each one for editing or delete
' it. On the first request the form ID is decrypted from the query string, and the form's portal
' and area are looked up. All three IDs are kept in ViewState, so the delete postback can rebuild
' the same file paths. LoadDataSources reads the per-user data source XML file, keeps either only
' formula entries or only non-formula ones depending on Formulas, and binds the result. Deleting
' removes the entry from that file, deletes an uploaded XML file when needed, strips matching
' procedure names from the config file, and rebinds.
Imports DrataVia.SelbeRa.Management
Imports System.Xml
Imports DrataVia.SelbeRa.Structs

Imports System.Data
Imports System.IO
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace DrataVia.SelbeRa.UI
Partial Class DataFrame1
    Inherits System.Web.UI.UserControl

#Region "Views"

    ''' <summary>
    ''' Formulário que esta IFrame
    ''' </summary>
    ''' <value>Integer</value>
    Public Property FormID() As Integer
        Get
            ' Returns 0 until a form has been set; Page_Load treats 0 as nothing to show and stops
            ' before binding.
            If ViewState("FormID") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("FormID"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("FormID", Value)
        End Set
    End Property

    ''' <summary>
    ''' Área que o Formulário pertence
    ''' </summary>
    ''' <value>Integer</value>
    Public Property AreaID() As Integer
        Get
            ' CInt of a missing ViewState entry gives 0, so this reads 0 until
            ' AtribuirPropriedades stores the form's area.
            Return CInt(ViewState("AreaID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("AreaID", Value)
        End Set
    End Property

    ''' <summary>
    ''' Portal que o Formulário está associado
    ''' </summary>
    ''' <value>Integer</value>
    Public Property PortalID() As Integer
        Get
            ' Like AreaID, this reads 0 until AtribuirPropriedades copies the value from the
            ' loaded form.
            Return CInt(ViewState("PortalID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("PortalID", Value)
        End Set
    End Property

    ''' <summary>
    ''' Held in a field, not in ViewState, so it is False again on every request unless the hosting
    ''' page sets it before LoadDataSources runs.
    ''' </summary>
    Private _Formulas As Boolean
    ''' <summary>
    ''' Mostra apenas fórmulas no grid, se Verdadeiro
    ''' </summary>
    ''' <remarks>Caso não seja marcado, as fórmulas globais são desconsideradas do grid</remarks>
    Public Property Formulas() As Boolean
        Get
            Return _Formulas
        End Get
        Set(ByVal value As Boolean)
            _Formulas = value
        End Set
    End Property

#End Region

#Region "Eventos"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' IDs are resolved and the list is bound only on the first request; on postbacks the IDs
        ' come back from ViewState, and rebinding happens only through RefreshContent or the
        ' remove command.
        If Not Page.IsPostBack Then
            AtribuirPropriedades()
            If FormID <> 0 Then
                LoadDataSources()
            Else
                ' With no form ID, the control renders without the LoadEdit script and without the
                ' no-cache headers below.
                Exit Sub
            End If
        End If

        AddScripts()

        ' Expiring a minute in the past, together with private caching and no-store, makes the
        ' browser fetch the list again instead of showing a stale copy after an edit or delete.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

#End Region

#Region "Rotinas Publicas"
    ''' <summary>
    ''' Lets other code in the assembly rebind the list; it relies on FormID, AreaID and PortalID
    ''' already held in ViewState.
    ''' </summary>
    Friend Sub RefreshContent()
        LoadDataSources()
    End Sub
#End Region

#Region "Rotinas Privadas"

    Private Sub rptSources_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSources.ItemDataBound
        ' Each item is a row of the table bound in LoadDataSources; a missing NAME becomes an
        ' empty label, while TYPE is read as it is.
        Dim DataSourceType As String = e.Item.DataItem("TYPE").ToString
        Dim DataSourceName As String = If(e.Item.DataItem("NAME")?.ToString, String.Empty)

        Dim chkDataSource As CheckBox = TryCast(e.Item.FindControl("chkname"), CheckBox)
        If chkDataSource IsNot Nothing Then
            chkDataSource.Text = DataSourceName
        End If

        Dim linkEdit As HyperLink = TryCast(e.Item.FindControl("lnkedit"), HyperLink)
        If linkEdit IsNot Nothing Then
            ' Only the name is encrypted for the query string; FormID and TYPE are passed
            ' unchanged to the LoadEdit script added by AddScripts.
            linkEdit.NavigateUrl = "javascript:LoadEdit('" + Encryption.EncQueryStr(e.Item.DataItem("NAME")) + "','" & FormID & "','" & e.Item.DataItem("TYPE") & "');"
            ' XML sources get no edit link, only the delete button.
            linkEdit.Visible = Not "XML".Equals(DataSourceType)
            ' Any placeholder in the glossary text is filled with an empty string, and the
            ' leftover spaces are trimmed.
            linkEdit.Text = String.Format(Globalization.Glossary.GetText("edit", Nothing), String.Empty).Trim
            linkEdit.ToolTip = linkEdit.Text
        End If

        'Atualizado para um Link Button para suporte ao Control State
        Dim lnkdelsource As IButtonControl = TryCast(e.Item.FindControl("lnkremove"), IButtonControl)
        If lnkdelsource IsNot Nothing Then
            lnkdelsource.CommandName = "remove"
            ' Packs name and type as "name;type" so ItemCommand can recover both; for example, a
            ' PROCEDURE named Clientes gives "Clientes;PROCEDURE".
            lnkdelsource.CommandArgument = $"{DataSourceName};{DataSourceType}"
            lnkdelsource.Text = String.Format(Globalization.Glossary.GetText("delete", Nothing), String.Empty).Trim
            Dim lnkWebControl As WebControl = TryCast(lnkdelsource, WebControl)
            If lnkWebControl IsNot Nothing Then
                lnkWebControl.ToolTip = MngGlossary.GetText("B9")
                ' The browser's confirm returns false on Cancel, which stops the postback and so
                ' the delete.
                lnkWebControl.Attributes.Add("onclick", $"return confirm('{String.Format(Globalization.Glossary.GetText("msgsurem", Nothing), Globalization.Glossary.GetText("record", Nothing))}');")
            End If

        End If

    End Sub

    Private Sub rptSources_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptSources.ItemCommand
        ' Only the "remove" command is handled; any other command name does nothing.
        Dim webrequestName As String = e.CommandName
        Select Case (webrequestName)
            Case "remove"
                ' The name is the text before the first semicolon and the type the text after it,
                ' matching the packing in ItemDataBound.
                Dim DataSourceName As String = e.CommandArgument.ToString.Split(";"c)(0)
                Dim DataSourceType As String = e.CommandArgument.ToString.Split(";"c)(1)

                Dim doc As XmlDocument
                ' Método que exclui o arquivo .xml e o próprio do source 
                doc = New XmlDocument()
                ' Load throws if the data source file is missing, and nothing in this method
                ' catches it.
                doc.Load(Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.DatasourceXML))
                ' The name goes through XPathLiteral after any directory part is dropped, while
                ' the type is placed inside single quotes as it is.
                Dim elm As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='" & DataSourceType & "' and @NAME=" & ConfigDataSources.XPathLiteral(Path.GetFileName(DataSourceName)) & "]")
                If elm IsNot Nothing Then
                    elm.ParentNode.RemoveChild(elm)
                End If
                ' XML sources also own an uploaded file, whose path is the True overload of
                ' GetPathName followed by the source name.
                If DataSourceType = "XML" Then
                    File.Delete(Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, True) & DataSourceName)
                End If
                Dim elmXML As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='XML']")
                Dim elmPROCEDURE As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='PROCEDURE']")
                Dim elmWEBSERVICE As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='WEBSERVICE']")
                Dim elmFORM As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='FORMULARIO']")
                Dim elmREST As XmlNode = doc.SelectSingleNode("DATASOURCES/DATASOURCE[@TYPE='REST']")
                ' When no entry of these five types remains, the file is deleted instead of saved,
                ' so the next load finds no file and binds an empty list.
                If elmXML Is Nothing AndAlso elmPROCEDURE Is Nothing AndAlso elmWEBSERVICE Is Nothing AndAlso elmFORM Is Nothing AndAlso elmREST Is Nothing Then
                    File.Delete(Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.DatasourceXML))
                Else
                    doc.Save(Diretorios.GetPathName(PortalID, AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.DatasourceXML))
                End If
                ' Método que exclui o elemento do XMLConfig
                RemoveDataSourceXMLConfig(DataSourceName, DataSourceType)

                ' Rebinds from the updated file so the deleted row disappears on this same
                ' postback.
                LoadDataSources()
        End Select
    End Sub

    ''' <summary>
    ''' Adds LoadEdit to the page header on every load, including postbacks, because dynamically
    ''' added header controls are not kept between requests.
    ''' </summary>
    Private Sub AddScripts()
        Dim strCode As String = "" & vbNewLine &
                                         "<script language=""javascript"">" & vbNewLine
        strCode &= "   function LoadEdit(NomeProc,IdForm, SourceType){" & vbNewLine
        ' Opens ConfigDataSources.aspx in the parent window's EditDialog through radopen, so the
        ' control expects a parent page that defines radopen.
        strCode &= "       parent.radopen('ConfigDataSources.aspx?NomeProc=' + NomeProc + '&FormId=' + IdForm + '&SourceType=' + SourceType, ""EditDialog"");" & vbNewLine
        strCode &= "   }" & vbNewLine
        strCode &= "</script>" & vbNewLine
        Page.Header.Controls.Add(New LiteralControl(strCode))

    End Sub

    Private Sub AtribuirPropriedades()
        ' A FormID already set by the host before the first load takes precedence over the query
        ' string.
        If FormID = 0 AndAlso Request.QueryString("FormID") IsNot Nothing Then
            FormID = Encryption.DecNumber(Request.QueryString("FormID"))
        End If
        Dim FormAdm As New DrataVia.SelbeRa.Management.DLFormulario
        Dim frm As New confFormulario

        ' Carrega o formulario
        frm = FormAdm.GetInfo_FormID(FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId)
        PortalID = frm.PortalID
        AreaID = frm.AreaID

    End Sub

    Private Function GetXMLDataSet() As DataSet
        Dim dsDataSources As New DataSet
        Try
            ' A missing file yields an empty DataSet, which LoadDataSources treats as having no
            ' data sources.
            If File.Exists(GetXMLPath(False)) Then
                dsDataSources.ReadXml(GetXMLPath(False))
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                   "SelbeRa.UI.dataFrame.GetXMLDataSet",
                                                   ex.ToString,
                                                   DrataVia.Monitoring.EventCodes.GenericError,
                                                   Nothing)
        End Try

        Return dsDataSources

    End Function

    Private Function GetXMLPath(ByVal CriaXML As Boolean) As String

        Dim strf As String = ""
        Try
            strf = Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.DatasourceXML)
            ' With CriaXML True, a missing file is created holding only an empty DATASOURCES root;
            ' with False, the path is returned without touching the disk.
            If Not File.Exists(strf) And CriaXML Then
                Dim doc As New XmlDocument() With {
                    .InnerXml = "<DATASOURCES></DATASOURCES>"
                 }
                doc.Save(strf)

            End If
        Catch ex As Exception
            ' If GetPathName throws, the error is logged and the empty initial string is returned,
            ' which File.Exists reports as missing.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                   "SelbeRa.UI.dataFrame.GetXMLPath",
                                                   ex.ToString,
                                                   DrataVia.Monitoring.EventCodes.GenericError,
                                                   Nothing)

        End Try

        Return strf

    End Function

    Private Sub LoadDataSources()
        Dim dtDataSources As DataTable = Nothing
        Try

            ' ReadXml infers tables from the file, and the code treats the first table as the
            ' DATASOURCE rows, with attributes such as TYPE, NAME and SUBTYPE as columns.
            Dim dsDataSources As DataSet = GetXMLDataSet()
            If dsDataSources.Tables.Count = 0 OrElse dsDataSources.Tables(0).Rows.Count = 0 Then
                ' se o XML ainda não contiver a definição de fonte de dados, encerra a chamada 
                ' assim não entrará na execução do Databind, ver bloco "Finally"
                Return
            End If

            ' In formula mode, a file without a SUBTYPE column holds no formulas, so dtDataSources
            ' stays Nothing and the repeater is bound empty.
            If Formulas Then
                ' ficart apenas datasource FÓRMULA
                If dsDataSources.Tables(0).Columns("SUBTYPE") IsNot Nothing Then

                    ' também retirando DBNull para a comparação abaixo... algumas vezes acontece
                    Dim qryDataSource = From dr As DataRow In dsDataSources.Tables(0).Rows
                                        Where dr.Field(Of String)("SUBTYPE") = "FORMULA"
                                        Select dr

                    If qryDataSource.Any Then
                        ' Clone copies only the schema; ImportRow then copies each matching row,
                        ' leaving the loaded table unchanged.
                        dtDataSources = dsDataSources.Tables(0).Clone
                        For Each sourceRow In qryDataSource.ToArray
                            dtDataSources.ImportRow(sourceRow)
                        Next
                    End If

                End If

            Else

                ' Without a SUBTYPE column, every row counts as non-formula and the loaded table
                ' is bound directly.
                If dsDataSources.Tables(0).Columns("SUBTYPE") Is Nothing Then
                    ' o subtype acabou sendo colocado no meio do xml, logo não é nulo
                    dtDataSources = dsDataSources.Tables(0)
                Else
                    ' não quero as fórmulas aqui
                    Dim qryDataSource = From dr As DataRow In dsDataSources.Tables(0).Rows
                                        Where dr.Field(Of String)("SUBTYPE") <> "FORMULA"
                                        Select dr

                    ' Field(Of String) turns DBNull into Nothing, and in VB Nothing <> "FORMULA"
                    ' is True, so rows with no SUBTYPE are kept: a REST row without SUBTYPE is
                    ' listed, while a FORMULA row is not.
                    If qryDataSource.Any Then
                        dtDataSources = dsDataSources.Tables(0).Clone
                        For Each sourceRow In qryDataSource.ToArray
                            dtDataSources.ImportRow(sourceRow)
                        Next
                    End If
                End If
            End If

            If dtDataSources IsNot Nothing Then
                ' Reached only by the branch that used Tables(0) directly, so the column is added
                ' to the loaded table itself and the loop below can read SUBTYPE without a
                ' missing-column error.
                If dsDataSources.Tables(0).Columns("SUBTYPE") Is Nothing Then
                    ' compatibilização com FÓRMULAS Nulo
                    dtDataSources.Columns.Add(New DataColumn("SUBTYPE", GetType(String)))
                End If
                If dtDataSources.Rows.Count > 0 Then
                    ' ICONSTYLE gets "FORMULA" for formula rows and the TYPE value otherwise; for
                    ' example, TYPE WEBSERVICE with an empty SUBTYPE gives WEBSERVICE.
                    dtDataSources.Columns.Add(New DataColumn("ICONSTYLE", GetType(String)))

                    For Each rw As DataRow In dtDataSources.Rows
                        ' DBNull is ruled out first because a late-bound comparison of DBNull with
                        ' a string throws.
                        If rw("SUBTYPE") IsNot Nothing AndAlso Not IsDBNull(rw("SUBTYPE")) AndAlso rw("SUBTYPE") = "FORMULA" Then
                            rw("ICONSTYLE") = "FORMULA"
                        Else
                            rw("ICONSTYLE") = rw("TYPE")
                        End If
                    Next
                End If
            End If

        Catch ex As DirectoryNotFoundException

        Catch ex As FileNotFoundException

        Catch ex As Exception
            ' Missing folder or file errors are ignored silently; any other error is logged under
            ' the name PopulaDataGrid.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                   "SelbeRa.UI.dataFrame.PopulaDataGrid",
                                                   ex.ToString,
                                                   DrataVia.Monitoring.EventCodes.GenericError,
                                                   Nothing)
        Finally
            ' Runs on every path, including the early Return and after errors, so the repeater
            ' always shows dtDataSources, which is Nothing when no row matched.
            rptSources.DataSource = dtDataSources
            rptSources.DataBind()
        End Try
    End Sub

    ''' <summary>
    ''' Clears the given source name, and the output parameters tied to it, from the Procedure
    ''' elements of the form's config file.
    ''' </summary>
    Private Sub RemoveDataSourceXMLConfig(ByVal strNomeSource As String, ByVal strTipoSource As String)
        ' Método que exclui o elemento do XMLConfig

        Dim strLocalArqConfig As String = Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.Config)
        Dim doc As XmlDocument
        doc = New XmlDocument()
        doc.Load(strLocalArqConfig)
        ' GetElementsByTagName searches the whole document, so Procedure elements at any depth are
        ' visited.
        Dim xmlNodesProcedure As XmlNodeList = doc.GetElementsByTagName("Procedure")
        Dim i As Integer

        For i = 0 To xmlNodesProcedure.Count - 1
            Dim xmlElProcedures As XmlElement = CType(xmlNodesProcedure(i), XmlElement)

            ' Only the first NomeProcedure under each Procedure is compared, with an exact,
            ' case-sensitive match; RemoveChild needs it to be a direct child of Procedure and
            ' throws otherwise.
            If xmlElProcedures.GetElementsByTagName("NomeProcedure").Item(0) IsNot Nothing AndAlso
                xmlElProcedures.GetElementsByTagName("NomeProcedure").Item(0).InnerText = strNomeSource Then

                Dim xmlNodeElement As XmlNode = xmlElProcedures.GetElementsByTagName("NomeProcedure").Item(0)
                xmlElProcedures.RemoveChild(xmlNodeElement)

                ' Output parameter elements are removed only together with a matching name, and
                ' only the first of each kind.
                If xmlElProcedures.GetElementsByTagName("ParametroSaidaText").Item(0) IsNot Nothing Then
                    xmlNodeElement = xmlElProcedures.GetElementsByTagName("ParametroSaidaText").Item(0)
                    xmlElProcedures.RemoveChild(xmlNodeElement)
                End If

                If xmlElProcedures.GetElementsByTagName("ParametroSaidaValue").Item(0) IsNot Nothing Then
                    xmlNodeElement = xmlElProcedures.GetElementsByTagName("ParametroSaidaValue").Item(0)
                    xmlElProcedures.RemoveChild(xmlNodeElement)
                End If
            End If

            ' The three name slots are checked independently, so one Procedure can lose several of
            ' them in a single pass.
            If xmlElProcedures.GetElementsByTagName("NomeProcedureSel").Item(0) IsNot Nothing AndAlso
                xmlElProcedures.GetElementsByTagName("NomeProcedureSel").Item(0).InnerText = strNomeSource Then

                Dim xmlNodeElement As XmlNode = xmlElProcedures.GetElementsByTagName("NomeProcedureSel").Item(0)
                xmlElProcedures.RemoveChild(xmlNodeElement)

                If xmlElProcedures.GetElementsByTagName("ParametroSaidaSel").Item(0) IsNot Nothing Then
                    xmlNodeElement = xmlElProcedures.GetElementsByTagName("ParametroSaidaSel").Item(0)
                    xmlElProcedures.RemoveChild(xmlNodeElement)
                End If
            End If

            If xmlElProcedures.GetElementsByTagName("NomeProcedureComplete").Item(0) IsNot Nothing AndAlso
                xmlElProcedures.GetElementsByTagName("NomeProcedureComplete").Item(0).InnerText = strNomeSource Then

                Dim xmlNodeElement As XmlNode = xmlElProcedures.GetElementsByTagName("NomeProcedureComplete").Item(0)
                xmlElProcedures.RemoveChild(xmlNodeElement)

                If xmlElProcedures.GetElementsByTagName("ParametroSaidaComplete").Item(0) IsNot Nothing Then
                    xmlNodeElement = xmlElProcedures.GetElementsByTagName("ParametroSaidaComplete").Item(0)
                    xmlElProcedures.RemoveChild(xmlNodeElement)
                End If
            End If

        Next

        ' Saved even when nothing matched; if the config file is missing, Load above throws after
        ' the data source file has already been changed.
        doc.Save(strLocalArqConfig)
        doc = Nothing
    End Sub

#End Region

End Class
End Namespace
