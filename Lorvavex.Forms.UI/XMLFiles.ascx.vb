' Configures an XML data source for a form, either from an uploaded XML file or from a template
' built from another form's fields. On the first request it localizes the labels, fills the form
' list and restores the current data source's settings. SaveConfiguration checks that the name is
' unique among the form's data sources. It then generates a form template, parses a new upload, or
' keeps the stored file. Each path saves the XML as Base64 of UTF-8 bytes, plus return values
' named by CleanName from their XPath access paths. The "FORM|alias|.XML" file name marks
' form-based sources so LoadConfiguration can tell the two kinds apart.
#Region "Namespaces"

Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.Library

Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.DataSources.XMLFiles
Imports Lorvavex.Forms.Engine.Configuration
Imports DrataVia.Monitoring
Imports DrataVia.Objects

Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs

#End Region

Partial Public Class XMLFiles : Inherits DataSourceControl

    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            ' Matches the Provider value written into every XMLConfig saved below.
            Return "XML"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        ' On postbacks the controls keep their posted values, so running these again would
        ' overwrite the user's edits.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            CarregarFormularios()
            ' Must follow CarregarFormularios, because restoring a form-based source selects an
            ' item in ddlXmlForm, which must already be bound.
            LoadConfiguration()
        End If

    End Sub

#Region " Tratamentos Iniciais "

    Private Sub TrataRegionalization()

        lbltitle.Text = String.Format(MngGlossary.GetText("configtitle"), MyProvider.Title)
        lblfilename.Text = MngGlossary.GetText("T67")
        lblXmlForm.Text = MngGlossary.GetText("form")
        ' Item 0 is the file option and item 1 the form option; ShowPanels and SaveConfiguration
        ' tell them apart by their values "file" and "form".
        rblFileType.Items(0).Text = MngGlossary.GetText("file")
        rblFileType.Items(1).Text = MngGlossary.GetText("form")
        lblDSName.Text = MngGlossary.GetText("dsname")
        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

    End Sub

    Private Sub CarregarFormularios()

        ddlXmlForm.DataTextField = "Titulo"
        ddlXmlForm.DataValueField = "Id"
        ' Excludes the form being edited, compared by alias, so a form cannot be offered as its
        ' own XML template.
        ddlXmlForm.DataSource = FormManagement.List(AreaId, 0, Nothing, False, 0, 0, Nothing, True).Where(Function(f As Formulario) Not f.Apelido.Equals(FormControl.FormConfigInfo.Apelido)).Select(Function(f As Formulario) f)
        ddlXmlForm.DataBind()
        ' Inserted after DataBind so binding does not drop it; its empty value is what
        ' SaveFormConfig rejects as "no form selected".
        ddlXmlForm.Items.Insert(0, New ListItem(MngGlossary.GetText("selectform"), String.Empty))

    End Sub

#End Region

#Region " Eventos "

    Private Sub rblFileType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblFileType.SelectedIndexChanged
        ShowPanels()
    End Sub

    Private Sub ShowPanels()

        ' When neither option is selected, SelectedValue is empty and both panels keep their
        ' current visibility.
        If rblFileType.SelectedValue.Equals("form") Then
            pnlXmlFile.Visible = False
            pnlXmlForm.Visible = True
        ElseIf rblFileType.SelectedValue.Equals("file") Then
            pnlXmlFile.Visible = True
            pnlXmlForm.Visible = False
        End If

    End Sub

#End Region

#Region "Salvar/carregar Configuração"

    Public Overrides Function SaveConfiguration() As Boolean

        Try
            If String.IsNullOrWhiteSpace(txtDSName.Text) Then
                ' Defaults the name from the upload, e.g. "clientes.xml" becomes "clientes_xml";
                ' with no upload it stays empty.
                txtDSName.Text = uplfile.FileName.Replace(".", "_")
            End If

            Dim identifier As String = GetIdentifier(txtDSName)

            ' The duplicate check is skipped when editing a source whose identifier is unchanged,
            ' so re-saving it does not clash with itself.
            If FormControl.FormDataSources IsNot Nothing AndAlso
               (FormControl.CurrentDataSource Is Nothing OrElse Not FormControl.CurrentDataSource.Identifier.Equals(identifier)) Then
                If FormControl.FormDataSources.Where(Function(d As DataSourceConfig) d.Identifier.Equals(identifier)).Select(Function(d As DataSourceConfig) d).Any Then
                    ShowError("@errdsname")
                    Return False
                End If
            End If

            If rblFileType.SelectedValue.Equals("form") Then
                Return SaveFormConfig(identifier)
            Else
                Return SaveFileConfig(identifier)
            End If
        Catch Ex As Exception
            ' Any failure in the checks or save paths is logged and ends in the False below.
            ShowError($"{MngGlossary.GetText("E4")}!")
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.XMLFiles.SaveConfiguration", Ex.ToString, EventCodes.FormsError, Nothing)
        End Try

        Return False

    End Function

    Private Function SaveFormConfig(identifier As String) As Boolean

        If String.IsNullOrWhiteSpace(ddlXmlForm.SelectedValue) Then
            ShowError("@selectform")
            Return False
        End If

        ' CInt only sees a non-empty value here, because of the check above.
        Dim FormularioDS As FormularioConfig = FormConfigManager.GetInfo(CInt(ddlXmlForm.SelectedValue))
        Dim returnValues As New List(Of DataSourceReturn)
        Dim fileContent As New StringBuilder

        fileContent.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        fileContent.AppendLine($"<{FormularioDS.Apelido.ToUpper}>")
        fileContent.AppendLine("    <Item>")
        ' Only fields whose module is a database field get an empty CDATA element and a matching
        ' return value.
        For Each campo As ControlConfig In ConfigurationManager.GetFieldsConfiguration(FormularioDS, False)
            If FormModule.GetModule(campo.ModuleIdentifier).IsDBField Then
                fileContent.AppendLine($"        <{campo.Apelido}><![CDATA[]]></{campo.Apelido}>")
                ' E.g. form alias "Pedido" and field "Total" give the access path
                ' "Pedido/Item/Total", which CleanName turns into the name "Item.Total".
                Dim AccessPath As String = $"{FormularioDS.Apelido}/Item/{campo.Apelido}"
                returnValues.Add(New DataSourceReturn With {.AccessPath = AccessPath, .Name = CleanName(AccessPath)})
            End If
        Next
        fileContent.AppendLine("    </Item>")
        fileContent.AppendLine($"</{FormularioDS.Apelido.ToUpper}>")

        FormControl.SaveDataSource(New XMLConfig With {
                                       .Identifier = identifier,
                                       .Provider = "XML",
                                       .Title = txtDSName.Text,
                                       .Content = Convert.ToBase64String(Encoding.GetEncoding("UTF-8").GetBytes(fileContent.ToString)),
                                       .Filename = $"FORM|{FormularioDS.Apelido.ToUpper}|.XML",
                                       .ReturnValues = returnValues
                                   })

        Return True

    End Function

    Private Function SaveFileConfig(identifier As String) As Boolean

        ' lblXMLFileName is only filled from a stored file source, so an empty label plus no
        ' upload means there is no file at all.
        If String.IsNullOrWhiteSpace(uplfile.FileName) AndAlso
            String.IsNullOrWhiteSpace(lblXMLFileName.Text) Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", $"alert('{MngGlossary.GetText("errxmlfile")}');", True)
            Return False
        ElseIf String.IsNullOrWhiteSpace(uplfile.FileName) Then
            ' No new upload but a stored file: rename only and keep the earlier content and return
            ' values.
            Return UpdateFileConfig(identifier)
        End If

        Dim fileContent As String
        Dim xDoc As XmlDocument = New XmlDocument
        Dim NodePaths As StringCollection
        Dim returnValues As List(Of DataSourceReturn)

        Try
            Using sr As StreamReader = New StreamReader(uplfile.FileContent)
                fileContent = sr.ReadToEnd
            End Using
            ' An empty upload is thrown into the catch below so it gets the same logged error and
            ' alert as malformed XML.
            If String.IsNullOrWhiteSpace(fileContent) Then Throw New Exception("File content is empty!")
            xDoc.XmlResolver = Nothing ' WE DO NOT WANT "External Entity References"
            xDoc.LoadXml(fileContent)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Forms.Datasources.XMLFile", ex.ToString, EventCodes.FormsError, Nothing)
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", $"alert('{MngGlossary.GetText("errfilecont")}');", True)
            Return False
        End Try

        ' Each path found in the document becomes one return value, with its name derived by
        ' CleanName.
        NodePaths = Management.XMLTools.GetXPath(xDoc)
        returnValues = New List(Of DataSourceReturn)
        For i = 0 To NodePaths.Count - 1
            returnValues.Add(New DataSourceReturn With {.AccessPath = NodePaths(i), .Name = CleanName(NodePaths(i))})
        Next

        FormControl.SaveDataSource(New XMLConfig With {
                                       .Identifier = identifier,
                                       .Provider = "XML",
                                       .Title = txtDSName.Text,
                                       .Content = Convert.ToBase64String(Encoding.GetEncoding("UTF-8").GetBytes(fileContent)),
                                       .Filename = uplfile.FileName,
                                       .ReturnValues = returnValues
                                   })

        Return True

    End Function

    Private Function UpdateFileConfig(identifier As String) As Boolean

        ' Relies on the current data source being the XMLConfig whose file name filled
        ' lblXMLFileName; only identifier and title can change here.
        Dim config As XMLConfig = CType(FormControl.CurrentDataSource, XMLConfig)

        FormControl.SaveDataSource(New XMLConfig With {
                                       .Identifier = identifier,
                                       .Provider = "XML",
                                       .Title = txtDSName.Text,
                                       .Content = config.Content,
                                       .Filename = config.Filename,
                                       .ReturnValues = config.ReturnValues
                                   })

        Return True

    End Function

    Private Function CleanName(basename As String) As String
        'Retira o ID raiz da consulta para formar o nome do campo
        Dim NamePaths() As String = basename.Split("/"c)
        ' Segments from index 1 on are joined with dots and empty ones skipped; "/ROOT/Item/Nome"
        ' splits with an empty first segment, so it yields "ROOT.Item.Nome". A path with no slash
        ' is returned unchanged.
        If NamePaths.Length > 1 Then
            Dim Cleaneddbname As String = String.Empty
            For i = 1 To UBound(NamePaths)
                If Not String.IsNullOrWhiteSpace(NamePaths(i)) Then
                    If Not String.IsNullOrWhiteSpace(Cleaneddbname) Then
                        Cleaneddbname = $"{Cleaneddbname}.{NamePaths(i)}"
                    Else
                        Cleaneddbname = NamePaths(i)
                    End If
                End If
            Next
            Return Cleaneddbname
        End If

        Return basename
    End Function

#End Region

#Region " Carrega dados "

    Private Sub LoadConfiguration()

        ' A new data source has nothing to restore, so the defaults stay.
        If FormControl.CurrentDataSource Is Nothing Then Return

        Dim config = CType(FormControl.CurrentDataSource, XMLConfig)

        txtDSName.Text = config.Title
        If config.Filename.StartsWith("FORM|") AndAlso config.Filename.EndsWith("|.XML") Then
            rblFileType.SelectedValue = "form"
            ' Looks up the form by the alias held between the pipe markers of the stored file
            ' name.
            Dim Formulario = FormManagement.GetByAlias(Text.GetEnclosedContent(config.Filename, "|", "|", 0, False))
            ' If no form matches that alias, the list stays on the "select form" prompt and saving
            ' will ask for a choice.
            If Formulario IsNot Nothing Then
                ddlXmlForm.SelectedValue = Formulario.Id.ToString
            End If
        Else
            rblFileType.SelectedValue = "file"
            ' Keeping the stored file name here lets a later save without a new upload go through
            ' UpdateFileConfig.
            lblXMLFileName.Text = config.Filename
        End If

        ' Setting SelectedValue in code does not raise SelectedIndexChanged, so the panels are
        ' switched explicitly.
        ShowPanels()

    End Sub

#End Region

End Class
