' Lets a user bind one control of a form to data sources described in XML. The drop-downs list the
' DATASOURCE entries of the form's SCT file, and the chosen procedure and return values are
' written into the form's XML file, under the element named after the control. Page_Load rebuilds
' FormID, Controle and Tipo from the encrypted query string on every request, and PortalID and
' AreaID from the form configuration, because every other method builds its file paths from them.
' On the first load the labels are filled, PopulaComboProcs fills the procedure combos and sets
' which of the three panels (data source, selection, autocomplete) show, and CarregaDataSources
' then reselects whatever the XML file already holds. btnOk_Click saves each visible panel in
' turn, each save loading, editing and saving the XML file on its own, and it closes the dialog
' through client script only when all of them succeed.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace DrataVia.SelbeRa.UI
Partial Class FormsDataSources
    Inherits Page

    ''' <summary>
    ''' Rebuilt on every request by Page_Load from the query string and the form configuration.
    ''' These are plain fields of the page instance, so nothing carries them from one request to the
    ''' next and the handlers depend on Page_Load having set them first.
    ''' </summary>
    Private intFormID As Integer
    Private intAreaID As Integer
    Private intPortalID As Integer
    Private strTipo As String
    Private strControle As String

    ''' <summary>
    ''' Thin wrappers over the fields above. Every call to Diretorios.GetPathName in this page reads
    ''' PortalID, AreaID and FormID through them, together with the current user id.
    ''' </summary>
    Property FormID() As Integer
        Get
            Return intFormID
        End Get
        Set(ByVal Value As Integer)
            intFormID = Value
        End Set
    End Property
    ''' <summary>
    ''' Kind of control being edited. PopulaComboProcs compares it with FormChild, TextBox, Label
    ''' and HTMLControl exactly, and with UPLOAD ignoring case, to decide which panels show.
    ''' </summary>
    Property Tipo() As String
        Get
            Return strTipo
        End Get
        Set(ByVal Value As String)
            strTipo = Value
        End Set
    End Property
    Property AreaID() As Integer
        Get
            Return intAreaID
        End Get
        Set(ByVal Value As Integer)
            intAreaID = Value
        End Set
    End Property
    Property PortalID() As Integer
        Get
            Return intPortalID
        End Get
        Set(ByVal Value As Integer)
            intPortalID = Value
        End Set
    End Property
    ''' <summary>
    ''' Tag name of the element in the form's XML file that stands for the edited control. The
    ''' restore, save and remove methods all look elements up by this name.
    ''' </summary>
    Property Controle() As String
        Get
            Return strControle
        End Get
        Set(ByVal Value As String)
            strControle = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Decoded on postbacks too, since the fields are not kept between requests and the click
        ' and selection handlers need them to build paths.
        FormID = Encryption.DecNumber(Request.QueryString("FormID"))
        Controle = Encryption.DecQueryStr(Request.QueryString("Controle"))
        Tipo = Encryption.DecQueryStr(Request.QueryString("Tipo"))

        Dim dlf As New DLFormulario
        Dim conf As New confFormulario
        ' dlf and conf are used only to obtain PortalID and AreaID for the path lookups.
        conf = dlf.GetInfo_FormID(FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId())

        PortalID = conf.PortalID
        AreaID = conf.AreaID

        ' Runs only on a request that is not a postback. Running it again on a postback would
        ' replace the user's pending choices with the saved ones.
        If Not Page.IsPostBack Then

            ' Order matters: PopulaComboProcs must fill the procedure combos before
            ' CarregaDataSources can select saved names in them.
            TrataRegionalization()
            PopulaComboProcs()
            CarregaDataSources()
            lblErro.Visible = False

        End If
        ' Marks the response as already expired, private and not storable, so the browser requests
        ' the dialog again rather than reusing a cached copy.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()

    End Sub

    ''' <summary>
    ''' Fills the three procedure combos from the DATASOURCE entries of the form's SCT file and
    ''' decides which panels are shown. It is called only on the first load, and each panel's
    ''' visibility then decides what btnOk_Click saves.
    ''' </summary>
    Private Sub PopulaComboProcs()

        Dim xmlDoc As New XmlDocument
        Dim xmlNoProc As XmlNodeList
        Dim xmlEl As XmlElement
        Dim strPath As String

        'verifica se é um formulario filho(None) e nao é possivel definir Data Source
        If Tipo = "FormChild" Then
            ' With every panel hidden, btnOk_Click saves nothing for this control and just closes
            ' the dialog.
            pnlDataSource.Visible = False
            pnlSel.Visible = False
            pnlAutoComplete.Visible = False
            Exit Sub
        End If

        strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.SCT)

        ' Without an SCT file there is nothing to list, so all panels are hidden.
        ' CarregaDataSources then finds empty combos and selects nothing.
        If Not System.IO.File.Exists(strPath) Then
            pnlSel.Visible = False
            pnlDataSource.Visible = False
            pnlAutoComplete.Visible = False
            Exit Sub
        End If

        pnlDataSource.Visible = True

        dplNomeProc.Items.Clear()
        xmlDoc.Load(strPath)

        'pega o documento raiz
        xmlEl = xmlDoc.DocumentElement

        If xmlEl.HasChildNodes = True Then

            ' GetElementsByTagName searches all descendants, so DATASOURCE elements at any depth
            ' are listed in document order. An entry without a NAME attribute makes
            ' Attributes("NAME") return Nothing and the call throws, which this method does not
            ' catch.
            xmlNoProc = xmlEl.GetElementsByTagName("DATASOURCE")
            For intCont As Integer = 0 To xmlNoProc.Count - 1
                dplNomeProc.Items.Add(xmlNoProc.Item(intCont).Attributes("NAME").Value)
                'popula combo de selecao
                dplProcSel.Items.Add(xmlNoProc.Item(intCont).Attributes("NAME").Value)
                'popula combo autocomplete
                dplProcComplete.Items.Add(xmlNoProc.Item(intCont).Attributes("NAME").Value)
            Next intCont
            ' The placeholder is inserted after the names, so it sits at index 0 and index 0 means
            ' no procedure chosen; the Salvar methods test SelectedIndex <= 0 for exactly this.
            ' Example: data sources A and B give the items placeholder, A, B.
            dplNomeProc.Items.Insert(0, MngGlossary.GetText("seldatasource"))
            dplNomeProc.SelectedIndex = 0

            dplProcSel.Items.Insert(0, MngGlossary.GetText("seldatasource"))
            dplProcSel.SelectedIndex = 0

            dplProcComplete.Items.Insert(0, MngGlossary.GetText("seldatasource"))
            dplProcComplete.SelectedIndex = 0
        End If
        xmlEl = Nothing

        'Controla a exibição dos controles dependendo do tipo de controle que foi escolhido 
        pnlAutoComplete.Visible = (Tipo = "TextBox")
        ' Example: Tipo TextBox shows autocomplete and hides the data source panel; Label or
        ' HTMLControl hide both; any other type shows the data source panel and hides
        ' autocomplete. pnlSel keeps the visibility it already has, except for the UPLOAD case
        ' below.
        If Tipo = "TextBox" OrElse Tipo = "Label" OrElse Tipo = "HTMLControl" Then
            pnlDataSource.Visible = False
        Else
            pnlDataSource.Visible = True

        End If
        ' Checked last, so it overrides the settings above: an upload control gets only the
        ' selection panel.
        If Tipo.ToUpper().Equals("UPLOAD") Then
            pnlAutoComplete.Visible = False
            pnlDataSource.Visible = False
            pnlSel.Visible = True
        End If


    End Sub

    ''' <summary>
    ''' Each procedure combo refills only its own parameter combos. The Modo string picks which
    ''' combos PopulaComboParametros clears and fills.
    ''' </summary>
    Private Sub dplProcSel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplProcSel.SelectedIndexChanged
        PopulaComboParametros("Seleciona")
    End Sub

    ''' <summary>
    ''' Refills both output-parameter combos, which always receive the same list of return values.
    ''' </summary>
    Private Sub dplNomeProc_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplNomeProc.SelectedIndexChanged
        PopulaComboParametros("Popula")
    End Sub

    ''' <summary>
    ''' Refills the search-field combo of the autocomplete panel.
    ''' </summary>
    Private Sub dplProcComplete_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplProcComplete.SelectedIndexChanged
        PopulaComboParametros("AutoComplete")
    End Sub

    ''' <summary>
    ''' Deletes saved settings from the control's Procedure element in the form's XML file; strProcs
    ''' is a semicolon-separated list of child element names. Example:
    ''' NomeProcedure;ParametroSaidaText;ParametroSaidaValue splits into three names, and for each
    ''' one the first matching child of Procedure, if any, is removed, while names with no match are
    ''' skipped.
    ''' </summary>
    Private Sub RemoveNodeProc(ByVal strProcs As String)
        Dim xmlNoProcs As XmlNodeList
        Dim xmlEl, xmlEl2 As XmlElement
        Dim strPath As String
        Dim xmlDoc As New XmlDocument
        Dim xmlNoNomeProcSel As XmlNodeList
        strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML)
        'Altera o parametro selecao na XML
        Try
            xmlDoc.Load(strPath)

            ' Only the first Objetos element is searched, and within it only the first element
            ' named after Controle. When there is no Objetos element, the file is saved back
            ' unchanged.
            xmlNoNomeProcSel = xmlDoc.GetElementsByTagName("Objetos")
            If xmlNoNomeProcSel.Count > 0 Then
                xmlEl = xmlNoNomeProcSel(0) 'Seleciona o primeiro nó que é o objetos
                Dim listaProcs() As String = strProcs.ToString.Split(";"c)
                For n As Integer = 0 To listaProcs.Length - 1
                    ' The default indexer ("Procedure") returns the first child element with that
                    ' name. If no element named after Controle exists under Objetos, Item(0) is
                    ' Nothing and this lookup throws; the Catch below logs it and the file is not
                    ' saved.
                    If xmlEl.GetElementsByTagName(Controle).Item(0)("Procedure") IsNot Nothing Then

                        ' The name is evaluated as an XPath step relative to Procedure, so it
                        ' matches direct children only, and only the first match is removed.
                        ' Children that are not listed, such as ItemsTextDistinct, remain.
                        xmlNoProcs = xmlEl.GetElementsByTagName(Controle).Item(0)("Procedure").SelectNodes(listaProcs(n))
                        If xmlNoProcs.Count > 0 Then
                            xmlEl2 = xmlNoProcs(0)
                            xmlEl.GetElementsByTagName(Controle).Item(0)("Procedure").RemoveChild(xmlEl2)
                        End If
                    End If
                Next
            End If

            xmlNoNomeProcSel = Nothing
            xmlEl = Nothing

            xmlDoc.Save(DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML))
        Catch ex As Exception
            ' Failures are logged and swallowed. The callers return True either way, so a failed
            ' removal does not keep the dialog open.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.FormsDataSources.RemoveNodeProc", ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Fills the parameter combos for the procedure selected in the combo that Modo names. Popula
    ''' fills both output combos from dplNomeProc, Seleciona fills dplParamSel from dplProcSel, and
    ''' AutoComplete fills dplParamComplete from dplProcComplete. The items are the RETURNVALUES
    ''' children of the matching DATASOURCE in the SCT file, headed by a placeholder.
    ''' </summary>
    Private Sub PopulaComboParametros(ByVal Modo As String)

        Dim strPath As String
        strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.SCT)
        Dim xmlDoc As New XmlDocument
        Dim xmlNoNi As XmlNode, xmlNoRv As XmlNode
        Dim xmlNoProc As XmlNodeList
        Dim xmlEl As XmlElement
        Dim strProcedure As String = ""
        ' Loaded without a Try, so a missing or unreadable file raises out of this method. It is
        ' caught only when the caller is CarregaDataSources, whose Catch logs it.
        xmlDoc.Load(strPath)

        'pega o documento raiz
        xmlEl = xmlDoc.DocumentElement

        ' The target combos are cleared before the search. If no data source matches, for instance
        ' when the placeholder is selected, they stay empty without even a placeholder.
        If Modo = "Popula" Then
            dplParamSaidaText.Items.Clear()
            dplParamSaidaValue.Items.Clear()
            strProcedure = dplNomeProc.SelectedValue
        ElseIf Modo = "Seleciona" Then
            dplParamSel.Items.Clear()
            strProcedure = dplProcSel.SelectedValue
        ElseIf Modo = "AutoComplete" Then
            dplParamComplete.Items.Clear()
            strProcedure = dplProcComplete.SelectedValue
        End If

        If xmlEl.HasChildNodes = True Then

            xmlNoProc = xmlEl.GetElementsByTagName("DATASOURCE")
            For intCont As Integer = 0 To xmlNoProc.Count - 1

                ' Names are compared as exact, case-sensitive strings. Only the first matching
                ' DATASOURCE is used, since both the Exit Sub and the Exit For below end the
                ' search.
                If xmlNoProc(intCont).Attributes("NAME").Value = strProcedure Then
                    For Each xmlNoNi In xmlNoProc(intCont).ChildNodes
                        ' Only the first RETURNVALUES child is read, and each of its children must
                        ' carry a NAME attribute. Example: RETURNVALUES holding CODE and LABEL
                        ' gives the output combos the items placeholder, CODE, LABEL.
                        If xmlNoNi.Name = "RETURNVALUES" Then
                            For Each xmlNoRv In xmlNoNi.ChildNodes
                                If Modo = "Popula" Then
                                    dplParamSaidaText.Items.Add(xmlNoRv.Attributes("NAME").Value)
                                    dplParamSaidaValue.Items.Add(xmlNoRv.Attributes("NAME").Value)
                                ElseIf Modo = "Seleciona" Then
                                    dplParamSel.Items.Add(xmlNoRv.Attributes("NAME").Value)
                                ElseIf Modo = "AutoComplete" Then
                                    dplParamComplete.Items.Add(xmlNoRv.Attributes("NAME").Value)
                                End If

                            Next
                            If Modo = "Popula" Then
                                ' Inserted after the names so that it lands at index 0, which the
                                ' Salvar methods treat as nothing chosen.
                                dplParamSaidaText.Items.Insert(0, MngGlossary.GetText("T44"))
                                dplParamSaidaText.SelectedIndex = 0
                                dplParamSaidaValue.Items.Insert(0, MngGlossary.GetText("T44"))
                                dplParamSaidaValue.SelectedIndex = 0
                            ElseIf Modo = "Seleciona" Then
                                dplParamSel.Items.Insert(0, MngGlossary.GetText("T44"))
                                dplParamSel.SelectedIndex = 0
                            ElseIf Modo = "AutoComplete" Then
                                dplParamComplete.Items.Insert(0, MngGlossary.GetText("T44"))
                                dplParamComplete.SelectedIndex = 0
                            End If


                            ' Leaving here skips the lines at the end of the method, which only
                            ' drop local references.
                            Exit Sub
                        End If
                    Next
                    ' Reached when the matching DATASOURCE has no RETURNVALUES child. The combos
                    ' then stay cleared and get no placeholder.
                    Exit For
                End If
            Next intCont

        End If

        xmlNoNi = Nothing
        xmlNoRv = Nothing
        xmlNoProc = Nothing
        xmlEl = Nothing
    End Sub

    ''' <summary>
    ''' Restores the control's saved choices from the form's XML file into the combos and checkboxes
    ''' that PopulaComboProcs has already filled. For each procedure combo it first selects the
    ''' saved name and then refills that combo's parameter list, so the saved parameter names can be
    ''' selected afterwards. Any exception, including a missing file, is logged, and the controls
    ''' keep whatever was set before the failure.
    ''' </summary>
    Private Sub CarregaDataSources()
        Dim xmlDoc As New XmlDocument
        Dim xmlNoNi As XmlNode
        Dim xmlNoProc As XmlNodeList
        Dim xmlEl As XmlElement
        Dim strPath As String

        strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML)

        Try
            xmlDoc.Load(strPath)

            'pega o documento raiz

            xmlEl = xmlDoc.DocumentElement

            If xmlEl.HasChildNodes = True Then

                ' Every descendant element named after Controle is processed, so if there are
                ' several, later ones override the selections made from earlier ones.
                xmlNoProc = xmlEl.GetElementsByTagName(Controle)

                Dim procs As XmlNodeList
                For intCont As Integer = 0 To xmlNoProc.Count - 1
                    If xmlNoProc(intCont).Name = Controle Then

                        ' Only the first Procedure descendant is read; it is the element under
                        ' which the Salvar methods append new settings.
                        procs = CType(xmlNoProc(intCont), XmlElement).GetElementsByTagName("Procedure")
                        If procs.Count > 0 Then
                            If procs(0).Name = "Procedure" Then

                                Dim el As XmlElement = procs(0).SelectSingleNode("NomeProcedure")
                                If Not el Is Nothing Then
                                    ' Items are matched by Text, which equals their value because
                                    ' they were added as plain strings; with duplicate names the
                                    ' last match wins. If the saved name is gone from the SCT
                                    ' file, the placeholder stays selected and the call below
                                    ' clears the output combos. The call must come after the
                                    ' selection, because it reads SelectedValue.
                                    If dplNomeProc.Items.Count > 0 Then
                                        For z As Integer = 0 To dplNomeProc.Items.Count - 1
                                            If dplNomeProc.Items(z).Text = el.InnerText Then
                                                dplNomeProc.SelectedIndex = z
                                            End If
                                        Next
                                        PopulaComboParametros("Popula")
                                    End If
                                End If

                                'combo nome Procedure de selecao
                                el = procs(0).SelectSingleNode("NomeProcedureSel")
                                ' Same restoration for the selection combo; the call below refills
                                ' dplParamSel through Seleciona mode.
                                If Not el Is Nothing Then
                                    If dplProcSel.Items.Count > 0 Then
                                        For z As Integer = 0 To dplProcSel.Items.Count - 1
                                            If dplProcSel.Items(z).Text = el.InnerText Then
                                                dplProcSel.SelectedIndex = z
                                            End If
                                        Next
                                        PopulaComboParametros("Seleciona")
                                    End If
                                End If

                                'combo nome Procedure de autocomplete
                                el = procs(0).SelectSingleNode("NomeProcedureComplete")
                                ' Same restoration for the autocomplete combo, refilling
                                ' dplParamComplete through AutoComplete mode.
                                If Not el Is Nothing Then
                                    If dplProcComplete.Items.Count > 0 Then
                                        For z As Integer = 0 To dplProcComplete.Items.Count - 1
                                            If dplProcComplete.Items(z).Text = el.InnerText Then
                                                dplProcComplete.SelectedIndex = z
                                            End If
                                        Next
                                        PopulaComboParametros("AutoComplete")
                                    End If
                                End If


                                ' Runs after the three refills above, so the parameter combos
                                ' already hold their return values. A saved parameter missing from
                                ' the list leaves the placeholder selected, and elements with
                                ' other names, such as NomeProcedure, match no Case.
                                For Each xmlNoNi In procs(0).ChildNodes
                                    Select Case xmlNoNi.Name
                                        Case "ParametroSaidaText"
                                            If dplParamSaidaText.Items.Count > 0 Then
                                                For i As Integer = 0 To dplParamSaidaText.Items.Count - 1
                                                    If dplParamSaidaText.Items(i).Text = xmlNoNi.InnerText Then
                                                        dplParamSaidaText.SelectedIndex = i
                                                    End If
                                                Next
                                            End If
                                        Case "ItemsTextDistinct"
                                            ' The flags are stored as True or False by CStr in
                                            ' SalvarDataSource, which CBool reads back. Any other
                                            ' text throws, and the Catch then stops the restoring
                                            ' of the remaining settings.
                                            chkDistinctText.Checked = CBool(xmlNoNi.InnerText)
                                        Case "ParametroSaidaValue"
                                            If dplParamSaidaValue.Items.Count > 0 Then
                                                For i As Integer = 0 To dplParamSaidaValue.Items.Count - 1
                                                    If dplParamSaidaValue.Items(i).Text = xmlNoNi.InnerText Then
                                                        dplParamSaidaValue.SelectedIndex = i
                                                    End If
                                                Next
                                            End If
                                        Case "ItemsValueDistinct"
                                            chkDistinctValue.Checked = CBool(xmlNoNi.InnerText)
                                        Case "ParametroSaidaSel"
                                            If dplParamSel.Items.Count > 0 Then
                                                For i As Integer = 0 To dplParamSel.Items.Count - 1
                                                    If dplParamSel.Items(i).Text = xmlNoNi.InnerText Then
                                                        dplParamSel.SelectedIndex = i
                                                    End If
                                                Next
                                            End If
                                        Case "ParametroSaidaComplete"
                                            If dplParamComplete.Items.Count > 0 Then
                                                For i As Integer = 0 To dplParamComplete.Items.Count - 1
                                                    If dplParamComplete.Items(i).Text = xmlNoNi.InnerText Then
                                                        dplParamComplete.SelectedIndex = i
                                                    End If
                                                Next
                                            End If
                                    End Select

                                Next
                            End If
                        End If
                        procs = Nothing
                        xmlNoNi = Nothing
                    End If
                Next intCont
            End If
        Catch ex As Exception
            ' Logged with this method's name as the source. The page still renders, with whatever
            ' was selected before the failure.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.FormsDataSources.CarregaDataSources", ex.ToString)
        Finally
            xmlDoc = Nothing
            xmlNoProc = Nothing
        End Try

    End Sub

    Private Sub TrataRegionalization()

        ' Page title, labels, button texts and checkbox texts all come from MngGlossary keys; both
        ' distinct checkboxes get the same text.
        Page.Title = MngGlossary.GetText("T130")

        lblNomeProcedure.Text = MngGlossary.GetText("T28")
        lblParametroSaidaText.Text = MngGlossary.GetText("T31")
        lblParametroSaidaValue.Text = MngGlossary.GetText("T32")
        lblParamSel.Text = MngGlossary.GetText("T33")
        lblProcSel.Text = MngGlossary.GetText("T34")

        lblNomeProcedure.Text = MngGlossary.GetText("T8")
        lblParametroSaidaText.Text = MngGlossary.GetText("T9")
        lblParametroSaidaValue.Text = MngGlossary.GetText("T10")
        btnOk.Text = MngGlossary.GetText("B4")
        btnCancel.Text = MngGlossary.GetText("B2")
        lblDataSource.Text = MngGlossary.GetText("T70")
        lblSelecao.Text = MngGlossary.GetText("T131")
        lblAutoComplete.Text = MngGlossary.GetText("autocomplete")
        lblProcComplete.Text = MngGlossary.GetText("procedure")
        lblParamComplete.Text = MngGlossary.GetText("searchfield")
        chkDistinctText.Text = MngGlossary.GetText("selectdistinct")
        chkDistinctValue.Text = MngGlossary.GetText("selectdistinct")
    End Sub

    ''' <summary>
    ''' Saves the sections whose panels are visible, in the order data source, selection,
    ''' autocomplete; the visibility set on the first load decides which sections apply. A False
    ''' from any save skips the later ones and keeps the dialog open, with lblErro showing the
    ''' message that save set.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click

        Dim validaDataSource As Boolean = True
        If pnlDataSource.Visible Then
            validaDataSource = SalvarDataSource()
        End If
        If validaDataSource Then
            If pnlSel.Visible Then
                validaDataSource = SalvarSelecao()
            End If
            If validaDataSource AndAlso pnlAutoComplete.Visible Then
                validaDataSource = SalvarComplete()
            End If
        End If

        If validaDataSource Then
            ' Runs the client-side CancelEdit function, the same call btnCancel uses, only after
            ' every attempted save returned True. Each save loads and saves the XML file
            ' separately, so a later failure does not undo what an earlier section already wrote.
            ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
        End If

    End Sub
    ''' <summary>
    ''' Writes the data source settings into the first Procedure element under the control's
    ''' element, creating any element that is missing: the procedure name, the text and value output
    ''' parameters, and the two distinct flags. Choosing the placeholder procedure removes the saved
    ''' settings instead and counts as success. Choosing a procedure without both output parameters
    ''' fails without touching the file.
    ''' </summary>
    Private Function SalvarDataSource() As Boolean
        'Verifica se e vazio
        If dplNomeProc.SelectedIndex <= 0 Then
            ' SelectedIndex is -1 or 0 here, meaning no selection or the placeholder. Only the
            ' three listed elements are removed; ItemsTextDistinct and ItemsValueDistinct stay in
            ' the file.
            RemoveNodeProc("NomeProcedure;ParametroSaidaText;ParametroSaidaValue")
            Return True
        End If

        ' Both output parameters are required once a procedure is chosen. Index 0 is the
        ' placeholder inserted by PopulaComboParametros.
        If dplParamSaidaText.SelectedIndex <= 0 Then
            lblErro.Text = MngGlossary.GetText("T127")
            lblErro.Visible = True
            Return False
        End If
        If dplParamSaidaValue.SelectedIndex <= 0 Then
            lblErro.Text = MngGlossary.GetText("T128")
            lblErro.Visible = True
            Return False
        End If
        Dim strPath As String

        Try
            strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML)

            Dim xmlDoc As New XmlDocument
            Dim xmlNoProc As XmlNodeList
            Dim xmlEl, xmlEl2 As XmlElement
            Dim xmlNoNomeProc As XmlNodeList
            Dim xmlNoParcaoSaidaText As XmlNodeList
            Dim xmlNoListaDistinctText As XmlNodeList
            Dim xmlNoParcaoSaidaValue As XmlNodeList
            Dim xmlNoListaDistinctValue As XmlNodeList

            xmlDoc.Load(strPath)

            'pega o documento raiz
            xmlEl = xmlDoc.DocumentElement

            If xmlEl.HasChildNodes = True Then
                xmlNoProc = xmlEl.GetElementsByTagName(Controle)
                For x As Integer = 0 To xmlNoProc.Count - 1
                    ' Only the first element named after Controle is updated, because of the Exit
                    ' For below. If none exists, the file is saved back unchanged.
                    If xmlNoProc(x).Name = Controle Then

                        xmlEl = CType(xmlNoProc.Item(x), XmlElement)
                        Dim xmlRemov As XmlElement

                        ' GetElementsByTagName searches all descendants, so an existing Procedure
                        ' at any depth under the control counts and no second one is created.
                        If xmlEl.GetElementsByTagName("Procedure").Count = 0 Then
                            xmlRemov = xmlDoc.CreateElement("Procedure")
                            xmlEl.AppendChild(xmlRemov)
                        End If

                        ' From here on xmlEl is the Procedure element, so the lookups below search
                        ' under it and new children are appended to it.
                        xmlEl = CType(xmlEl.GetElementsByTagName("Procedure").Item(0), XmlElement)


                        ' Each setting follows the same rule: update the first existing element of
                        ' that name under Procedure, otherwise append a new one. Saving twice
                        ' therefore overwrites the settings rather than duplicating them.
                        xmlNoNomeProc = xmlEl.GetElementsByTagName("NomeProcedure")
                        If xmlNoNomeProc.Count > 0 Then
                            xmlNoNomeProc.Item(0).InnerText = dplNomeProc.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("NomeProcedure")
                            xmlEl2.InnerText = dplNomeProc.SelectedValue
                            xmlEl.AppendChild(xmlEl2)

                        End If


                        xmlNoParcaoSaidaText = xmlEl.GetElementsByTagName("ParametroSaidaText")
                        If xmlNoParcaoSaidaText.Count > 0 Then
                            xmlNoParcaoSaidaText.Item(0).InnerText = dplParamSaidaText.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ParametroSaidaText")
                            xmlEl2.InnerText = dplParamSaidaText.SelectedValue
                            xmlEl.AppendChild(xmlEl2)

                        End If

                        xmlNoListaDistinctText = xmlEl.GetElementsByTagName("ItemsTextDistinct")
                        If xmlNoListaDistinctText.Count > 0 Then
                            ' Stored as the text True or False, which CarregaDataSources reads
                            ' back with CBool.
                            xmlNoListaDistinctText.Item(0).InnerText = CStr(chkDistinctText.Checked)

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ItemsTextDistinct")
                            xmlEl2.InnerText = CStr(chkDistinctText.Checked)
                            xmlEl.AppendChild(xmlEl2)

                        End If

                        xmlNoParcaoSaidaValue = xmlEl.GetElementsByTagName("ParametroSaidaValue")
                        If xmlNoParcaoSaidaValue.Count > 0 Then
                            xmlNoParcaoSaidaValue.Item(0).InnerText = dplParamSaidaValue.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ParametroSaidaValue")
                            xmlEl2.InnerText = dplParamSaidaValue.SelectedValue
                            xmlEl.AppendChild(xmlEl2)

                        End If

                        xmlNoListaDistinctValue = xmlEl.GetElementsByTagName("ItemsValueDistinct")
                        If xmlNoListaDistinctValue.Count > 0 Then
                            xmlNoListaDistinctValue.Item(0).InnerText = CStr(chkDistinctValue.Checked)

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ItemsValueDistinct")
                            xmlEl2.InnerText = CStr(chkDistinctValue.Checked)
                            xmlEl.AppendChild(xmlEl2)

                        End If
                        Exit For

                    End If


                Next x
            End If

            ' Writes the whole document back over the path it was loaded from.
            xmlDoc.Save(strPath)

            xmlDoc = Nothing
            xmlNoProc = Nothing
            xmlNoNomeProc = Nothing

        Catch ex As Exception
            ' Any failure while loading, editing or saving is logged, shown as a fixed message and
            ' returned as False, which keeps the dialog open.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.FormsDataSources.SalvarDataSource", ex.ToString)
            lblErro.Text = "Erro ao salvar!"
            lblErro.Visible = True
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Writes the selection procedure and its chosen parameter, with the same load, find,
    ''' update-or-append and save steps as SalvarDataSource. Here xmlEl stays on the control's
    ''' element: existing NomeProcedureSel and ParametroSaidaSel are looked up anywhere under it,
    ''' while new ones are appended to its first Procedure.
    ''' </summary>
    Private Function SalvarSelecao() As Boolean


        'Verifica se e vazio
        If dplProcSel.SelectedIndex <= 0 Then
            ' Clearing the selection also removes a SelecionarPor child of Procedure if one
            ' exists; this method never writes one.
            RemoveNodeProc("NomeProcedureSel;ParametroSaidaSel;SelecionarPor")
            Return True
        End If

        ' Only one parameter is required for a selection procedure, unlike the two required by
        ' SalvarDataSource.
        If dplParamSel.SelectedIndex <= 0 Then
            lblErro.Text = MngGlossary.GetText("T129")
            lblErro.Visible = True
            Return False
        End If

        Dim strPath As String

        Try
            strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML)

            Dim xmlDoc As New XmlDocument
            Dim xmlNoProc As XmlNodeList
            Dim xmlEl, xmlEl2 As XmlElement
            Dim xmlNoNomeProcSel As XmlNodeList
            Dim xmlNoParcaoSaidaSel As XmlNodeList


            xmlDoc.Load(strPath)

            'pega o documento raiz
            xmlEl = xmlDoc.DocumentElement

            If xmlEl.HasChildNodes = True Then
                xmlNoProc = xmlEl.GetElementsByTagName(Controle)
                For x As Integer = 0 To xmlNoProc.Count - 1
                    If xmlNoProc(x).Name = Controle Then

                        xmlEl = CType(xmlNoProc.Item(x), XmlElement)
                        Dim xmlRemov As XmlElement

                        ' Ensures a Procedure element exists, so the AppendChild calls below
                        ' always have a parent.
                        If xmlEl.GetElementsByTagName("Procedure").Count = 0 Then
                            xmlRemov = xmlDoc.CreateElement("Procedure")
                            xmlEl.AppendChild(xmlRemov)
                        End If

                        xmlNoNomeProcSel = xmlEl.GetElementsByTagName("NomeProcedureSel")
                        If xmlNoNomeProcSel.Count > 0 Then
                            xmlNoNomeProcSel.Item(0).InnerText = dplProcSel.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("NomeProcedureSel")
                            xmlEl2.InnerText = dplProcSel.SelectedValue
                            xmlEl.GetElementsByTagName("Procedure").Item(0).AppendChild(xmlEl2)
                        End If


                        xmlNoParcaoSaidaSel = xmlEl.GetElementsByTagName("ParametroSaidaSel")
                        If xmlNoParcaoSaidaSel.Count > 0 Then
                            xmlNoParcaoSaidaSel.Item(0).InnerText = dplParamSel.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ParametroSaidaSel")
                            xmlEl2.InnerText = dplParamSel.SelectedValue
                            xmlEl.GetElementsByTagName("Procedure").Item(0).AppendChild(xmlEl2)
                        End If


                        Exit For

                    End If


                Next x
            End If

            ' Saved even when no element matched Controle, in which case the content is unchanged.
            xmlDoc.Save(strPath)
            xmlDoc = Nothing
            xmlNoProc = Nothing
            xmlNoNomeProcSel = Nothing

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.FormsDataSources.SalvarDataSource", ex.ToString)
            lblErro.Text = "Erro ao salvar!"
            lblErro.Visible = True
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Writes the autocomplete procedure and search field in the same way as SalvarSelecao, using
    ''' NomeProcedureComplete and ParametroSaidaComplete as the element names. It runs only when the
    ''' autocomplete panel is visible, which PopulaComboProcs allows only for TextBox controls.
    ''' </summary>
    Private Function SalvarComplete() As Boolean

        'Verifica se e vazio
        If dplProcComplete.SelectedIndex <= 0 Then
            ' Like the selection case, clearing also removes a SelecionarPor child if present.
            RemoveNodeProc("NomeProcedureComplete;ParametroSaidaComplete;SelecionarPor")
            Return True
        End If
        If dplParamComplete.SelectedIndex <= 0 Then
            ' Shows the same glossary message as the selection check.
            lblErro.Text = MngGlossary.GetText("T129")
            lblErro.Visible = True
            Return False
        End If

        Dim strPath As String

        Try
            strPath = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(PortalID, AreaID, FormID, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), Diretorios.TipoArquivo.XML)

            Dim xmlDoc As New XmlDocument
            Dim xmlNoProc As XmlNodeList
            Dim xmlEl, xmlEl2 As XmlElement
            Dim xmlNoNomeProcComplete As XmlNodeList
            Dim xmlNoParcaoSaidaComplete As XmlNodeList

            xmlDoc.Load(strPath)

            'pega o documento raiz
            xmlEl = xmlDoc.DocumentElement

            If xmlEl.HasChildNodes = True Then
                xmlNoProc = xmlEl.GetElementsByTagName(Controle)
                For x As Integer = 0 To xmlNoProc.Count - 1
                    If xmlNoProc(x).Name = Controle Then

                        xmlEl = CType(xmlNoProc.Item(x), XmlElement)
                        Dim xmlRemov As XmlElement

                        ' Ensures a Procedure element exists, so the AppendChild calls below
                        ' always have a parent.
                        If xmlEl.GetElementsByTagName("Procedure").Count = 0 Then
                            xmlRemov = xmlDoc.CreateElement("Procedure")
                            xmlEl.AppendChild(xmlRemov)
                        End If

                        xmlNoNomeProcComplete = xmlEl.GetElementsByTagName("NomeProcedureComplete")
                        If xmlNoNomeProcComplete.Count > 0 Then
                            xmlNoNomeProcComplete.Item(0).InnerText = dplProcComplete.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("NomeProcedureComplete")
                            xmlEl2.InnerText = dplProcComplete.SelectedValue
                            xmlEl.GetElementsByTagName("Procedure").Item(0).AppendChild(xmlEl2)
                        End If

                        xmlNoParcaoSaidaComplete = xmlEl.GetElementsByTagName("ParametroSaidaComplete")
                        If xmlNoParcaoSaidaComplete.Count > 0 Then
                            xmlNoParcaoSaidaComplete.Item(0).InnerText = dplParamComplete.SelectedValue

                        Else
                            xmlEl2 = xmlDoc.CreateElement("ParametroSaidaComplete")
                            xmlEl2.InnerText = dplParamComplete.SelectedValue
                            xmlEl.GetElementsByTagName("Procedure").Item(0).AppendChild(xmlEl2)
                        End If


                        Exit For

                    End If


                Next x
            End If

            ' Saved even when no element matched Controle, in which case the content is unchanged.
            xmlDoc.Save(strPath)
            xmlDoc = Nothing
            xmlNoProc = Nothing
            xmlNoNomeProcComplete = Nothing

        Catch ex As Exception
            ' Failures are handled exactly as in the other two save methods: logged, shown as a
            ' fixed message and returned as False.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.UI.FormsDataSources.SalvarDataSource", ex.ToString)
            lblErro.Text = "Erro ao salvar!"
            lblErro.Visible = True
            Return False

        End Try
        Return True

    End Function

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes the dialog through the same client-side CancelEdit call without saving, so
        ' choices made in the combos are discarded.
        ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub
End Class
End Namespace
