' Imports a packaged form (.fex) into the area given by the encrypted AREAID query value.
' btnImportar_Click extracts the package into a per-user temporary folder, points child and grid
' controls at local forms, rewrites data-source URLs for the current host and collects each
' control's Acessa and Edita groups into Mapeamentos. After the user chooses between updating and
' creating, btnOK_Click writes the groups back, creates or updates the form record, moves the
' files into a folder named by the form id and deletes the temporary folder. State between these
' postbacks lives in ViewState.
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.AccessManagement.Constants
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.SelbeRa.Toolbox.File
Imports DrataVia.ValdaRex.UI
Imports System.Xml.Serialization
Imports System.IO
Imports DrataVia.SelbeRa.Toolbox.ControlLoader
Imports System.Xml
Imports DrataVia.ServerControls
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace DrataVia.SelbeRa.UI
Partial Public Class FormImport
    Inherits System.Web.UI.Page

#Region "Properties"

    ''' <summary>
    ''' Permission mappings from the imported package, kept in ViewState so the repeater can be
    ''' rebuilt and edited across postbacks; Nothing until an import finds Acessa or Edita entries.
    ''' StateBag.Add replaces an existing value, so each setter in this class simply overwrites.
    ''' </summary>
    Private Property Mapeamentos As ValorMapeamento()
        Get
            Return CType(Me.ViewState("Mapeamentos"), ValorMapeamento())
        End Get
        Set(value As ValorMapeamento())
            Me.ViewState.Add("Mapeamentos", value)
        End Set
    End Property

    ''' <summary>
    ''' Zero when never set. Inside these getters, assigning to the property's own name sets the
    ''' getter's return value and does not call the setter.
    ''' </summary>
    Private Property PortalId As Integer
        Get
            If ViewState("PortalId") Is Nothing Then
                PortalId = 0
            Else
                PortalId = CInt(ViewState("PortalId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("PortalId", Value)
        End Set
    End Property

    Private Property AreaId As Integer
        Get
            If ViewState("AreaId") Is Nothing Then
                AreaId = 0
            Else
                AreaId = CInt(ViewState("AreaId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("AreaId", Value)
        End Set
    End Property

    Private Property UpdateForm As Boolean
        Get
            If ViewState("UpdateForm") Is Nothing Then
                UpdateForm = False
            Else
                UpdateForm = CBool(ViewState("UpdateForm"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("UpdateForm", Value)
        End Set
    End Property

    Private Property TempPath As String
        Get
            If ViewState("TempPath") Is Nothing Then
                TempPath = ""
            Else
                TempPath = CStr(ViewState("TempPath"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("TempPath", Value)
        End Set
    End Property

    Private Property FileName As String
        Get
            If ViewState("FileName") Is Nothing Then
                FileName = ""
            Else
                FileName = CStr(ViewState("FileName"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("FileName", Value)
        End Set
    End Property

#End Region

#Region "Page Load"

    ''' <summary>
    ''' On the first request it checks the caller's admin access to the forms page, decodes AREAID
    ''' and keeps the area and its portal in ViewState for later postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/SelbeRa/Formularios.aspx")

            AreaId = CInt(Library.Encryption.DecNumber(Request("AREAID")))
            Dim objArea = DrataVia.ValdaRex.Management.Area.GetInfo(AreaId)
            PortalId = objArea.Portal.Id
            lblarea.Text = objArea.Portal.Name & " > " & objArea.Name

            TrataRegionalization()

            ' MontarArquivos lists files from the area chosen in areaorigem; AreaId only decides
            ' whether it is called.
            If AreaId > 0 Then MontarArquivos()
        End If

        Page.Title = MngGlossary.GetText("T111")

        ' Every request, postbacks included, stops here when AreaId is below 1.
        If AreaId < 1 Then
            Erro("E32")
            Exit Sub
        End If

        ' When mappings exist, the repeater is rebuilt on each postback. MontaMapeamento first
        ' copies the current AccessList selections into Mapeamentos, so the user's edits are kept.
        If Mapeamentos IsNot Nothing Then
            MontaMapeamento()
        End If
    End Sub

    ''' <summary>
    ''' Captions come from the glossary, except the update, table-generation and yes/no captions,
    ''' which are fixed Portuguese strings.
    ''' </summary>
    Private Sub TrataRegionalization()
        btnBuscar.Text = MngGlossary.GetText("B3")
        lblarquivos.Text = MngGlossary.GetText("T112")
        lblcarregue.Text = MngGlossary.GetText("T113")
        btnImportar.Text = MngGlossary.GetText("B17")

        lblorigem.Text = MngGlossary.GetText("T114")
        lbldestino.Text = MngGlossary.GetText("T115")
        lblnome.Text = MngGlossary.GetText("T116")
        lblApelido.Text = MngGlossary.GetText("T18")
        btnok.Text = MngGlossary.GetText("B1")
        obrnome.Text = MngGlossary.GetText("E30")
        obrapelido.Text = MngGlossary.GetText("E30")
        lblmapeamento.Text = MngGlossary.GetText("T123")

        revApelido.ErrorMessage = MngGlossary.GetText("E28")

        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        btncancelimp.Value = Globalization.Glossary.GetText("cancel", Nothing)
        btncancelimp.Attributes.Add("onclick", "CancelEdit();")


        btnupdateNOK.Text = "Criar novo"
        btnupdateOK.Text = "Atualizar"

        btnGerar.Text = "Sim"
        btnNGerar.Text = "Não"

        lblGerarFormulario.Text = "Deseja gerar a tabela do formulário?"

    End Sub

    ''' <summary>
    ''' Removes every "!" and appends " !", so "Erro!" is shown as "Erro !".
    ''' </summary>
    Private Sub Erro(ByVal pstrMsg As String)
        pstrMsg = pstrMsg.Replace("!", "")
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & pstrMsg & " !');", True)
    End Sub

#End Region

#Region "Buscar Arquivos"

    Private Sub btnBuscar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBuscar.Click
        MontarArquivos()
    End Sub

    ''' <summary>
    ''' Lists the *.fex packages in the source area's Formulario folder, using FILENAME as the text,
    ''' and inserts a prompt with value -1 at index 0. btnImportar_Click therefore treats
    ''' SelectedIndex below 1 as no selection. Nothing changes when no source area is chosen.
    ''' </summary>
    Private Sub MontarArquivos()

        If areaorigem.CurrentArea >= 1 Then
            lstarquivos.DataSource = Library.Folders.List(DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaorigem.CurrentArea) & "Formulario\", "*.fex")
            lstarquivos.DataTextField = "FILENAME"
            lstarquivos.DataBind()
            lstarquivos.Visible = True
            lstarquivos.Items.Insert(0, New ListItem(MngGlossary.GetText("T103"), -1))
        End If
    End Sub

#End Region

#Region "Importar"

    ''' <summary>
    ''' Either an uploaded file or a listed package is required; otherwise E31 is shown.
    ''' </summary>
    Private Sub btnImportar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImportar.Click
        If fupFormFile.PostedFile.FileName = "" And lstarquivos.SelectedIndex < 1 Then
            Erro(MngGlossary.GetText("E31"))
            Exit Sub
        End If

        If AreaId >= 1 Then
            Dim formMapping = New List(Of ValorMapeamento)()
            EmptyChildConfig = ""
            ' EmptyChildConfig is cleared so it reflects only this package. Each user gets their
            ' own temporary folder, for example ...\Formulario\Temp42\ for user 42, which
            ' btnOK_Click later maps to the final folder by replacing "Temp42" with the form id.
            TempPath = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(AreaId) & "Formulario\Temp" & DataTools.CurrentUserId & "\"
            Library.Folders.Create(TempPath, Nothing)

            If fupFormFile.PostedFile.FileName <> "" Then
                ' Slashes become backslashes before GetFileName, so only the last segment of the
                ' client's file name is kept, and the file is saved into the temporary folder.
                FileName = Path.GetFileName(fupFormFile.PostedFile.FileName.Replace("/", "\"))
                FileName = TempPath & FileName
                fupFormFile.PostedFile.SaveAs(FileName)
            Else
                ' A listed package is read in place from the source area, not copied.
                FileName = DrataVia.ValdaRex.Management.Area.GetDataPhysicalPath(areaorigem.CurrentArea) & "Formulario\" & lstarquivos.SelectedItem.Text
            End If

            ' This local variable shadows the objConfFormulario property, so nothing in this
            ' handler reaches ViewState; btnOK_Click rebuilds the struct from FormStruct.xml.
            Dim objConfFormulario As confFormulario
            Dim xmlDoc As New XmlDocument
            Dim xmlDSDoc As New XmlDocument
            ' Neither document resolves external references such as DTDs while loading.
            xmlDoc.XmlResolver = Nothing
            xmlDSDoc.XmlResolver = Nothing
            ' Faz a extrução do formulário
            objConfFormulario = Exportation.Import(FileName, TempPath)

            ' Exportation.Import unpacks the package into TempPath. Nothing means the package
            ' could not be read, and the import stops after an alert and an error event.
            If objConfFormulario Is Nothing Then
                Erro(MngGlossary.GetText("E33"))
                Monitoring.Events.Raise(Monitoring.EventTypes.EventError, "SelbeRa.Import", MngGlossary.GetText("E33"), DrataVia.Monitoring.EventCodes.SelbeRa_Import, Nothing)
                Exit Sub
            End If

            objConfFormulario.PortalID = PortalId
            objConfFormulario.AreaID = AreaId

            Dim xmlNode As XmlNode
            xmlDoc.Load(TempPath & "XMLConfig.xml")

            Dim bChanges As Boolean = False

            xmlNode = xmlDoc.DocumentElement
            Dim modList = New Management.DLModulo().List(DataTools.CurrentUserId, True, False)
            Dim missingForm As Boolean = False
            ' Walks the children of the root's first element and treats them as the form's
            ' controls; btnOK_Click addresses the same controls under Objetos.
            For Each tmpNode As XmlNode In xmlNode.FirstChild.ChildNodes
                If (tmpNode.NodeType = XmlNodeType.Element) Then
                    ' Child and grid controls refer to another form by its alias in Facade.
                    ' Without Facade, the control is added to EmptyChildConfig as "Name
                    ' (Apelido)", comma-separated, e.g. "formchild1 (Itens),formgrid2 (Notas)". A
                    ' Facade alias with no local form stops the loop with E35, so later controls
                    ' are neither renumbered nor mapped.
                    If (tmpNode.Name.ToLower().StartsWith("formchild") OrElse tmpNode.Name.ToLower().StartsWith("formgrid")) Then
                        Dim objDL As New Management.DLFormulario()
                        If (tmpNode.SelectSingleNode("Facade") Is Nothing) Then
                            'The Facade is required for child and empty child forms. 
                            If (Not String.IsNullOrWhiteSpace(EmptyChildConfig)) Then
                                EmptyChildConfig += ","
                            End If
                            EmptyChildConfig += $"{tmpNode.Name} ({tmpNode.SelectSingleNode("Apelido").InnerText})"
                        End If
                        If (tmpNode.SelectSingleNode("Facade") IsNot Nothing AndAlso Not objDL.ExisteApelido(tmpNode.SelectSingleNode("Facade").InnerText, Management.DataTools.CurrentUserId)) Then
                            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Filho", "alert('" & MngGlossary.GetText("E35") & "');", True)
                            missingForm = True
                            Exit For
                        End If

                        ' FormId is renumbered to the local form that has the same alias: package
                        ' id 12 with local id 57 becomes 57, and bChanges causes the file to be
                        ' saved back.
                        If tmpNode.SelectSingleNode("FormId") IsNot Nothing AndAlso tmpNode.SelectSingleNode("Facade") IsNot Nothing Then

                            Dim objFormInfo = objDL.GetInfo_Apelido(tmpNode.SelectSingleNode("Facade").InnerText, Management.DataTools.CurrentUserId)

                            If CInt(tmpNode.SelectSingleNode("FormId").InnerText) <> objFormInfo.Id Then
                                bChanges = True
                                tmpNode.SelectSingleNode("FormId").InnerText = CStr(objFormInfo.Id)
                            End If
                        End If
                    End If

                    ' retorna o valor do item Acessa
                    Dim acesso = tmpNode.SelectSingleNode("Acessa")
                    ' Each element with Acessa yields an Acesso=True mapping and each with Edita
                    ' an Acesso=False mapping, so a control with both yields two. Groups are
                    ' decrypted here and encrypted again in btnOK_Click; these controls are
                    ' expected to have Apelido and Tipo children.
                    If acesso IsNot Nothing Then
                        formMapping.Add(New ValorMapeamento() With
                                       {
                                        .Acesso = True,
                                        .Grupos = Library.Encryption.DecQueryStr(acesso.InnerText),
                                        .NomeCampo = tmpNode.SelectSingleNode("Apelido").InnerText.Trim,
                                        .NomeControle = tmpNode.Name.Trim,
                                        .TipoCampo = tmpNode.SelectSingleNode("Tipo").InnerText.Trim
                                        })
                    End If
                    ' retorna o valor do item edita
                    Dim edita = tmpNode.SelectSingleNode("Edita")
                    If edita IsNot Nothing Then
                        formMapping.Add(New ValorMapeamento() With
                                        {
                                            .Acesso = False,
                                            .Grupos = Library.Encryption.DecQueryStr(edita.InnerText),
                                            .NomeCampo = tmpNode.SelectSingleNode("Apelido").InnerText.Trim,
                                            .NomeControle = tmpNode.Name.Trim,
                                            .TipoCampo = tmpNode.SelectSingleNode("Tipo").InnerText.Trim
                                            })
                    End If

                End If

            Next
            If (bChanges) Then
                xmlDoc.Save(TempPath & "XMLConfig.xml")
            End If

            '
            ' Make the same checks regarding a webservice reference to the current setup (the webservice references the domain directly).
            '
            Try
                ' A package without XMLDatasources.xml is accepted, because the
                ' FileNotFoundException below is ignored.
                xmlDSDoc.Load(TempPath & "XMLDatasources.xml")

                xmlNode = xmlDSDoc.DocumentElement

                ' A formula-service URL pointing at another host keeps its path but takes the
                ' current request's scheme and host, so any port or query is not carried over.
                ' Other web-service URLs that start with "/" become absolute on the current host.
                For Each dr In xmlNode.ChildNodes
                    If dr.Name = "DATASOURCE" Then
                        Dim ds_type As XmlAttribute = dr.Attributes("TYPE")
                        If ds_type IsNot Nothing AndAlso ds_type.Value = "WEBSERVICE" Then
                            ds_type = dr.Attributes("SUBTYPE")
                            If ds_type IsNot Nothing AndAlso ds_type.Value = "FORMULA" Then
                                Dim ds_url As XmlAttribute
                                ds_url = dr.Attributes("URL")
                                If ds_url IsNot Nothing AndAlso ds_url.Value.Contains("SelbeRaFormulas.asmx") Then
                                    Dim imported = New Uri(ds_url.Value)
                                    If imported.Host <> Request.Url.Host Then
                                        Dim current = New Uri(Request.Url.Scheme & "://" & Request.Url.Host & imported.AbsolutePath)
                                        dr.Attributes("URL").Value = current.ToString()
                                        bChanges = True
                                    End If
                                End If
                            Else
                                Dim ds_url As XmlAttribute = dr.Attributes("URL")
                                If ds_url IsNot Nothing AndAlso ds_url.Value.StartsWith("/") Then
                                    Dim current = New Uri(Request.Url.Scheme & "://" & Request.Url.Host & ds_url.Value)
                                    dr.Attributes("URL").Value = current.ToString()
                                    bChanges = True
                                End If
                            End If
                        End If
                    End If

                Next dr

                ' bChanges may already be True from the config loop, in which case this file is
                ' saved even when no URL changed.
                If (bChanges) Then
                    xmlDSDoc.Save(TempPath & "XMLDatasources.xml")
                End If
            Catch ex As IO.FileNotFoundException
            End Try

            ' Adcionando os valores de mapeamento na lista
            If (formMapping.Any) Then
                ' Mapeamentos is assigned only when this package produced at least one mapping.
                Mapeamentos = formMapping.ToArray
            End If

            ' Monta o mapeamento do formulário disponível para amanho cliente
            MontaMapeamento()
            fupFormFile.Dispose()

            ' A missing child form sends the user back to file selection and clears the mappings.
            If (missingForm) Then
                '
                ' Handle missing sub forms
                '
                pnlselecao.Visible = True
                pnldetalhes.Visible = False
                LimpaCampos()
            Else
                '
                ' Management of update or add (proceed normally with form import by Name and Apelido)
                '
                pnlselecao.Visible = False
                ' An existing form with the same alias in this area leads to the update-or-create
                ' prompt. A match in another area goes straight to the details panel, where
                ' btnOK_Click's ExisteApelido check can still reject the alias with E34.
                Dim objFormInfo = New Management.DLFormulario().GetInfo_Apelido(objConfFormulario.Apelido, DrataVia.ValdaRex.Management.Settings.CurrentUser.Id)
                If (objFormInfo.Id > 0 AndAlso objFormInfo.AreaID = AreaId) Then
                    txtNome.Text = objConfFormulario.Titulo
                    txtApelido.Text = objConfFormulario.Apelido
                    pnlUpdate.Visible = True
                    lblupdate.Text = $"O formulário {Server.HtmlEncode(objConfFormulario.Apelido)} já existe, deseja atualizá-lo?"
                Else
                    txtNome.Text = objConfFormulario.Titulo
                    txtApelido.Text = objConfFormulario.Apelido
                    pnldetalhes.Visible = True
                    configimport.Visible = True
                    btnok.Enabled = True
                End If
            End If
            AddDescription()
        End If
    End Sub

    Private Sub AddDescription()
        phDetails.Visible = True
        lblimpFileTitle.Text = MngGlossary.GetText("T117")
        lblimpFileName.Text = FileName
        lblOriNameTitle.Text = MngGlossary.GetText("T118")
        lblOriName.Text = txtNome.Text
        lblOriAliasTitle.Text = MngGlossary.GetText("T18")
        lblOriAlias.Text = txtApelido.Text
    End Sub

    ''' <summary>
    ''' Creates a copy: the glossary prefixes T119 and T124 are put before the name and the alias,
    ''' and the alias is then cut to 15 characters. For example, a 3-character prefix with a
    ''' 14-character alias loses the alias's last 2 characters.
    ''' </summary>
    Private Sub btnupdateNOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnupdateNOK.Click
        txtNome.Text = MngGlossary.GetText("T119") & txtNome.Text
        txtApelido.Text = Left(MngGlossary.GetText("T124") & txtApelido.Text, 15)
        pnldetalhes.Visible = True
        pnlUpdate.Visible = False
        configimport.Visible = True
        btnok.Enabled = True
    End Sub

    ''' <summary>
    ''' Updates the existing form. The name and alias are locked so that btnOK_Click looks up the
    ''' same alias, and UpdateForm selects the update branch there.
    ''' </summary>
    Private Sub btnupdateOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnupdateOK.Click
        txtNome.Enabled = False
        txtApelido.Enabled = False
        UpdateForm = True
        pnldetalhes.Visible = True
        pnlUpdate.Visible = False
        configimport.Visible = True
        btnok.Enabled = True
    End Sub

#End Region

#Region "Mapeamento de Permissões"
    ''' <summary>
    ''' UpdateMappings must run before rebinding, because DataBind recreates the rows from
    ''' Mapeamentos and would drop selections not yet copied back.
    ''' </summary>
    Private Sub MontaMapeamento()
        UpdateMappings()
        trmapeamento.Visible = False
        rptMapeamento.Visible = False
        If (Mapeamentos IsNot Nothing) Then
            trmapeamento.Visible = True
            rptMapeamento.Visible = True
            rptMapeamento.DataSource = Mapeamentos
            rptMapeamento.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Each row's hidden hidId holds the mapping's UniqueValue, which is used to find the mapping
    ''' and store that row's selected groups in it. UniqueValue must be unique among the mappings,
    ''' because First takes the earliest match and throws when there is none.
    ''' </summary>
    Private Sub UpdateMappings()
        If rptMapeamento.Items.Count > 0 Then
            For Each ri In rptMapeamento.Items
                Dim dt As HtmlControls.HtmlInputHidden = ri.FindControl("hidId")
                Dim map = (From m In Mapeamentos
                            Where m.UniqueValue = dt.Value Select m).First
                Dim list As AccessList = ri.FindControl("listaAcesso")
                map.Grupos = list.SelectedValues
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each row is labelled "Field [Type] - " plus glossary text T19 for access mappings or T23 for
    ''' edit mappings. The AccessList receives its selected groups and the portal as owner before
    ''' Initialize runs.
    ''' </summary>
    Private Sub rptMapeamento_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptMapeamento.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim dr As ValorMapeamento = CType(e.Item.DataItem, ValorMapeamento)

            Dim lblFieldName As Label = e.Item.FindControl("lblFieldName")
            lblFieldName.Text = $"{dr.NomeCampo} [{dr.TipoCampo}]"

            If dr.Acesso Then
                lblFieldName.Text &= $" - {MngGlossary.GetText("T19")}" 'Acessa
            Else
                lblFieldName.Text &= $" - {MngGlossary.GetText("T23")}" 'Edita
            End If
            Dim list As AccessList = e.Item.FindControl("listaAcesso")
            list.SelectedValues = dr.Grupos
            list.Owner = PortalId
            list.Initialize()

            CType(e.Item.FindControl("hidId"), HtmlControls.HtmlInputHidden).Value = dr.UniqueValue

        End If
    End Sub

#End Region

#Region "Ok do Mapeamento"

    ''' <summary>
    ''' Removing the ViewState entry makes Mapeamentos Nothing, and unbinding empties the repeater,
    ''' so UpdateMappings finds no rows.
    ''' </summary>
    Private Sub LimpaCampos()
        phDetails.Visible = False
        ViewState.Remove("Mapeamentos")
        rptMapeamento.DataSource = Nothing
        rptMapeamento.DataBind()
    End Sub

    ''' <summary>
    ''' The imported form definition, kept in ViewState so btnGerar_Click can read its portal and
    ''' area after btnOK_Click. An empty confFormulario is returned when it is unset.
    ''' </summary>
    Private Property objConfFormulario As confFormulario
        Get
            If ViewState("objConfFormulario") Is Nothing Then
                objConfFormulario = New DrataVia.SelbeRa.Structs.confFormulario
            Else
                objConfFormulario = CType(ViewState("objConfFormulario"), confFormulario)
            End If
        End Get
        Set(ByVal Value As confFormulario)
            ViewState.Add("objConfFormulario", Value)
        End Set
    End Property

    ''' <summary>
    ''' Result of btnOK_Click, kept for btnGerar_Click: the new or updated form id when positive, 0
    ''' after a failure, and -10 when the alias is already taken.
    ''' </summary>
    Private Property intFormId As Integer
        Get
            If ViewState("intFormId") Is Nothing Then
                intFormId = 0
            Else
                intFormId = CInt(ViewState("intFormId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("intFormId", Value)
        End Set
    End Property

    ''' <summary>
    ''' Finishes the import from the files btnImportar_Click extracted to TempPath, then picks the
    ''' next panel from the value of intFormId.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click

        Dim objDL As Management.DLFormulario
        Dim xmlDoc As New XmlDocument
        Dim strOldApelido As String
        Dim strOldTitulo As String
        Dim intOldFormId As Integer

        Dim strFileContent As String
        Dim strXMLLayout As String

        intFormId = 0

        Try
            ' The struct is reloaded from FormStruct.xml rather than kept from the import step,
            ' and GetConfFormulario gives it the page's area and portal.
            objConfFormulario = New DrataVia.SelbeRa.Structs.confFormulario

            'Carga as informações do formulário para edição
            objConfFormulario = GetConfFormulario(TempPath)
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(TempPath & "XMLConfig.xml")

            If xmlDoc IsNot Nothing AndAlso objConfFormulario IsNot Nothing Then

                ' Each mapping finds its control under Objetos by control name. The groups are
                ' encrypted back into Acessa or Edita, and a mapping left with no groups removes
                ' that element from the control.
                If Mapeamentos?.Any Then
                    For Each map In Mapeamentos
                        Dim control As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("Objetos/" & map.NomeControle)

                        If map.Acesso Then
                            Dim acesso As XmlNode = control.SelectSingleNode("Acessa")
                            If Not String.IsNullOrWhiteSpace(map.Grupos) Then
                                acesso.InnerText = Library.Encryption.EncQueryStr(map.Grupos)
                            Else
                                control.RemoveChild(acesso)
                            End If
                        Else
                            Dim edita As XmlNode = control.SelectSingleNode("Edita")
                            If Not String.IsNullOrWhiteSpace(map.Grupos) Then
                                edita.InnerText = Library.Encryption.EncQueryStr(map.Grupos)
                            Else
                                control.RemoveChild(edita)
                            End If

                        End If

                    Next

                End If

                objDL = New Management.DLFormulario

                ' The package's alias, title and id are kept before the text-box values replace
                ' them. The old alias drives the content and file-name replacements, and the old
                ' id drives the layout rewrite.
                strOldApelido = objConfFormulario.Apelido
                strOldTitulo = objConfFormulario.Titulo
                intOldFormId = objConfFormulario.Id

                objConfFormulario.Apelido = txtApelido.Text
                objConfFormulario.Titulo = txtNome.Text

                If UpdateForm = False Then
                    ' A new form may not reuse an existing alias. Setting intFormId to -10 keeps
                    ' TempPath (see Finally) and the current panels, so the user can enter another
                    ' alias and press OK again.
                    If objDL.ExisteApelido(txtApelido.Text, DataTools.CurrentUserId) = True Then
                        Page.ClientScript.RegisterStartupScript(GetType(String), "Filho", "alert('" & MngGlossary.GetText("E34") & "');", True)
                        intFormId = -10
                    Else
                        xmlDoc.Save(TempPath & "XMLConfig.xml")

                        'Salva os arquivos na pasta do portal
                        For Each strArchive As String In Directory.GetFiles(TempPath)
                            ' In every extracted file except the package and FormStruct.xml, each
                            ' occurrence of the old alias in the content is replaced with the new
                            ' alias.
                            If strArchive.IndexOf(".fex") <= 0 AndAlso strArchive.ToLower.IndexOf("formstruct.xml") = -1 Then
                                strFileContent = Toolbox.File.Read(strArchive, DataTools.CurrentUserId)
                                strFileContent = Replace(strFileContent, strOldApelido, txtApelido.Text)
                                Toolbox.File.Write(strArchive, strFileContent, DataTools.CurrentUserId)
                            End If
                        Next
                        ' The record is added only after the file contents are rewritten; Add
                        ' returns the new id used for the folder and the layout.
                        intFormId = objDL.Add(objConfFormulario, DataTools.CurrentUserId)

                        strXMLLayout = Toolbox.File.Read(TempPath & "XMLLayout.xml", DataTools.CurrentUserId)
                        strXMLLayout = WriteLayoutId(intOldFormId, intFormId, strXMLLayout)
                        Toolbox.File.Write(TempPath & "XMLLayout.xml", strXMLLayout, DataTools.CurrentUserId)

                        ' The final folder is the temp path with "Temp{user id}" replaced by the
                        ' id, so ...\Formulario\Temp42\ becomes ...\Formulario\137\.
                        Library.Folders.Create(Replace(TempPath, "Temp" & DataTools.CurrentUserId, intFormId), Nothing)

                        ' XML files (except FormStruct.xml) and then SQL files are moved there.
                        ' The alias is replaced only in the file name after the last backslash, so
                        ' "...\Temp42\Clientes.sql" with the new alias Vendas becomes
                        ' "...\137\Vendas.sql".
                        For Each strFile As String In Directory.GetFiles(TempPath, "*.xml")
                            If strFile.ToLower.IndexOf("formstruct.xml") = -1 Then
                                Dim filePath As String = String.Empty
                                Dim strTIPOServidor As String = strFile
                                Dim intPOSInvertida As Integer = strTIPOServidor.LastIndexOf("\")
                                filePath = String.Format("{0}{1}", strTIPOServidor.Substring(0, intPOSInvertida), strTIPOServidor.Substring(intPOSInvertida).Replace(strOldApelido, txtApelido.Text))
                                filePath = filePath.Replace("Temp" & DataTools.CurrentUserId, intFormId)
                                IO.File.Move(strFile, filePath)
                            End If
                        Next

                        For Each strFile As String In Directory.GetFiles(ViewState("TempPath"), "*.sql")
                            Dim filePath As String = String.Empty
                            Dim strTIPOServidor As String = strFile
                            Dim intPOSInvertida As Integer = strTIPOServidor.LastIndexOf("\")
                            filePath = String.Format("{0}{1}", strTIPOServidor.Substring(0, intPOSInvertida), strTIPOServidor.Substring(intPOSInvertida).Replace(strOldApelido, txtApelido.Text))
                            filePath = filePath.Replace("Temp" & DataTools.CurrentUserId, intFormId)
                            IO.File.Move(strFile, filePath)
                        Next
                    End If
                Else
                    ' An update keeps the existing record's id, area and portal, found through the
                    ' locked alias, and overwrites its definition.
                    Dim objFormInfo = objDL.GetInfo_Apelido(objConfFormulario.Apelido, DataTools.CurrentUserId)
                    objConfFormulario.Id = objFormInfo.Id
                    objConfFormulario.AreaID = objFormInfo.AreaID
                    objConfFormulario.PortalID = objFormInfo.PortalID
                    intFormId = objConfFormulario.Id

                    objDL.Update(objConfFormulario, DataTools.CurrentUserId)

                    xmlDoc.Save(TempPath & "XMLConfig.xml")
                    Library.Folders.Create(Replace(TempPath, "Temp" & DataTools.CurrentUserId, intFormId), Nothing)

                    strXMLLayout = Toolbox.File.Read(TempPath & "XMLLayout.xml", DataTools.CurrentUserId)
                    strXMLLayout = WriteLayoutId(intOldFormId, intFormId, strXMLLayout)
                    Toolbox.File.Write(TempPath & "XMLLayout.xml", strXMLLayout, DataTools.CurrentUserId)

                    ' Each target is deleted before the move because File.Move does not overwrite,
                    ' and File.Delete does nothing when the target is missing. File names keep the
                    ' alias unchanged here.
                    For Each strFile As String In Directory.GetFiles(TempPath, "*.xml")
                        If strFile.ToLower.IndexOf("formstruct.xml") = -1 Then
                            IO.File.Delete(Replace(strFile, "Temp" & DataTools.CurrentUserId, intFormId))
                            IO.File.Move(strFile, Replace(strFile, "Temp" & DataTools.CurrentUserId, intFormId))
                        End If
                    Next

                    For Each strFile As String In Directory.GetFiles(ViewState("TempPath"), "*.sql")
                        IO.File.Delete(Replace(strFile, "Temp" & DataTools.CurrentUserId, intFormId))
                        IO.File.Move(strFile, Replace(strFile, "Temp" & DataTools.CurrentUserId, intFormId))
                    Next

                    ' Updated forms regenerate their script immediately. New forms instead show
                    ' pnlFinalizar, and btnGerar_Click can run the same call later.
                    Dim objScript As New Engine.Scripts
                    objScript.MontaScript(intFormId, Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, intFormId, DataTools.CurrentUserId, True))
                End If
            End If

        Catch ex As Exception
            ' Any failure is logged and sets intFormId to 0, which resets the page to file
            ' selection below.
            Monitoring.Events.Raise(Monitoring.EventTypes.EventError, "SelbeRa.Import", ex.ToString, DrataVia.Monitoring.EventCodes.SelbeRa_Import, Nothing)
            intFormId = 0
        Finally
            ' The temporary folder is deleted after both success and failure, but kept after the
            ' duplicate-alias result so a retry can reuse it.
            If intFormId <> -10 And TempPath <> "" Then Library.Folders.Delete(TempPath, Nothing)
        End Try

        ' Child controls without Facade trigger the E41 alert listing them, JavaScript-encoded,
        ' after which the dialog window closes and the parent grid refreshes without showing
        ' pnlFinalizar.
        If intFormId > 0 AndAlso Not String.IsNullOrWhiteSpace(EmptyChildConfig) Then
            Page.ClientScript.RegisterStartupScript(
                    Page.GetType(),
                    "Filho",
                    $"alert('{System.Web.HttpUtility.JavaScriptStringEncode(String.Format(MngGlossary.GetText("E41"), EmptyChildConfig))}');GetRadWindow().Close();GetRadWindow().BrowserWindow.refreshGrid();",
                    True)
        ElseIf intFormId > 0 Then
            pnlFinalizar.Visible = True
            pnldetalhes.Visible = False
        Else
            If intFormId <> -10 Then
                LimpaCampos()
                pnlselecao.Visible = True
                pnldetalhes.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deserializes FormStruct.xml from the given folder, closing the reader even when
    ''' deserialization throws, then overwrites AreaID and PortalID with the page's target values.
    ''' </summary>
    Private Function GetConfFormulario(ByVal pstrPathFolderTemp As String) As DrataVia.SelbeRa.Structs.confFormulario
        Dim srr As New StreamReader(pstrPathFolderTemp & "FormStruct.xml")
        Dim objConfForm As New confFormulario

        ' extrai o ConfFormulário do xml 
        Dim serializer As New XmlSerializer(objConfForm.GetType)
        Try
            objConfForm = CType(serializer.Deserialize(srr), confFormulario)
        Finally
            srr.Close()
        End Try

        objConfForm.AreaID = AreaId
        objConfForm.PortalID = PortalId

        Return objConfForm
    End Function

    ' Escreve o layoutId pegando o código armazenado com o Id antigo e, modificado para o id novo.
    Private Function WriteLayoutId(ByVal intCodigoAntigo As Integer, ByVal intFormId As Integer, ByVal layoutStr As String) As String
        ' Returns the layout with XmlConvert name escapes decoded, formid="old" replaced by
        ' formid="new" (formid="12" becomes formid="137") and scheme and host removed before
        ' /WFResources. If the result does not parse as XML, it is rebuilt page by page instead.
        Dim blnWasError As Boolean = False
        Dim xmlLayoutDoc As New XmlDocument

        layoutStr = XmlConvert.DecodeName(layoutStr)
        ' Faz a troca do ID antigo pelo novo ID
        layoutStr = Replace(layoutStr, "formid=""" & intCodigoAntigo & """", "formid=""" & intFormId & """")

        ' FixImportLayout takes the string ByRef and rewrites layoutStr in place.
        FixImportLayout(layoutStr)

        Try
            'carrega o xml no xmldocument
            xmlLayoutDoc.XmlResolver = Nothing
            ' The document is loaded only to test whether the text is well-formed; it is not used
            ' afterwards.
            xmlLayoutDoc.LoadXml(layoutStr) 'Decode nao esta funcionando (<> NAO VIRA <)
        Catch ex As Exception
            blnWasError = True
        Finally
            Try
                Dim strNewLayoutStr As String

                ' The rebuild assumes the text starts with the 7-character "<PAGES>" and that each
                ' child wraps its content in CDATA. For "<PAGES><P1><![CDATA[abc]]></P1></PAGES>",
                ' the page name is P1 and the content "abc" is EncodeName-escaped and rewrapped.
                ' The loop then skips past "</P1>" (name length + 3) and stops when no "<"
                ' remains.
                If blnWasError Then
                    strNewLayoutStr = "<PAGES>"
                    Dim strExtract As String = layoutStr.Substring(7, layoutStr.LastIndexOf("</PAGES>") - 7)
                    While strExtract.IndexOf("<") > -1
                        Dim strPagePosition As String = strExtract.Substring(strExtract.IndexOf("<") + 1, strExtract.IndexOf(">") - strExtract.IndexOf("<") - 1)
                        Dim strPage As String = strExtract.Substring(strExtract.IndexOf("<![CDATA[") + 9, strExtract.IndexOf("</" + strPagePosition + ">") - (strExtract.IndexOf("<![CDATA[") + 9))
                        strPage = strPage.Substring(0, strPage.LastIndexOf("]]>"))
                        strNewLayoutStr &= $"{Environment.NewLine}<{strPagePosition}>{Environment.NewLine}<![CDATA[{XmlConvert.EncodeName(strPage)}]]>{Environment.NewLine}</{strPagePosition}>"

                        strExtract = strExtract.Substring(strExtract.IndexOf("</" + strPagePosition + ">") + strPagePosition.Length + 3)
                    End While
                    strNewLayoutStr &= $"{Environment.NewLine}</PAGES>"
                    layoutStr = strNewLayoutStr
                End If
            Catch ex As Exception
                ' A failed rebuild is logged and alerted, and the layout is returned as it was
                ' before the rebuild.
                Monitoring.Events.Raise(Monitoring.EventTypes.EventError, "SelbeRa.Import", $"{MngGlossary.GetText("E33")}{ Environment.NewLine}{ex.ToString}", DrataVia.Monitoring.EventCodes.SelbeRa_Import, Nothing)
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{MngGlossary.GetText("E33")}');", True)
            End Try
        End Try
        Return layoutStr
    End Function

    ''' <summary>
    ''' Removes absolute references to the form's domain. 
    ''' </summary>
    ''' <param name="formLayout">The XLMLayout.xml content.</param>
    Friend Sub FixImportLayout(ByRef formLayout As String)
        Dim rgx = New System.Text.RegularExpressions.Regex("https?://[^/]+(?=/WFResources)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        formLayout = rgx.Replace(formLayout, "")
    End Sub

#End Region

#Region "Gerar Formulário"

    ''' <summary>
    ''' Generates the table script for the form saved by btnOK_Click, using intFormId and
    ''' objConfFormulario from ViewState, then closes the dialog window and refreshes the parent
    ''' grid.
    ''' </summary>
    Private Sub btnGerar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGerar.Click
        Dim objScript As New Engine.Scripts
        objScript.MontaScript(intFormId, Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, intFormId, DataTools.CurrentUserId, True))

        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "alert('Tabela gerada com sucesso. Para finalizar a importação entre no formulário e clique em Gerar Formulário.');GetRadWindow().Close();GetRadWindow().BrowserWindow.refreshGrid();", True)
    End Sub

    ''' <summary>
    ''' Closes without generating anything; the message tells the user to generate the form later.
    ''' </summary>
    Private Sub btnNGerar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNGerar.Click
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "alert('Para finalizar a importação entre no formulário e clique em Gerar Formulário.');GetRadWindow().Close();GetRadWindow().BrowserWindow.refreshGrid();", True)
    End Sub

#End Region

    ''' <summary>
    ''' Serializable so that an array of mappings can be stored in ViewState.
    ''' </summary>
    <Serializable>
    Public Class ValorMapeamento
        Public Property NomeControle As String
        Public Property NomeCampo As String
        Public Property TipoCampo As String
        Public Property Acesso As Boolean
        Public Property Grupos As String


        ''' <summary>
        ''' Identifies a mapping by field alias and kind, e.g. "Nome.True" for access and
        ''' "Nome.False" for edit, so a control's two mappings stay distinct. It is written to hidId
        ''' and matched in UpdateMappings.
        ''' </summary>
        Public ReadOnly Property UniqueValue As String
            Get
                Return $"{NomeCampo}.{Acesso}"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Child form controls of the imported form that have no Facade reference.
    ''' </summary>
    Private Property EmptyChildConfig As String
        Get
            ' btnImportar_Click resets it for each import and btnOK_Click reads it after saving;
            ' it lives in ViewState because the two run on different postbacks.
            If (ViewState("EmptyChildConfig") Is Nothing) Then
                EmptyChildConfig = ""
            Else
                EmptyChildConfig = CStr(ViewState("EmptyChildConfig"))
            End If
        End Get
        Set(value As String)
            ViewState.Add("EmptyChildConfig", value)
        End Set
    End Property


End Class
End Namespace
