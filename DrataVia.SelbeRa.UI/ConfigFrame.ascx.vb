' Shows and edits the settings of one control on a form being designed, keeping them in a
' per-user, per-form configuration XML file on disk. Page_Load resolves the form ID and checks it
' against the "Id" in the referring URL's query. It reads the selected control's name, item, type
' and action from ampersand-separated key=value pairs in the hidden field, then makes sure the
' file exists and deletes or creates the control's node. It then shows the panels that fit the
' type, fills the inputs from the node, and wires client handlers that call AtualizaXML with the
' control name, a property name, the element and the form ID. Creating a node also rebuilds the
' form's page markup from the editor content and the Pages dictionary kept in ViewState, and all
' steps share the objXML document, so they depend on the order Page_Load calls them in.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web.SessionState.HttpSessionState
Imports DrataVia.SelbeRa.Management.DataTools
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management.Database
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Controls

Imports DrataVia.SelbeRa.Management.Ferramentas
Imports Telerik.Web.UI


Imports DrataVia.SelbeRa.Management.Ferramentas.Diretorios

Imports System.Xml

Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Management.DLFormulario

Imports System.IO
Imports DrataVia.Library

Namespace DrataVia.SelbeRa.UI
Partial Class ConfigFrame
    Inherits System.Web.UI.UserControl

    Private TipoControle As String
    ''' <summary>
    ''' Backing field for FormID; zero means no form has been resolved yet.
    ''' </summary>
    Private intFormID As Integer

    ''' <summary>
    ''' Page_Load fills this from the encrypted FormID query value only while it is still zero, and
    ''' stops if it stays zero, so a value set by the host page takes precedence.
    ''' </summary>
    Public Property FormID() As Integer
        Get
            Return intFormID
        End Get
        Set(ByVal Value As Integer)
            intFormID = Value
        End Set
    End Property

    Private intAreaID As Integer
    ''' <summary>
    ''' Set in Page_Load from the form's stored info. Together with PortalID, FormID and the current
    ''' user, it picks the configuration file path used by every read and save here.
    ''' </summary>
    Public Property AreaID() As Integer
        Get
            Return intAreaID
        End Get
        Set(ByVal Value As Integer)
            intAreaID = Value
        End Set
    End Property

    Private intPortalID As Integer
    ''' <summary>
    ''' Set from the form's stored info before any file path is built, so it must be assigned before
    ''' GerarXML, CarregaPropriedades or any save runs.
    ''' </summary>
    Public Property PortalID() As Integer
        Get
            Return intPortalID
        End Get
        Set(ByVal Value As Integer)
            intPortalID = Value
        End Set
    End Property

    Private strControle As String
    ''' <summary>
    ''' Name of the control being configured, taken from the "ObjectName" pair of the hidden field.
    ''' It is used directly as an XML element name and inside client script, so it must be a valid
    ''' XML name; XmlDocument.CreateElement rejects names that are not.
    ''' </summary>
    Public Property ControleId() As String
        Get
            Return strControle
        End Get
        Set(ByVal Value As String)
            strControle = Value
        End Set
    End Property

    Private strTipo As String
    ''' <summary>
    ''' Control type from the "Type" pair. PropriedadesControle matches it case-insensitively, while
    ''' GeraNodeControle and TrataRegionalization compare several values exactly as spelled
    ''' ("TextBox", "Label", "CheckBox"), so the casing sent by the client decides which defaults
    ''' are written.
    ''' </summary>
    Public Property Tipo() As String
        Get
            Return strTipo
        End Get
        Set(ByVal Value As String)
            strTipo = Value
        End Set
    End Property

    Private strModItem As String
    ''' <summary>
    ''' Taken from the "ModItemId" pair; it is only written into the ModItemID node of a newly
    ''' created control entry.
    ''' </summary>
    Public Property ModItem() As String
        Get
            Return strModItem
        End Get
        Set(ByVal Value As String)
            strModItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Document shared by Page_Load, RemoverNode, GeraNodeControle and CarregaPropriedades; each of
    ''' them saves or reloads the same per-user file path.
    ''' </summary>
    Dim objXML As New XmlDocument

    ''' <summary>
    ''' Action from the "Acao" pair; the value "Deletar" makes Page_Load remove the control's node
    ''' instead of showing its settings.
    ''' </summary>
    Private Acao As String

#Region " Propriedade de multiPagina "
    ''' <summary>
    ''' Page number mapped to that page's HTML, kept in ViewState so it survives postbacks. The
    ''' getter always guarantees key 1 exists, and AtualizaLayout treats an empty page 1 as the sign
    ''' that the pages have not been fetched yet.
    ''' </summary>
    Public Property Pages As Dictionary(Of Int32, String)
        Get
            ' The first read on a fresh ViewState seeds {1: ""} and stores it, so later reads
            ' return the same dictionary instance.
            If (Me.ViewState("Pages") Is Nothing) Then
                Dim x As New Dictionary(Of Int32, String)
                x.Add(1, "")
                Me.ViewState.Add("Pages", x)
            End If

            Return DirectCast(Me.ViewState("Pages"), Dictionary(Of Int32, String))
        End Get
        Set(ByVal value As Dictionary(Of Int32, String))
            Me.ViewState.Add("Pages", value)
        End Set
    End Property
#End Region


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Hidden by default; it is shown only after a control has been resolved and loaded
            ' completely. ConfigFrame_PreRender then shows the "no selection" text whenever it
            ' stays hidden.
            pnlPagina.Visible = False
            Dim dbForm As DLFormulario
            Dim newForm As New confFormulario
            ' All form-dependent work needs a referrer that carries a query string. Without one,
            ' only the localized texts, the client handlers and the cache headers are applied.
            If HttpContext.Current.Request.UrlReferrer IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.UrlReferrer.Query) Then
                ' The referring page's "Id" query value is decrypted so it can be compared with
                ' the form this frame was asked to configure.
                Dim tmpFormID As Integer = Encryption.DecNumber(System.Web.HttpUtility.ParseQueryString(HttpContext.Current.Request.UrlReferrer.Query)("Id"))
                If FormID = 0 AndAlso Request.QueryString("FormID") IsNot Nothing Then
                    FormID = Encryption.DecNumber(Request.QueryString("FormID"))
                End If
                ' Both IDs known but different: an alert is registered and the method returns at
                ' once. That also skips TrataRegionalization, Atribuicoes and the cache headers
                ' below.
                If FormID > 0 AndAlso tmpFormID > 0 AndAlso FormID <> tmpFormID Then
                    System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType, "alert", String.Format("alert('{0}');", MngGlossary.GetText("E42")), True)
                    Exit Sub
                End If
                If FormID = 0 Then
                    Exit Sub
                End If
                dbForm = New DLFormulario
                ' The stored form info supplies the portal and area used for file paths, and the
                ' Apelido used when deleting a node and checking for existing fields.
                newForm = dbForm.GetInfo_FormID(FormID, CurrentUserId)

                PortalID = newForm.PortalID
                AreaID = newForm.AreaID

                ' Expected format, for example "ObjectName=txt1p1&Type=TextBox&ModItemId=5&Acao=".
                ' Each pair must contain "=", because IndexOf returns -1 otherwise and Substring
                ' throws; the outer Catch then logs it and the rest of the load is skipped.
                ' Unknown keys are ignored.
                If Not String.IsNullOrWhiteSpace(txtHidden.Value) Then
                    Dim x() As String = txtHidden.Value.Split("&")
                    For i As Integer = 0 To x.Length - 1
                        If x(i).Substring(0, x(i).IndexOf("=")).Equals("ObjectName", StringComparison.OrdinalIgnoreCase) Then
                            ControleId = x(i).Substring(x(i).IndexOf("=") + 1)
                            ' A control name carrying this tag ends the whole load right there,
                            ' before any file access or the later setup steps.
                            If ControleId.Contains("RADEDITORSAVEDTAG") Then
                                Exit Sub
                            End If
                        ElseIf x(i).Substring(0, x(i).IndexOf("=")).Equals("ModItemId", StringComparison.OrdinalIgnoreCase) Then
                            ModItem = x(i).Substring(x(i).IndexOf("=") + 1)
                        ElseIf x(i).Substring(0, x(i).IndexOf("=")).Equals("Type", StringComparison.OrdinalIgnoreCase) Then
                            Tipo = x(i).Substring(x(i).IndexOf("=") + 1)
                        ElseIf x(i).Substring(0, x(i).IndexOf("=")).Equals("Acao", StringComparison.OrdinalIgnoreCase) Then
                            Acao = x(i).Substring(x(i).IndexOf("=") + 1)
                        End If
                    Next

                    If Not String.IsNullOrWhiteSpace(ControleId) Then

                        ' The path includes the current user, so each user edits a separate copy
                        ' of the form's configuration.
                        Dim confXML As String = GetPathName(PortalID, AreaID, FormID, CurrentUserId, TipoArquivo.Configuracao)
                        If Not File.Exists(confXML) Then
                            ' A missing file is created as an empty skeleton (see GerarXML). This
                            ' makes sure the "Objetos" element exists before GeraNodeControle or
                            ' RemoverNode look it up.
                            GerarXML()
                        Else
                            objXML.Load(confXML)
                        End If

                        ' Deletion saves the file and returns before the panel is shown, so the
                        ' frame renders in its no-selection state.
                        If Acao = "Deletar" Then
                            RemoverNode(newForm.Apelido)
                            Exit Sub
                        End If


                        ' Order matters here: the node is created and saved first,
                        ' CarregaPropriedades then reloads the file and reads it, and
                        ' AddButtonsAttributes runs last because the validation button embeds
                        ' txtApelido.Text, which is filled by CarregaPropriedades.
                        VerificaExisteControle()

                        PropriedadesControle()

                        CarregaPropriedades()

                        AddButtonsAttributes()

                        pnlPagina.Visible = True
                    End If
                End If

                ' The sensitive-data choice is locked once ExisteCampo reports a positive count
                ' for the current alias on this form. This check also runs on requests where no
                ' control was read from the hidden field, using whatever alias text was posted
                ' back.
                ddlSensivel.Enabled = True
                If Not String.IsNullOrWhiteSpace(txtApelido.Text) AndAlso dbForm.ExisteCampo(newForm.Apelido, txtApelido.Text, CurrentUserId) > 0 Then
                    ddlSensivel.Enabled = False
                End If
            End If
            TrataRegionalization()

            Atribuicoes()

            ' An already expired, private, no-store response makes the browser fetch the frame
            ' again each time, so it never shows settings from a cached copy.
            Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1D)) ' ou Expires Existing page
            Response.Cache.SetCacheability(HttpCacheability.Private) ' ou Cache-control: private
            Response.Cache.SetValidUntilExpires(False)
            Response.Cache.SetNoStore()
        Catch ex As Exception
            ' Every failure in the load is logged and swallowed. The page still renders with
            ' whatever visibility and values had been set before the exception.
            Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.ConfigFrame.Page_Load", ex.ToString(), EventCodes.CONF_FORM_PLOADE, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the child elements named after ControleId from the first "Objetos" element, then
    ''' saves the document back to the per-user path. The save happens even when nothing was found
    ''' or removed.
    ''' </summary>
    Private Sub RemoverNode(ByVal pstrApelido As String)
        Dim newNode As XmlElement

        Dim objNo As XmlNodeList = objXML.GetElementsByTagName("Objetos")

        If objNo.Count > 0 Then
            newNode = objNo(0)

            Dim objCahild As XmlNodeList = newNode.GetElementsByTagName(ControleId)
            If objCahild.Count > 0 Then
                For i As Integer = 0 To objCahild.Count - 1
                    ' GetElementsByTagName searches all descendants, so the exact Name comparison
                    ' limits removal to elements carrying the control's own name.
                    If objCahild(i).Name = ControleId Then
                        newNode.RemoveChild(objCahild(i))
                    End If
                Next
            End If
        End If

        objNo = Nothing
        newNode = Nothing

        objXML.Save(GetPathName(PortalID, AreaID, FormID, CurrentUserId, TipoArquivo.Configuracao))
    End Sub

    Private Sub Atribuicoes()
        ' Encoding the name keeps quotes or backslashes in ControleId from breaking the
        ' single-quoted JavaScript literals built below.
        Dim strControleJs As String = HttpUtility.JavaScriptStringEncode(ControleId)
        ' Example: with ControleId "txt1p1" and FormID 12 the handler becomes
        ' AtualizaXML('txt1p1', 'Apelido', this, '12'). The property names passed here must match
        ' the node names read in CarregaPropriedades (including spellings such as 'MaxLenght',
        ' 'RepeatColums' and 'Extensoes'), so renaming one means renaming both.
        txtApelido.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'Apelido', this, '" & FormID & "')")
        ddlSensivel.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'Sensivel', this, '" & FormID & "')")


        txtMask.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'Mask', this, '" & FormID & "')")
        txtPlaceHolder.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'PlaceHolder', this, '" & FormID & "')")

        txtMaxLenght.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'MaxLenght', this, '" & FormID & "')")
        txtToolTip.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'ToolTip', this, '" & FormID & "')")

        txtFileName.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'FileName', this, '" & FormID & "')")
        dplEnable.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'Enabled', this, '" & FormID & "')")
        ddlOrderByText.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'Sorted', this, '" & FormID & "')")
        dplDisableAfterEdit.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'DisableAfterEdit', this, '" & FormID & "')")
        dplReadOnly.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'ReadOnly', this, '" & FormID & "')")
        dplObrigatorio.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'Obrigatorio', this, '" & FormID & "')")
        ddlOpenChildInline.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'OpenChildInline', this, '" & FormID & "')")

        ' These inputs report on change rather than on blur, so the handler fires only when the
        ' value actually differs after editing.
        txtObrigatorioMsg.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'ObrigatorioMsg', this, '" & FormID & "')")
        txtExtentions.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'Extensoes', this, '" & FormID & "')")
        txtValidacaoMsg.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'ValidacaoMsg', this, '" & FormID & "')")

        dplRepeatDirection.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'RepeatDirection', this, '" & FormID & "')")
        txtNumColunas.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'RepeatColums', this, '" & FormID & "')")
        txtRows.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'Rows', this, '" & FormID & "')")
        dplSelectionMode.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'SelectionMode', this, '" & FormID & "')")
        dplSelPor.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'SelecionarPor', this, '" & FormID & "')")
        dplTextMode.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'TextMode', this, '" & FormID & "')")
        txtText.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'Text', this, '" & FormID & "')")

        txtWindowWidth.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'WindowWidth', this, '" & FormID & "')")
        txtWindowHeight.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'WindowHeight', this, '" & FormID & "')")
        ' Unlike the other lists, this one and the three grid lists below fire on blur, when focus
        ' leaves the list.
        ddlSaveParent.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'SaveParent', this, '" & FormID & "')")
        ddlDefaultVisibility.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'DefaultVisibility', this, '" & FormID & "')")

        ddlControlMode.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'MsgBoardMode', this, '" & FormID & "')")
        ddlTemplateMsgBoard.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'DetailsTemplate', this, '" & FormID & "')")
        ddlTemplateMsgBoardCont.Attributes.Add("onchange", "AtualizaXML('" & strControleJs & "', 'DetailsTemplateContainer', this, '" & FormID & "')")

        ddlGridCanInsert.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'CanInsert', this, '" & FormID & "')")
        ddlGridCanUpdate.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'CanUpdate', this, '" & FormID & "')")
        ddlGridCanDelete.Attributes.Add("onblur", "AtualizaXML('" & strControleJs & "', 'CanDelete', this, '" & FormID & "')")
    End Sub

    ''' <summary>
    ''' Each button opens a dialog through window.radopen in the "EditDialog" window and returns
    ''' false, so clicking it never posts the page back. The form ID and control name are passed
    ''' encrypted.
    ''' </summary>
    Private Sub AddButtonsAttributes()
        Dim strFormID As String = Encryption.EncNumber(FormID)
        Dim strControlID As String = Encryption.EncQueryStr(ControleId)
        btnDataSource.Attributes.Add("onClick", "window.radopen(""FormsDataSources.aspx?FormId=" & strFormID & "&Controle=" & strControlID & "&Tipo=" & Encryption.EncQueryStr(Tipo) & """, ""EditDialog"");return false;")
        btnCollection.Attributes.Add("onClick", "window.radopen(""FormsItems.aspx?FormId=" & strFormID & "&Controle=" & strControlID & """, ""EditDialog"");return false;")
        Dim strSubPages As String = "FormsSubForms"
        ' Grid controls open their own column configuration page; every other type opens the
        ' sub-form page. Both open resized to 1000 by 700.
        If Tipo.Equals("FORMGRID", StringComparison.OrdinalIgnoreCase) Then
            strSubPages = "FormGridConfig"
        End If
        btnCampos.Attributes.Add("onClick", String.Format("var wnd = window.radopen('{0}.aspx?FormId={1}&Controle={2}', 'EditDialog');wnd.setSize(1000, 700);return false;", strSubPages, strFormID, strControlID))

        btnGridFormula.Attributes.Add("onClick", String.Format("window.radopen('GridFormulaConfig.aspx?FormId={0}&Controle={1}', 'EditDialog');return false;", strFormID, strControlID))

        ' The alias is passed only JavaScript-encoded, not encrypted, and reflects the value
        ' loaded by CarregaPropriedades for the current control.
        btnValidacao.Attributes.Add("onClick", "window.radopen(""FormsValidacao.aspx?FormId=" & strFormID & "&Controle=" & strControlID & "&Apelido=" & HttpUtility.JavaScriptStringEncode(txtApelido.Text) & """, ""EditDialog"");return false;")
        btnEdita.Attributes.Add("onClick", "window.radopen(""FormsListaAcessa.aspx?FormId=" & strFormID & "&Controle=" & strControlID & "&Tipo=Edita"", ""EditDialog"");return false;")
        btnAcessa.Attributes.Add("onClick", "window.radopen(""FormsListaAcessa.aspx?FormId=" & strFormID & "&Controle=" & strControlID & "&Tipo=Acessa"", ""EditDialog"");return false;")
        btnExclui.Attributes.Add("onClick", "window.radopen(""FormsListaAcessa.aspx?FormId=" & strFormID & "&Controle=" & strControlID & "&Tipo=Exclui"", ""EditDialog"");return false;")
    End Sub

    ''' <summary>
    ''' Creates an empty configuration document with a single "Objetos" container, makes sure its
    ''' folder exists, and writes it to the per-user path. Page_Load calls it only when that file
    ''' does not exist yet.
    ''' </summary>
    Private Sub GerarXML()
        Dim collCtrlForm As New CollectionControlForm

        Dim cciDT As New CodeConfigInterface(PortalID, AreaID, FormID)

        Dim confXML As String = GetPathName(PortalID, AreaID, FormID, CurrentUserId, TipoArquivo.Configuracao)

        objXML.LoadXml("<?xml version='1.0' encoding='ISO-8859-1'?><forms2005_XML><Objetos></Objetos></forms2005_XML>")

        ' The folder is the path up to the last backslash. For example, a path ending in
        ' "\cfg\form.xml" creates the "...\cfg" folder; a path without a backslash would make
        ' Substring throw.
        Folders.Create(confXML.Substring(0, confXML.LastIndexOf("\")), Nothing)

        objXML.Save(confXML)
    End Sub

    ''' <summary>
    ''' Clears every input first so values from a previously selected control do not carry over. It
    ''' then reloads the file from disk, so it sees a node that VerificaExisteControle has just
    ''' saved.
    ''' </summary>
    Private Sub CarregaPropriedades()
        LimpaPropriedades()

        Dim confXML As String = GetPathName(PortalID, AreaID, FormID, CurrentUserId, TipoArquivo.Configuracao)
        ' Default shown when the stored node has no MaxLenght element; a stored value replaces it
        ' in the loop below.
        txtMaxLenght.Text = 100

        objXML.Load(confXML)

        Dim newNode As XmlNode
        Dim newNodeList As XmlNodeList

        Dim objNo As XmlElement = objXML.DocumentElement
        ' GetElementsByTagName matches at any depth. Only the first element whose name equals
        ' ControleId is read, because of the Exit For below.
        If objNo.HasChildNodes Then
            newNodeList = objNo.GetElementsByTagName(ControleId)
            For i = 0 To newNodeList.Count - 1
                If newNodeList(i).Name = ControleId Then
                    Dim objCahild As XmlNodeList = newNodeList(i).ChildNodes
                    For Each newNode In objCahild
                        Select Case newNode.Name
                            Case "Apelido"
                                txtApelido.Text = newNode.InnerText
                            Case "Sensivel"
                                ' For list controls, assigning a SelectedValue that is not among
                                ' the items throws. The Catch in Page_Load then logs it and the
                                ' remaining setup steps are skipped.
                                ddlSensivel.SelectedValue = newNode.InnerText

                            Case "Text"
                                txtText.Text = newNode.InnerText

                            Case "MaxLenght"
                                txtMaxLenght.Text = newNode.InnerText
                            Case "RepeatColums"
                                txtNumColunas.Text = newNode.InnerText
                            Case "Rows"
                                txtRows.Text = newNode.InnerText
                            Case "RepeatDirection"
                                dplRepeatDirection.SelectedIndex = 0
                                dplRepeatDirection.SelectedValue = newNode.InnerText
                            Case "TextMode"
                                dplTextMode.SelectedValue = newNode.InnerText
                            Case "SelectionMode"
                                dplSelectionMode.SelectedValue = newNode.InnerText
                            Case "Obrigatorio"
                                dplObrigatorio.SelectedValue = newNode.InnerText
                            Case "ObrigatorioMsg"
                                txtObrigatorioMsg.Text = newNode.InnerText
                            Case "Extensoes"
                                txtExtentions.Text = newNode.InnerText
                            Case "ValidacaoMsg"
                                txtValidacaoMsg.Text = newNode.InnerText

                            Case "ToolTip"
                                txtToolTip.Text = newNode.InnerText

                            Case "FileName"
                                txtFileName.Text = newNode.InnerText

                            Case "Enabled"
                                dplEnable.SelectedValue = newNode.InnerText

                            Case "SelecionarPor"
                                dplSelPor.SelectedValue = newNode.InnerText
                            Case "Sorted"
                                ddlOrderByText.SelectedValue = newNode.InnerText
                            Case "DisableAfterEdit"
                                dplDisableAfterEdit.SelectedValue = newNode.InnerText

                            Case "OpenChildInline"
                                ddlOpenChildInline.SelectedValue = newNode.InnerText

                            Case "ReadOnly"
                                dplReadOnly.SelectedValue = newNode.InnerText

                            Case "WindowWidth"
                                txtWindowWidth.Text = newNode.InnerText
                            Case "WindowHeight"
                                txtWindowHeight.Text = newNode.InnerText
                            Case "SaveParent"
                                ddlSaveParent.SelectedValue = newNode.InnerText
                            Case "DefaultVisibility"
                                ddlDefaultVisibility.SelectedValue = newNode.InnerText

                            Case "MsgBoardMode"
                                ddlControlMode.SelectedValue = newNode.InnerText
                                ' The template lists are enabled only when the stored mode selects
                                ' an item other than the first.
                                If ddlControlMode.SelectedIndex > 0 Then
                                    ddlTemplateMsgBoard.Enabled = True
                                    ddlTemplateMsgBoardCont.Enabled = True
                                End If
                            Case "DetailsTemplate"
                                ' Stored template names are applied only if LoadTemplates found
                                ' that file. The default entry is inserted later by
                                ' TrataRegionalization, so a stored default name is not matched
                                ' here, but it still ends up as the first entry of the list.
                                If ddlTemplateMsgBoard.Items.FindByValue(newNode.InnerText) IsNot Nothing Then
                                    ddlTemplateMsgBoard.SelectedValue = newNode.InnerText
                                End If
                            Case "DetailsTemplateContainer"
                                If ddlTemplateMsgBoardCont.Items.FindByValue(newNode.InnerText) IsNot Nothing Then
                                    ddlTemplateMsgBoardCont.SelectedValue = newNode.InnerText
                                End If

                            Case "Mask"
                                txtMask.Text = newNode.InnerText
                            Case "PlaceHolder"
                                txtPlaceHolder.Text = newNode.InnerText

                            Case "CanInsert"
                                ddlGridCanInsert.SelectedValue = newNode.InnerText
                            Case "CanUpdate"
                                ddlGridCanUpdate.SelectedValue = newNode.InnerText
                            Case "CanDelete"
                                ddlGridCanDelete.SelectedValue = newNode.InnerText
                        End Select
                    Next
                    Exit For
                End If
            Next

        End If

        objNo = Nothing

    End Sub

    ''' <summary>
    ''' Resets the settings inputs to empty text or no selection. The lists given SelectedIndex 1
    ''' start on their second item. Clearing txtHidden means the posted selection is consumed by
    ''' each load.
    ''' </summary>
    Private Sub LimpaPropriedades()
        txtApelido.Text = String.Empty
        ddlSensivel.ClearSelection()
        ddlSensivel.SelectedIndex = 1
        txtMask.Text = String.Empty
        txtPlaceHolder.Text = String.Empty
        txtFileName.Text = String.Empty
        txtHidden.Value = String.Empty
        txtMaxLenght.Text = String.Empty
        txtNumColunas.Text = String.Empty
        txtObrigatorioMsg.Text = String.Empty
        txtExtentions.Text = String.Empty
        txtRows.Text = String.Empty
        txtText.Text = String.Empty
        txtToolTip.Text = String.Empty
        txtValidacaoMsg.Text = String.Empty
        txtWindowHeight.Text = String.Empty
        txtWindowWidth.Text = String.Empty
        ddlControlMode.ClearSelection()
        ddlDefaultVisibility.ClearSelection()
        ddlOrderByText.ClearSelection()
        ddlSaveParent.ClearSelection()
        ddlSaveParent.SelectedIndex = 1
        ddlTemplateMsgBoard.ClearSelection()
        ddlTemplateMsgBoardCont.ClearSelection()
        dplDisableAfterEdit.ClearSelection()
        dplDisableAfterEdit.SelectedIndex = 1
        dplEnable.ClearSelection()
        dplObrigatorio.ClearSelection()
        dplReadOnly.ClearSelection()
        dplReadOnly.SelectedIndex = 1
        ddlOpenChildInline.ClearSelection()
        ddlOpenChildInline.SelectedIndex = 1
        dplRepeatDirection.ClearSelection()
        dplRepeatDirection.SelectedIndex = 1
        dplSelectionMode.ClearSelection()
        dplSelPor.ClearSelection()
        dplTextMode.ClearSelection()
    End Sub

    ''' <summary>
    ''' Appends a new element named after ControleId under "Objetos", filling it with default
    ''' settings chosen by Tipo. It then saves the file and rebuilds the page layout for the page
    ''' number encoded in the control name.
    ''' </summary>
    Private Sub GeraNodeControle()
        Dim newNode As XmlElement
        Dim newSubNode As XmlElement
        Dim newItenNode As XmlElement

        ' Relies on "Objetos" existing; GerarXML writes it whenever Page_Load has to create the
        ' file.
        newNode = objXML.GetElementsByTagName("Objetos")(0)

        newSubNode = objXML.CreateElement(ControleId)
        newNode.AppendChild(newSubNode)

        ' Looking the element up again by name returns the one just appended, because
        ' VerificaExisteControle calls this only when no element of that name existed.
        newNode = objXML.GetElementsByTagName(ControleId)(0)

        newItenNode = objXML.CreateElement("Apelido")
        newItenNode.InnerText = String.Empty
        newNode.AppendChild(newItenNode)
        newItenNode = Nothing

        newItenNode = objXML.CreateElement("ModItemID")
        newItenNode.InnerText = ModItem
        newNode.AppendChild(newItenNode)
        newItenNode = Nothing

        newItenNode = objXML.CreateElement("Tipo")
        newItenNode.InnerText = Tipo
        newNode.AppendChild(newItenNode)
        newItenNode = Nothing

        ' Upload fields default to a length of 2000 (case-insensitive match); every other type
        ' gets 100.
        Dim tamField As String = "100"
        If Tipo.ToUpper() = "UPLOAD" Then tamField = "2000"

        newItenNode = objXML.CreateElement("MaxLenght")
        newItenNode.InnerText = tamField
        newNode.AppendChild(newItenNode)
        newItenNode = Nothing

        ' Every type except an exact "CheckBox" starts out as required.
        If Not Tipo = "CheckBox" Then
            newItenNode = objXML.CreateElement("Obrigatorio")
            newItenNode.InnerText = "True"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        If Tipo = "TextBox" Then
            newItenNode = objXML.CreateElement("Rows")
            newItenNode.InnerText = "0"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("TextMode")
            newItenNode.InnerText = "SingleLine"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("ReadOnly")
            newItenNode.InnerText = "False"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("Mask")
            newItenNode.InnerText = String.Empty
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("PlaceHolder")
            newItenNode.InnerText = String.Empty
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        If Tipo = "Label" Then
            newItenNode = objXML.CreateElement("Text")
            newItenNode.InnerText = ""
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        ' Repeating list types get layout defaults: Rating repeats horizontally, CheckBox and
        ' Radio vertically, in a table, with 0 columns.
        If Tipo = "CheckBox" OrElse Tipo = "Radio" OrElse Tipo = "Rating" Then

            newItenNode = objXML.CreateElement("RepeatDirection")
            newItenNode.InnerText = If(Tipo = "Rating", "Horizontal", "Vertical")
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("RepeatLayout")
            newItenNode.InnerText = "Table"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("RepeatColums")
            newItenNode.InnerText = "0"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        ' Every type except DIV gets a CssClass element. It holds "checkbox" for the repeating
        ' list types and is empty for the rest.
        If Tipo.ToUpper() <> "DIV" Then
            newItenNode = objXML.CreateElement("CssClass")
            Select Case Tipo
                Case "CheckBox", "Radio", "Rating"
                    newItenNode.InnerText = "checkbox"
            End Select
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        ' The element is always added. Types not listed here, matched exactly as spelled, get an
        ' empty TipoCampo.
        newItenNode = objXML.CreateElement("TipoCampo")
        Select Case Tipo
            Case "TextBox", "Combo", "CheckBox", "ListBox", "Radio", "UpLoad", "ListaAcesso", "Rating"
                newItenNode.InnerText = "nVarChar"
            Case "HTMLControl"
                newItenNode.InnerText = "text"
        End Select
        newNode.AppendChild(newItenNode)
        newItenNode = Nothing

        'Carrega as definições dos templates, para  ocasos 
        If Tipo = "HTMLControl" Then
            newItenNode = objXML.CreateElement("MsgBoardMode")
            newItenNode.InnerText = "NORMAL"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("DetailsTemplate")
            newItenNode.InnerText = "DefaultMsgBoardTemplate.html"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing
        End If

        ' Child forms start with SaveParent and OpenChildInline off; grids below allow insert and
        ' update but not delete.
        If Tipo.ToUpperInvariant.Equals("FORMCHILD") Then
            newItenNode = objXML.CreateElement("SaveParent")
            newItenNode.InnerText = "False"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("OpenChildInline")
            newItenNode.InnerText = "False"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

        End If

        If Tipo.Equals("FORMGRID", StringComparison.OrdinalIgnoreCase) Then
            newItenNode = objXML.CreateElement("CanInsert")
            newItenNode.InnerText = "True"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("CanUpdate")
            newItenNode.InnerText = "True"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

            newItenNode = objXML.CreateElement("CanDelete")
            newItenNode.InnerText = "False"
            newNode.AppendChild(newItenNode)
            newItenNode = Nothing

        End If

        objXML.Save(GetPathName(PortalID, AreaID, FormID, CurrentUserId, TipoArquivo.Configuracao))

        ' The page number is the digit run before the last "p" in the control name. For example,
        ' "txt12p3" gives "txt12"; leading characters are then dropped until one is numeric,
        ' leaving "12", so AtualizaLayout(12) runs. The name must contain a "p" preceded by a
        ' digit, or Substring throws.
        Dim newPagina As String = ControleId.Substring(0, ControleId.LastIndexOf("p"))
        Do While Not IsNumeric(newPagina.Substring(0, 1))
            newPagina = newPagina.Substring(1)
        Loop
        AtualizaLayout(CInt(newPagina))
    End Sub


    ''' <summary>
    ''' Refreshes the form's page markup. The HTML of every page comes from Pages, fetched through
    ''' CodeConfigInterface when missing, and the current page is replaced by the live editor
    ''' content before all pages are regenerated.
    ''' </summary>
    Private Sub AtualizaLayout(ByVal currentPage As Integer)
        ' The editor is looked up on the host page by ID, so this control works only inside a page
        ' that has an editor named "HTMLContent".
        Dim rEdit As RadEditor = Page.FindControl("HTMLContent")


        'Recria o HTML
        Dim cP As Dictionary(Of Integer, String) = Pages
        Dim dtConfig As New CodeConfigInterface(PortalID, AreaID, FormID)
        Dim totalPages As Integer

        ' An empty page 1 means nothing has been fetched yet. The loop adds pages 2 through
        ' totalPages; totalPages starts at 0 here, so the loop runs only if the first GetHTMLForm
        ' call sets it.
        If String.IsNullOrWhiteSpace(cP(1)) Then
            cP(1) = dtConfig.GetHTMLForm(1, totalPages)
            For i As Integer = 2 To totalPages
                cP.Add(i, dtConfig.GetHTMLForm(i, -1))
            Next

            Pages = cP
        End If

        ' The editor content replaces the stored HTML of the current page. If that page number is
        ' not a key yet, the Dictionary indexer adds it.
        cP(currentPage) = rEdit.Content

        Dim FullStr As String = "<PAGES>"

        Dim collCtrlForm As New CollectionControlForm

        For Each keyFirst As Integer In cP.Keys
            Try
                Dim tmpXML As New XmlDocument
                ' "&nbsp;" is not defined in plain XML, so it is replaced by its numeric form. The
                ' wrapper root lets pages with several top-level elements parse. This loop only
                ' checks well-formedness: a parse failure is logged as a warning and does not stop
                ' the rebuild.
                Dim xhtml = String.Format("<xhtml>{0}</xhtml>", cP(keyFirst).Replace("&nbsp;", "&#160;").Replace("<br xmlns=""http://www.w3.org/1999/xhtml"" />", ""))
                tmpXML.LoadXml(xhtml)
            Catch ex As XmlException
                Monitoring.Events.Raise(EventTypes.Warning, "ConfigFrame", ex.ToString, EventCodes.ConfigFrameXML, Nothing)
            End Try
        Next

        ' Pages are walked in dictionary key order, and the same control collection is passed to
        ' each GenerateXMLHTML call, so it gathers controls from all pages.
        For Each keyFirst As Integer In cP.Keys
            If Not String.IsNullOrWhiteSpace(cP(keyFirst)) Then
                Dim tmpStr As String = dtConfig.GenerateXMLHTML(cP(keyFirst), collCtrlForm, keyFirst)
                tmpStr = tmpStr.Replace("<br xmlns=""http://www.w3.org/1999/xhtml"" />", "<br />")
                ' Each non-empty result is wrapped in a zero-padded element inside CDATA, so page
                ' 3 becomes <PAGE0003>. XmlConvert.EncodeName escapes characters that are not
                ' valid in XML names as _xHHHH_; a space, for example, becomes _x0020_.
                If Not String.IsNullOrWhiteSpace(tmpStr) Then FullStr += vbCrLf & "     <PAGE" & keyFirst.ToString("0000") & "><![CDATA[" & XmlConvert.EncodeName(tmpStr) & "]]></PAGE" & keyFirst.ToString("0000") & ">"
            End If
        Next
        FullStr += vbCrLf & "</PAGES>"

        ' Visual Basic evaluates the operands left to right, so CleanXMLHTML runs on the gathered
        ' controls before GenerateHTML receives the wrapped pages.
        Dim xmlFullStr As String = dtConfig.CleanXMLHTML(collCtrlForm) & dtConfig.GenerateHTML(FullStr)
    End Sub

    ''' <summary>
    ''' Creates the control's node only when no element of that name exists anywhere in the
    ''' document, which keeps repeated selections of the same control from adding duplicates.
    ''' </summary>
    Private Sub VerificaExisteControle()
        If Not String.IsNullOrWhiteSpace(ControleId) AndAlso objXML.GetElementsByTagName(ControleId).Count = 0 Then
            GeraNodeControle()
        End If
    End Sub

    Private Sub PropriedadesControle()
        pnlDataSource.Visible = File.Exists(DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.ControleConnect))

        ' Sets a baseline first: the general panels are shown and the type-specific ones hidden.
        ' The Select below then shows only what the type needs, so types not listed keep this
        ' baseline.
        pnlGeral.Visible = True
        lblToolTip.Visible = True
        txtToolTip.Visible = True
        pnlSensibleData.Visible = True
        pnlHabilitado.Visible = True
        pnlAcessar.Visible = True
        pnlDefaultVisibility.Visible = True

        pnlText.Visible = False
        pnlTextBox.Visible = False
        pnlDataSource.Visible = False
        pnlTituloForm.Visible = False
        pnlItems.Visible = False
        pnlRadioCheck.Visible = False
        pnlRows.Visible = False
        pnlSelectionMode.Visible = False
        pnlEditar.Visible = False
        pnlExcluir.Visible = False
        pnlObrigatorio.Visible = False
        pnlReadOnly.Visible = False
        pnlDisableAfterEdit.Visible = False
        pnlMaxLenght.Visible = False
        pnlHtmlConfig.Visible = False
        pnlMask.Visible = False
        pnlPlaceHolder.Visible = False
        pnlSubSize.Visible = False
        pnlExtentions.Visible = False
        pnOpenChildInline.Visible = False
        pnlFileName.Visible = False
        pnlFormGrid.Visible = False

        ' Rating hides the direction choice because GeraNodeControle already fixes it to
        ' horizontal; all other types keep the panel visible, even where pnlRadioCheck itself is
        ' hidden.
        pnlRepeatDirection.Visible = (Not Tipo.Equals("rating", StringComparison.OrdinalIgnoreCase))

        'Para não travar o FORMGRID com POST "full", não permitir GridFormula.
        pnlFormGridFormula.Visible = FormGridFormula.SupportsFormula(FormID, ControleId)

        If Not String.IsNullOrWhiteSpace(Tipo) Then
            Select Case Tipo.ToUpper()
                Case "CHECKBOX"
                    pnlDataSource.Visible = True
                    pnlItems.Visible = True
                    pnlRadioCheck.Visible = True

                    pnlEditar.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True


                Case "COMBO"
                    pnlDataSource.Visible = True
                    pnlItems.Visible = True

                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True
                Case "LISTBOX"
                    pnlDataSource.Visible = True
                    pnlItems.Visible = True
                    pnlRows.Visible = True
                    pnlSelectionMode.Visible = True

                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True
                Case "RADIO", "RATING"
                    pnlDataSource.Visible = True
                    pnlItems.Visible = True
                    pnlRadioCheck.Visible = True

                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlDisableAfterEdit.Visible = True
                
                    pnlMaxLenght.Visible = True
                Case "TEXTBOX"
                    pnlText.Visible = True

                    pnlTextBox.Visible = True
                    pnlDataSource.Visible = True
                    pnlRows.Visible = True
                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlReadOnly.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True
                    pnlMask.Visible = True
                    pnlPlaceHolder.Visible = True
                Case "HTMLCONTROL"
                    pnlText.Visible = True
                    pnlDataSource.Visible = True
                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlReadOnly.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlHtmlConfig.Visible = True
                    ' Fills the template lists here, so CarregaPropriedades, which runs next, can
                    ' match stored template names against them.
                    LoadTemplates()
                Case "LABEL"
                    pnlSensibleData.Visible = False
                    pnlHabilitado.Visible = False

                    pnlText.Visible = True
                    pnlDataSource.Visible = True
                    pnlMaxLenght.Visible = True
                Case "TEXTAREA"
                    pnlText.Visible = True
                    pnlDataSource.Visible = True
                    pnlRows.Visible = True
                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlReadOnly.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True
                Case "FORMCHILD"
                    lblToolTip.Visible = False
                    txtToolTip.Visible = False
                    pnlSensibleData.Visible = False

                    pnlTituloForm.Visible = True
                    pnlEditar.Visible = True
                    pnlExcluir.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlSubSize.Visible = True
                    pnOpenChildInline.Visible = True
                Case "FORMGRID"
                    lblToolTip.Visible = False
                    txtToolTip.Visible = False
                    pnlSensibleData.Visible = False
                    pnlHabilitado.Visible = False
                    pnlAcessar.Visible = False
                    pnlDefaultVisibility.Visible = False

                    pnlTituloForm.Visible = True
                    pnlEditar.Visible = True
                    pnlFormGrid.Visible = True
                Case "UPLOAD"
                    lblToolTip.Visible = False
                    txtToolTip.Visible = False
                    pnlEditar.Visible = True
                    pnlExcluir.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlExtentions.Visible = True
                    pnlFileName.Visible = True
                Case "DIV"
                    pnlEditar.Visible = True
                    pnlSensibleData.Visible = False
                    pnlHabilitado.Visible = False
                Case "LISTAACESSO"
                    pnlDataSource.Visible = True
                    pnlItems.Visible = True
                    pnlEditar.Visible = True
                    pnlObrigatorio.Visible = True
                    pnlDisableAfterEdit.Visible = True
                    pnlMaxLenght.Visible = True
            End Select
            ' The alias validation script is attached for every type except DIV, and removed again
            ' when the type is DIV so it does not linger from an earlier type.
            If Not Tipo.ToUpperInvariant.Equals("DIV") Then
                txtApelido.Attributes.Add("onkeyup", "ValidaApelido(this)")
            Else
                txtApelido.Attributes.Remove("onkeyup")
            End If
        End If

        ' A "Publico" request value equal to TRUE in any case hides the required, edit, access,
        ' enabled and read-only settings. It runs after the type switch, so it overrides whatever
        ' the type turned on.
        If Request("Publico") IsNot Nothing AndAlso Request("Publico").ToString.ToUpper.Equals("TRUE") Then
            pnlObrigatorio.Visible = False
            pnlEditar.Visible = False
            pnlAcessar.Visible = False
            pnlHabilitado.Visible = False
            pnlReadOnly.Visible = False
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds both template lists from the .html files in two application folders, leaving out
    ''' each folder's default file and sorting the rest by file name. TrataRegionalization later
    ''' inserts the default entry at the top of each list.
    ''' </summary>
    Private Sub LoadTemplates()
        'Carga da lista de templates da caixa de mensagens
        ddlTemplateMsgBoard.ClearSelection()
        ddlTemplateMsgBoard.Items.Clear()
        ddlTemplateMsgBoardCont.ClearSelection()
        ddlTemplateMsgBoardCont.Items.Clear()
        Dim path As String = Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoard")
        ' Creating a missing folder lets GetFiles return an empty array instead of throwing.
        If Not System.IO.Directory.Exists(path) Then System.IO.Directory.CreateDirectory(path)

        Dim objSubList As New List(Of ListItem)
        Dim arrArquivos() As String = System.IO.Directory.GetFiles(path, "*.html")
        If Not arrArquivos Is Nothing AndAlso arrArquivos.Length >= 1 Then
            For i = 0 To arrArquivos.Length - 1
                If Not System.IO.Path.GetFileName(arrArquivos(i)).ToUpperInvariant.Equals("DEFAULTMSGBOARDTEMPLATE.HTML") Then
                    ' The text after the last backslash is the file name, used as both the shown
                    ' text and the value, which matches the name stored in the DetailsTemplate
                    ' node.
                    Dim ArquivoNome As String = arrArquivos(i).Substring(arrArquivos(i).LastIndexOf("\") + 1)
                    objSubList.Add(New ListItem(ArquivoNome, ArquivoNome))
                End If
            Next
            ddlTemplateMsgBoard.Items.AddRange(objSubList.OrderBy(Function(l) l.Text).Select(Function(l) l).ToArray)

            path = Server.MapPath("\WFResources\Templates\FormsWeb\MessageBoardContainer")
            If Not System.IO.Directory.Exists(path) Then System.IO.Directory.CreateDirectory(path)

            objSubList = New List(Of ListItem)
            arrArquivos = System.IO.Directory.GetFiles(path, "*.html")
            If Not arrArquivos Is Nothing AndAlso arrArquivos.Length >= 1 Then
                For i = 0 To arrArquivos.Length - 1
                    If Not System.IO.Path.GetFileName(arrArquivos(i)).ToUpperInvariant.Equals("DEFAULTMSGBOARDCONTAINER.HTML") Then
                        Dim ArquivoNome As String = arrArquivos(i).Substring(arrArquivos(i).LastIndexOf("\") + 1)
                        objSubList.Add(New ListItem(ArquivoNome, ArquivoNome))
                    End If
                Next
                ddlTemplateMsgBoardCont.Items.AddRange(objSubList.OrderBy(Function(l) l.Text).Select(Function(l) l).ToArray)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies localized texts from the glossary. List items are addressed by position, so the
    ''' markup must define at least that many items in each list, for example three in dplTextMode
    ''' and three in ddlControlMode.
    ''' </summary>
    Private Sub TrataRegionalization()
        noselection.Text = MngGlossary.GetText("selectone")
        ltitle.Text = Globalization.Glossary.GetText("properties", Nothing)

        btnCollection.Text = MngGlossary.GetText("T25")
        btnCampos.Text = MngGlossary.GetText("E36")

        btnAcessa.Text = MngGlossary.GetText("T19")
        btnEdita.Text = MngGlossary.GetText("T23")
        btnExclui.Text = MngGlossary.GetText("T135")

        btnDataSource.Text = MngGlossary.GetText("T130")
        btnValidacao.Text = MngGlossary.GetText("T40")

        lblToolTip.Text = MngGlossary.GetText("T11")

        lblFileName.Text = MngGlossary.GetText("T158")
        lblHabilitado.Text = MngGlossary.GetText("T12")
        ' Shows at most 17 characters followed by "...", with the full text as the tooltip. A
        ' 30-character text shows its first 17; shorter text is shown whole, still followed by
        ' "...".
        lblDisableAfterEdit.Text = Left(MngGlossary.GetText("T133"), 17) & "..."
        lblDisableAfterEdit.ToolTip = MngGlossary.GetText("T133")
        lblReadOnly.Text = MngGlossary.GetText("T134")

        lblRepeatDirection.Text = MngGlossary.GetText("T16")

        lblRepeatLayout.Text = MngGlossary.GetText("T17")
        lblApelido.Text = MngGlossary.GetText("T18")

        lblsensivel.Text = MngGlossary.GetText("sensibledata")
        ddlSensivel.Items(0).Text = MngGlossary.GetText("T45")
        ddlSensivel.Items(1).Text = MngGlossary.GetText("T46")

        lblMaxLenght.Text = MngGlossary.GetText("T27")
        lblObrigatorio.Text = MngGlossary.GetText("T29")
        lblObrigatorioMsg.Text = MngGlossary.GetText("T29") & ": Msg"
        lblExtentions.Text = MngGlossary.GetText("extentions")
        lblRows.Text = MngGlossary.GetText("T35")
        lblSelectionMode.Text = MngGlossary.GetText("T36")
        lblSelPor.Text = MngGlossary.GetText("T37")
        lblRepeatColums.Text = MngGlossary.GetText("T41")
        lblValidacaoMsg.Text = MngGlossary.GetText("T40") & ": Msg"
        lblSelectionMode.Text = MngGlossary.GetText("T103")
        lblOrderByText.Text = MngGlossary.GetText("T157")
        lblTextMode.Text = MngGlossary.GetText("T109")

        lblWindowWidth.Text = MngGlossary.GetText("T155")
        lblWindowHeight.Text = MngGlossary.GetText("T156")
        lblSaveParent.Text = MngGlossary.GetText("T159")
        lblDefaultVisibility.Text = MngGlossary.GetText("T161")

        lblControlMode.Text = MngGlossary.GetText("htmlcontrolmode")
        lblTemplateMsgBoard.Text = MngGlossary.GetText("templatedetails")
        lblTemplateMsgBoardCont.Text = MngGlossary.GetText("templatecontainer")

        lblMask.Text = MngGlossary.GetText("mask")
        lblPlaceHolder.Text = MngGlossary.GetText("placeholder")

        'lblText
        If Tipo = "Label" Then
            lblText.Text = MngGlossary.GetText("T51")
        Else
            lblText.Text = MngGlossary.GetText("T132")
        End If

        'RepeatDirection
        dplRepeatDirection.Items(0).Text = MngGlossary.GetText("T47")
        dplRepeatDirection.Items(1).Text = MngGlossary.GetText("T48")

        'SelectionMode
        dplSelectionMode.Items(0).Text = MngGlossary.GetText("T49")
        dplSelectionMode.Items(1).Text = MngGlossary.GetText("T50")

        'Selecionar Por Campo de
        dplSelPor.Items(0).Text = MngGlossary.GetText("T51")
        dplSelPor.Items(1).Text = MngGlossary.GetText("T52")

        dplEnable.Items(0).Text = MngGlossary.GetText("T45")
        dplEnable.Items(1).Text = MngGlossary.GetText("T46")

        ddlOpenChildInline.Items(0).Text = MngGlossary.GetText("T45")
        ddlOpenChildInline.Items(1).Text = MngGlossary.GetText("T46")
        ddlOrderByText.Items(0).Text = MngGlossary.GetText("T45")
        ddlOrderByText.Items(1).Text = MngGlossary.GetText("T46")

        dplDisableAfterEdit.Items(0).Text = MngGlossary.GetText("T45")
        dplDisableAfterEdit.Items(1).Text = MngGlossary.GetText("T46")

        dplReadOnly.Items(0).Text = MngGlossary.GetText("T45")
        dplReadOnly.Items(1).Text = MngGlossary.GetText("T46")

        dplObrigatorio.Items(0).Text = MngGlossary.GetText("T45")
        dplObrigatorio.Items(1).Text = MngGlossary.GetText("T46")

        dplTextMode.Items(0).Text = MngGlossary.GetText("T100")
        dplTextMode.Items(1).Text = MngGlossary.GetText("T101")
        dplTextMode.Items(2).Text = MngGlossary.GetText("T102")

        ddlSaveParent.Items(0).Text = MngGlossary.GetText("T45")
        ddlSaveParent.Items(1).Text = MngGlossary.GetText("T46")

        ddlDefaultVisibility.Items(0).Text = MngGlossary.GetText("T45")
        ddlDefaultVisibility.Items(1).Text = MngGlossary.GetText("T46")
        ' Only the second and third mode items are relabeled; the first keeps the text given in
        ' the markup.
        ddlControlMode.Items(1).Text = MngGlossary.GetText("msgboardasc")
        ddlControlMode.Items(2).Text = MngGlossary.GetText("msgboarddesc")
        ' The default entries are inserted at the top only when missing, so calling this after
        ' LoadTemplates does not add them twice.
        If ddlTemplateMsgBoard.Items.FindByValue("DefaultMsgBoardTemplate.html") Is Nothing Then ddlTemplateMsgBoard.Items.Insert(0, New ListItem(MngGlossary.GetText("defaulttemplate"), "DefaultMsgBoardTemplate.html"))
        If ddlTemplateMsgBoardCont.Items.FindByValue("DefaultMsgBoardContainer.html") Is Nothing Then ddlTemplateMsgBoardCont.Items.Insert(0, New ListItem(MngGlossary.GetText("defaultcontainer"), "DefaultMsgBoardContainer.html"))

        'Grid
        lblCanInsert.Text = MngGlossary.GetText("insert")
        ddlGridCanInsert.Items(0).Text = MngGlossary.GetText("T45")
        ddlGridCanInsert.Items(1).Text = MngGlossary.GetText("T46")

        lblCanUpdate.Text = MngGlossary.GetText("update")
        ddlGridCanUpdate.Items(0).Text = MngGlossary.GetText("T45")
        ddlGridCanUpdate.Items(1).Text = MngGlossary.GetText("T46")

        lblCanDelete.Text = MngGlossary.GetText("B9")
        ddlGridCanDelete.Items(0).Text = MngGlossary.GetText("T45")
        ddlGridCanDelete.Items(1).Text = MngGlossary.GetText("T46")

        btnGridFormula.Text = MngGlossary.GetText("frmgridFormula")

    End Sub

    ''' <summary>
    ''' Runs after Page_Load, so it reflects the final visibility of the settings panel: the "no
    ''' selection" text is shown exactly when that panel is hidden.
    ''' </summary>
    Private Sub ConfigFrame_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        If Me.noselection IsNot Nothing Then Me.noselection.Visible = Not pnlPagina.Visible
    End Sub

End Class
End Namespace
