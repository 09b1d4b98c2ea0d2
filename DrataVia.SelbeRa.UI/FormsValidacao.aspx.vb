' Lets a user edit the validation settings of one text-box field of a form, which are stored as
' child elements of that field's node in an XML file whose path is built from the portal, area and
' form ids and the current user id. Page_Load decodes the form id and field name from the query
' string and looks the form up to get PortalID and AreaID, which XmlConfigPath needs. On the first
' request it localizes the labels, fills the regex and date-range lists, and then calls
' CarregaValidacao to load the field's saved settings into the controls. The panel visibility set
' by VerificaTipoCampo and the change handlers decides what btnSalvar writes or removes. btnSalvar
' then saves the file and asks the browser to close the editor through CancelEdit().
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings
Imports System.Net.Mail
Imports DrataVia.ConnectionString
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports System.Xml
Imports System.Xml.Linq
Imports System.Collections.Generic

Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs

Namespace DrataVia.SelbeRa.UI
    ''' <summary>
    ''' The key values live in ViewState so they survive postbacks, while the XML document and its
    ''' path are cached in plain properties and last only for one request.
    ''' </summary>
    Public Class FormsValidacao
        Inherits System.Web.UI.Page
#Region "/* Propriedades */"

        Private strMsgErro As String

        ''' <summary>
        ''' Stored in ViewState as a string and parsed back; when the key is absent the getter falls
        ''' through and returns 0, the Integer default.
        ''' </summary>
        Private Property FormID As Integer
            Get
                If ViewState("FormID") IsNot Nothing Then
                    Return Convert.ToInt32(ViewState("FormID"))
                End If
            End Get
            Set(value As Integer)
                ViewState.Add("FormID", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Same ViewState pattern as FormID, but filled from the form lookup in Page_Load rather
        ''' than from the query string.
        ''' </summary>
        Private Property PortalID As Integer
            Get
                If ViewState("PortalID") IsNot Nothing Then
                    Return Convert.ToInt32(ViewState("PortalID"))
                End If
            End Get
            Set(value As Integer)
                ViewState.Add("PortalID", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Same ViewState pattern as PortalID; it is also one of the ids that locate the XML file.
        ''' </summary>
        Private Property AreaID As Integer
            Get
                If ViewState("AreaID") IsNot Nothing Then
                    Return Convert.ToInt32(ViewState("AreaID"))
                End If
            End Get
            Set(value As Integer)
                ViewState.Add("AreaID", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Name of the field's element in the XML file, kept under the ViewState key "ControleID";
        ''' the getter returns an empty string, not Nothing, when unset.
        ''' </summary>
        Private Property Controle As String
            Get
                If ViewState("ControleID") IsNot Nothing Then
                    Return (ViewState("ControleID").ToString())
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                ViewState.Add("ControleID", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Taken from the query string as is and used only in Page_Load's ExisteCampo check.
        ''' </summary>
        Private Property Apelido As String
            Get
                If ViewState("Apelido") IsNot Nothing Then
                    Return (ViewState("Apelido").ToString())
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                ViewState.Add("Apelido", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Per-request cache of the loaded file; btnSalvar and CarregaValidacao set it back to
        ''' Nothing so the next read comes from disk again.
        ''' </summary>
        Private Property _xmlConfigFile() As XmlDocument

        Private ReadOnly Property XmlConfigFile() As XmlDocument
            Get

                ' Loads lazily on first access, so PortalID, AreaID and FormID must already be
                ' set, because XmlConfigPath is built from them.
                If (_xmlConfigFile Is Nothing) Then
                    _xmlConfigFile = New XmlDocument()
                    _xmlConfigFile.Load(XmlConfigPath)
                End If

                Return _xmlConfigFile

            End Get

        End Property

        Private Property _xmlConfigPath() As String

        Private ReadOnly Property XmlConfigPath() As String
            Get

                ' Computed once per request and never reset, so the ids it uses must not change
                ' after the first read.
                If (String.IsNullOrWhiteSpace(_xmlConfigPath)) Then

                    ' The current user id is part of the lookup along with the three ids.
                    _xmlConfigPath = Diretorios.GetPathName(PortalID, AreaID, FormID,
                                                            DataTools.CurrentUserId(),
                                                            Diretorios.TipoArquivo.FormData)

                End If

                Return _xmlConfigPath

            End Get

        End Property
#End Region

#Region "/* Methods */"

        ''' <summary>
        ''' Runs on every request before the postback event handlers, so the ids needed to build the
        ''' file path are in place when btnSalvar runs.
        ''' </summary>
        Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load

            'Monta valores da chave composta 
            Me.FormID = Encryption.DecNumber(Me.Request.QueryString("FormID"))
            ' The field name arrives encrypted, like FormID, and is decrypted before it is stored.
            Me.Controle = Encryption.DecQueryStr(Me.Request.QueryString("Controle"))
            Me.Apelido = Me.Request.QueryString("Apelido")

            Dim dataLayer As DLFormulario = New DLFormulario()
            Dim formInfo As confFormulario = New confFormulario()

            'Carrega informação do formulário
            formInfo = dataLayer.GetInfo_FormID(Me.FormID, DataTools.CurrentUserId())
            ' PortalID and AreaID come from the form lookup, not from the query string.
            Me.PortalID = formInfo.PortalID
            Me.AreaID = formInfo.AreaID

            ' PopulaDropDown must run before CarregaValidacao so that saved Range values can be
            ' matched against the date-list items.
            If Not Page.IsPostBack Then

                'Carrega labels e textos da tela conforme idioma.
                TrataRegionalization()
                PopulaRegularExpression()
                Inicializa()

                PopulaDropDown()

                'Carrega o formulario com os outros controles que já foram adicionados
                CarregaValidacao()

            End If

            ' The page is marked as already expired, private and not stored, so the browser does
            ' not show a stale copy of the settings.
            Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
            Response.Cache.SetCacheability(HttpCacheability.Private)
            Response.Cache.SetValidUntilExpires(False)
            Response.Cache.SetNoStore()

            ' Once the field already exists for the form, its type is locked: a date field may
            ' only move between the choices still enabled, and any other type disables the whole
            ' list.
            If dataLayer.ExisteCampo(formInfo.Apelido, Me.Apelido, DataTools.CurrentUserId()) > 0 Then
                'Campo não pode ter o Tipo alterado.
                If rblTipoCampo.SelectedValue = "DateTime" OrElse rblTipoCampo.SelectedValue = "DateTimeFull" Then
                    ' Items 0, 3 and 4 are disabled, so only items 1 and 2 remain selectable.
                    rblTipoCampo.Items(0).Enabled = False
                    rblTipoCampo.Items(3).Enabled = False
                    rblTipoCampo.Items(4).Enabled = False
                Else
                    rblTipoCampo.Enabled = False
                End If
            End If
        End Sub

        Private Sub ddlDataInicial_SelectedIndexChanged(sender As Object, e As EventArgs) _
                Handles ddlDataInicial.SelectedIndexChanged
            ' Index 0 is the "custom date" entry, so only that choice shows the text box for a
            ' typed value.
            If ddlDataInicial.SelectedIndex > 0 Then
                txtDataInicial.Visible = False
            Else
                txtDataInicial.Visible = True
            End If
        End Sub

        Private Sub ddlDataFinal_SelectedIndexChanged(sender As Object, e As EventArgs) _
                Handles ddlDataFinal.SelectedIndexChanged
            ' Same rule as the start date: any predefined choice hides the text box.
            If ddlDataFinal.SelectedIndex > 0 Then
                txtDataFinal.Visible = False
            Else
                txtDataFinal.Visible = True
            End If
        End Sub

        Private Sub TrataRegionalization()
            ' All visible texts come from glossary keys, so the item order of both radio lists
            ' must match the keys set here.
            Me.Page.Title = DrataVia.SelbeRa.Management.MngGlossary.GetText("T40")

            lblTipoCampo.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T79")
            rblTipoCampo.Items(0).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T51")
            rblTipoCampo.Items(1).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T61")
            rblTipoCampo.Items(2).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T160")
            rblTipoCampo.Items(3).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T80")
            rblTipoCampo.Items(4).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T81")

            lblValidacao.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T40")
            rblValidacao.Items(0).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T82")
            rblValidacao.Items(1).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T83")
            rblValidacao.Items(2).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T84")
            rblValidacao.Items(3).Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T85")
            ' Padded with spaces because the label sits between two other controls.
            lblOu.Text = " " & DrataVia.SelbeRa.Management.MngGlossary.GetText("T86") & " "

            lblExpressao.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T87")
            chkRange.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T88")
            lblDataInicial.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T89")
            lblDataFinal.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("T90")

            btnSalvar.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("B4")
            btnCancela.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("B2")
            strMsgErro = DrataVia.SelbeRa.Management.MngGlossary.GetText("E14")

            lblDecimalPrecision.Text = "Precisão"
        End Sub

        ''' <summary>
        ''' Fills the regex list from a dataset read with its schema, using each entry's Name as the
        ''' text and its Tag as the value.
        ''' </summary>
        Private Sub PopulaRegularExpression()
            Dim strPath As String
            Dim strPathSchema As String
            strPath = AppSettings.Paths.RootPhysical & "WFResources\Common\Regex\RegularExpressions.xml"
            strPathSchema = AppSettings.Paths.RootPhysical & "WFResources\Common\Regex\RegularExpressions.xsd"

            Dim fs As New FileInfo(strPath)
            Try
                ' When the XML file is missing, the list is left unchanged.
                If (fs.Exists()) Then
                    ddlExpressao.Items.Clear()
                    Dim ds As New DataSet
                    ds.ReadXmlSchema(strPathSchema)
                    ds.ReadXml(strPath)
                    ddlExpressao.DataSource = ds
                    ddlExpressao.DataTextField = "Name"
                    ddlExpressao.DataValueField = "Tag"
                    ddlExpressao.DataBind()
                    ' The prompt goes in at index 0, so SelectedIndex > 0 means a real expression
                    ' was picked.
                    ddlExpressao.Items.Insert(0, DrataVia.SelbeRa.Management.MngGlossary.GetText("T91"))
                    ddlExpressao.SelectedIndex = 0
                End If
            Catch oEx As Exception
                Throw oEx
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the child elements of the field's node from the current controls, adding or
        ''' updating shown settings and removing those whose panel is hidden, then saves the file
        ''' and closes the editor.
        ''' </summary>
        Private Sub btnSalvar_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles btnSalvar.Click

            Dim lstCamposDaSessao As XmlNodeList

            Try

                Dim parentList As XmlElement

                ' This access loads the document; the CreateElement calls below use _xmlConfigFile
                ' directly and depend on this load having happened.
                parentList = XmlConfigFile.DocumentElement

                If parentList.HasChildNodes = True Then

                    ' GetElementsByTagName searches all descendants; unlike CarregaValidacao, the
                    ' loop updates every element whose name matches rather than stopping at the
                    ' first.
                    lstCamposDaSessao = parentList.GetElementsByTagName(Controle)

                    For i As Integer = 0 To lstCamposDaSessao.Count - 1
                        If lstCamposDaSessao.Item(i).Name = Controle Then
                            Dim xelParent As XmlElement = CType(lstCamposDaSessao.Item(i), XmlElement)
                            Dim xeCampos As XmlNodeList = xelParent.GetElementsByTagName("TipoCampo")
                            ' Update-or-append pattern, used again for Range, ExpressaoRegular and
                            ' ValidacaoCustomizada.
                            If (xeCampos.Count > 0) Then
                                xelParent.Item("TipoCampo").InnerText = rblTipoCampo.SelectedValue
                            Else
                                Dim xet As XmlElement = _xmlConfigFile.CreateElement("TipoCampo")
                                xet.InnerText = rblTipoCampo.SelectedValue
                                xelParent.AppendChild(xet)
                            End If

                            'Adiciona Casa Decimal
                            If pnlDecimal.Visible Then

                                ' Precisao is written only while the decimal panel is shown;
                                ' otherwise any stored value is left as it was.
                                If xelParent.Item("Precisao") Is Nothing Then

                                    Dim xet As XmlElement = _xmlConfigFile.CreateElement("Precisao")
                                    xelParent.AppendChild(xet)
                                End If

                                ' A positive numeric entry is kept; blank, "0" or non-numeric text
                                ' stores "2".
                                If IsNumeric(txtprecision.Text) AndAlso CInt(txtprecision.Text) > 0 Then
                                    xelParent.Item("Precisao").InnerText = txtprecision.Text
                                Else
                                    xelParent.Item("Precisao").InnerText = "2"
                                End If
                            End If

                            ' Both date choices are stored as TipoCampo "DateTime", and
                            ' TipoCampoDescr keeps them apart: DateTimeFull gives "DATETIME" and
                            ' DateTime gives "DATE". CarregaValidacao reverses this mapping.
                            If rblTipoCampo.SelectedValue.ToUpper().StartsWith("DATETIME") Then
                                xelParent.Item("TipoCampo").InnerText = "DateTime"

                                If xelParent.Item("TipoCampoDescr") Is Nothing Then
                                    Dim xet As XmlElement = _xmlConfigFile.CreateElement("TipoCampoDescr")
                                    xelParent.AppendChild(xet)
                                End If

                                If rblTipoCampo.SelectedValue.ToUpper().Equals("DATETIMEFULL") Then
                                    xelParent.Item("TipoCampoDescr").InnerText = "DATETIME"
                                ElseIf rblTipoCampo.SelectedValue.ToUpper().Equals("DATETIME") Then
                                    xelParent.Item("TipoCampoDescr").InnerText = "DATE"
                                End If
                            End If

                            ' The range is written only while the date panel is shown and the
                            ' range box is checked.
                            If (pnlDate.Visible AndAlso chkRange.Checked) Then

                                xeCampos = xelParent.GetElementsByTagName("Range")

                                ' Index 0 keeps the typed text; any other choice copies its value
                                ' into the text box, either "0" for today or another field's
                                ' element name.
                                If ddlDataInicial.SelectedIndex > 0 Then
                                    txtDataInicial.Text = ddlDataInicial.SelectedValue
                                End If

                                If ddlDataFinal.SelectedIndex > 0 Then
                                    txtDataFinal.Text = ddlDataFinal.SelectedValue
                                End If

                                ' Stored as "start;end", for example "0;TextBox7" for today up to
                                ' the date in TextBox7.
                                If (xeCampos.Count > 0) Then
                                    xelParent.Item("Range").InnerText =
                                        String.Concat(txtDataInicial.Text, ";", txtDataFinal.Text)
                                Else
                                    Dim xet As XmlElement = _xmlConfigFile.CreateElement("Range")
                                    xet.InnerText = String.Concat(txtDataInicial.Text, ";", txtDataFinal.Text)
                                    xelParent.AppendChild(xet)
                                End If
                            End If

                            ' Runs after the write above, so a range with both ends blank is
                            ' written and then removed again, as is any range while the panel is
                            ' hidden or the box unchecked.
                            If ((Not pnlDate.Visible) OrElse (Not chkRange.Checked) OrElse
                                (String.IsNullOrWhiteSpace(txtDataInicial.Text) AndAlso
                                 String.IsNullOrWhiteSpace(txtDataFinal.Text))) Then
                                xeCampos = xelParent.GetElementsByTagName("Range")
                                If (xeCampos.Count > 0) Then
                                    For j As Integer = 0 To xeCampos.Count - 1
                                        If xeCampos.Item(j).Name = "Range" Then
                                            xelParent.RemoveChild(xeCampos.Item(j))
                                        End If
                                    Next
                                End If
                            End If

                            ' A choice from the dropdown wins over the typed expression.
                            If pnlExpressaoRegular.Visible Then
                                Dim strExpressao As String

                                If ddlExpressao.SelectedIndex > 0 Then
                                    strExpressao = ddlExpressao.SelectedValue
                                Else
                                    strExpressao = txtExpressao.Text
                                End If

                                xeCampos = xelParent.GetElementsByTagName("ExpressaoRegular")
                                If (xeCampos.Count > 0) Then
                                    xelParent.Item("ExpressaoRegular").InnerText = strExpressao
                                Else
                                    Dim xet As XmlElement = _xmlConfigFile.CreateElement("ExpressaoRegular")
                                    xet.InnerText = strExpressao
                                    xelParent.AppendChild(xet)
                                End If
                            Else
                                ' A hidden regex panel, meaning any validation other than
                                ' ExpressaoRegular, drops the stored expression.
                                xeCampos = xelParent.GetElementsByTagName("ExpressaoRegular")
                                If (xeCampos.Count > 0) Then
                                    For j As Integer = 0 To xeCampos.Count - 1
                                        If xeCampos.Item(j).Name = "ExpressaoRegular" Then
                                            xelParent.RemoveChild(xeCampos.Item(j))
                                        End If
                                    Next
                                End If
                            End If

                            ' Only CPF and CNPJ are kept as custom validation; any other choice
                            ' removes the element.
                            If rblValidacao.SelectedValue = "CPF" Or rblValidacao.SelectedValue = "CNPJ" Then
                                xeCampos = xelParent.GetElementsByTagName("ValidacaoCustomizada")

                                If (xeCampos.Count > 0) Then
                                    xelParent.Item("ValidacaoCustomizada").InnerText = rblValidacao.SelectedValue
                                Else
                                    Dim xet As XmlElement = _xmlConfigFile.CreateElement("ValidacaoCustomizada")
                                    xet.InnerText = rblValidacao.SelectedValue
                                    xelParent.AppendChild(xet)
                                End If
                            Else
                                xeCampos = xelParent.GetElementsByTagName("ValidacaoCustomizada")
                                If (xeCampos.Count > 0) Then
                                    For j As Integer = 0 To xeCampos.Count - 1
                                        If xeCampos.Item(j).Name = "ValidacaoCustomizada" Then
                                            xelParent.RemoveChild(xeCampos.Item(j))
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If

                ' The file is saved even when no element matched Controle, which writes it back
                ' unchanged.
                XmlConfigFile.Save(XmlConfigPath)
            Catch ex As Exception
                ' On any error the event is logged and the file is not saved, but the Finally
                ' block still closes the editor.
                DrataVia.Monitoring.Events.Raise(EventTypes.Error,
                             "SelbeRa.UI.FormsValidacao.btnSalvar_Click",
                             ex.ToString(),
                             EventCodes.ArquivoCorrompido,
                             Nothing)
            Finally
                ' Drops the cached document so a later read reloads the saved file.
                _xmlConfigFile = Nothing
                lstCamposDaSessao = Nothing
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
            End Try

            ' Uses the same type and key as the Finally block, so the script is registered only
            ' once.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
        End Sub

        ''' <summary>
        ''' Closes the editor without touching the file.
        ''' </summary>
        Private Sub btnCancela_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancela.Click
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
        End Sub

        Private Sub rblTipoCampo_SelectedIndexChanged(sender As Object, e As EventArgs) _
                Handles rblTipoCampo.SelectedIndexChanged
            ' Changing the type re-runs the panel logic, and the new panel visibility changes what
            ' btnSalvar keeps or removes.
            VerificaTipoCampo()
        End Sub

        Private Sub rblValidacao_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles rblValidacao.SelectedIndexChanged
            ' Only the ExpressaoRegular option shows the regex panel; on save, a hidden panel
            ' means the expression is removed.
            If (rblValidacao.SelectedValue = "ExpressaoRegular") Then
                Me.pnlExpressaoRegular.Visible = True
            Else
                Me.pnlExpressaoRegular.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' Hides every type-specific panel, including the regex panel, and then shows only the one
        ''' for the selected type; types without a case show none.
        ''' </summary>
        Private Sub VerificaTipoCampo()
            pnlTexto.Visible = False
            pnlDate.Visible = False
            pnlDecimal.Visible = False
            pnlExpressaoRegular.Visible = False

            Select Case rblTipoCampo.SelectedItem.Value
                Case "nVarChar"
                    pnlTexto.Visible = True
                    ' Choosing text resets the validation list to its first option.
                    rblValidacao.SelectedIndex = 0
                Case "DateTime", "DateTimeFull"
                    pnlDate.Visible = True
                Case "Decimal"
                    Me.pnlDecimal.Visible = True
            End Select
        End Sub

        Private Sub chkRange_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles chkRange.CheckedChanged
            ' pnlRangeData only controls what is shown; btnSalvar checks chkRange.Checked itself.
            If chkRange.Checked Then
                pnlRangeData.Visible = True
            Else
                pnlRangeData.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' Sets the first-load visibility before CarregaValidacao turns panels on for saved
        ''' settings.
        ''' </summary>
        Private Sub Inicializa()
            pnlExpressaoRegular.Visible = False
            pnlDate.Visible = False
            pnlRangeData.Visible = False
            PopulaRegularExpression()
        End Sub

        ''' <summary>
        ''' Fills both date-range lists with two fixed entries followed by the other date fields of
        ''' the same form, sorted by caption.
        ''' </summary>
        Private Sub PopulaDropDown()
            ' Any failure here is discarded and leaves both date lists unbound.
            Try
                Dim query As IEnumerable(Of XElement)
                Dim dateList As List(Of ListItem)

                Dim xml As XElement = XElement.Load(XmlConfigPath)

                ' Takes the children of "Objetos" whose names start with "TEXTBOX" in any case,
                ' leaving out the field being edited; that exclusion compares names
                ' case-sensitively.
                query = From l In xml.Element("Objetos").Elements()
                        Where l.Name.ToString.ToUpperInvariant.StartsWith("TEXTBOX") AndAlso Not l.Name.ToString.Equals(Controle)
                        Select l

                Dim dateField As IEnumerable(Of ListItem)

                dateList = New List(Of ListItem)()

                For i As Integer = 0 To query.Count() - 1
                    ' The case-insensitive match on "DATETIME" catches both date variants, because
                    ' btnSalvar stores both as "DateTime".
                    If (query(i).Element("TipoCampo") IsNot Nothing AndAlso
                        query(i).Element("TipoCampo").Value.ToUpperInvariant().Equals("DATETIME")) Then
                        Dim value As String

                        value = query(i).Name.ToString()

                        Dim caption As String

                        ' A missing or blank Apelido falls back to the element name, so the
                        ' caption is never empty.
                        caption = If(query(i).Element("Apelido") Is Nothing OrElse
                                    String.IsNullOrWhiteSpace(query(i).Element("Apelido").Value), value,
                                    query(i).Element("Apelido").Value)

                        dateList.Add(New ListItem(caption, value))
                    End If
                Next

                ' Sorting happens before the fixed entries are added, so those stay at indexes 0
                ' and 1.
                dateField = From l In dateList Order By l.Text Select l

                dateList = New List(Of ListItem)()

                ' Index 0 is the custom-date entry, which the SelectedIndex > 0 checks rely on,
                ' and index 1 has the value "0" for today.
                dateList.Add(New ListItem(DrataVia.SelbeRa.Management.MngGlossary.GetText("customdate"), "custom date"))
                dateList.Add(New ListItem(DrataVia.SelbeRa.Management.MngGlossary.GetText("today"), "0"))

                dateList.AddRange(dateField)

                ' Both lists are bound to the same items, so a stored value found in one is also
                ' found in the other.
                ddlDataInicial.DataSource = dateList
                ddlDataInicial.DataTextField = "Text"
                ddlDataInicial.DataValueField = "Value"
                ddlDataInicial.DataBind()

                ddlDataFinal.DataSource = dateList
                ddlDataFinal.DataTextField = "Text"
                ddlDataFinal.DataValueField = "Value"
                ddlDataFinal.DataBind()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Loads the saved settings of the field's first matching element into the controls,
        ''' visiting its children in document order.
        ''' </summary>
        Private Sub CarregaValidacao()
            Dim parentList As XmlElement
            Dim lstCamposDaSessao As XmlNodeList
            Dim xnMore As XmlNode
            'Carrega campos da session
            parentList = XmlConfigFile.DocumentElement

            If parentList.HasChildNodes = True Then
                lstCamposDaSessao = parentList.GetElementsByTagName(Controle)

                For i As Integer = 0 To lstCamposDaSessao.Count - 1
                    If lstCamposDaSessao.Item(i).Name = Controle Then
                        ' Order matters: TipoCampo calls VerificaTipoCampo, which hides the regex
                        ' panel and may reset the validation list, so settings read before it can
                        ' be overridden; btnSalvar appends TipoCampo before the other elements.
                        For Each xnMore In lstCamposDaSessao.Item(i).ChildNodes
                            Select Case xnMore.Name
                                Case "Range"
                                    Me.chkRange.Checked = True
                                    Me.pnlRangeData.Visible = True

                                    ' For "0;TextBox7", the start becomes "0", which matches the
                                    ' today entry and is selected with the text box cleared;
                                    ' "TextBox7" is then matched in the end list the same way.
                                    txtDataInicial.Text = Split(xnMore.InnerText, ";")(0)

                                    If ddlDataInicial.Items.FindByValue(txtDataInicial.Text) IsNot Nothing Then
                                        ddlDataInicial.SelectedValue = txtDataInicial.Text
                                        txtDataInicial.Text = String.Empty
                                    End If

                                    ' The end value is taken from the second part after the ";"
                                    ' separator.
                                    txtDataFinal.Text = Split(xnMore.InnerText, ";")(1)

                                    If ddlDataFinal.Items.FindByValue(txtDataFinal.Text) IsNot Nothing Then
                                        ddlDataFinal.SelectedValue = txtDataFinal.Text
                                        txtDataFinal.Text = String.Empty
                                    End If

                                ' The type is selected directly from the stored value.
                                Case "TipoCampo"
                                    'busca o valor correspondente do tipo de campo, e seleciona no combo o valor esperado
                                    Me.rblTipoCampo.SelectedValue = xnMore.InnerText

                                    If xnMore.InnerText.ToUpper().Equals("DATETIME") Then

                                        ' TipoCampoDescr is read from the first matching element,
                                        ' and only "DATETIME" selects DateTimeFull; a missing or
                                        ' other value selects DateTime.
                                        If lstCamposDaSessao.Item(0)("TipoCampoDescr") IsNot Nothing AndAlso
                                           lstCamposDaSessao.Item(0)("TipoCampoDescr").InnerText.Equals("DATETIME") Then
                                            Me.rblTipoCampo.ClearSelection()
                                            Me.rblTipoCampo.SelectedValue = "DateTimeFull"
                                        Else
                                            Me.rblTipoCampo.ClearSelection()
                                            Me.rblTipoCampo.SelectedValue = "DateTime"
                                        End If
                                    End If

                                    ' Shows the panel for the loaded type.
                                    VerificaTipoCampo()

                                ' The expression goes into the text box, and if it equals a
                                ' dropdown value that item is selected and the text box is
                                ' cleared, following the same rule btnSalvar uses when it picks
                                ' between them.
                                Case "ExpressaoRegular"
                                    Me.pnlExpressaoRegular.Visible = True
                                    Me.txtExpressao.Text = xnMore.InnerText
                                    Me.rblValidacao.SelectedValue = "ExpressaoRegular"

                                    'Tenta selecionar a exprecao em cada item do DropDown
                                    For ecount As Integer = 0 To ddlExpressao.Items.Count - 1
                                        If ddlExpressao.Items(ecount).Value = xnMore.InnerText Then
                                            ddlExpressao.SelectedIndex = ecount
                                            Me.txtExpressao.Text = ""
                                            Exit For
                                        End If
                                    Next

                                Case "ValidacaoCustomizada"
                                    ' Any value other than "CPF" selects CNPJ.
                                    If xnMore.InnerText = "CPF" Then
                                        Me.rblValidacao.SelectedValue = "CPF"
                                    Else
                                        Me.rblValidacao.SelectedValue = "CNPJ"
                                    End If
                                Case "Precisao"

                                    ' Shown as stored, with no check.
                                    txtprecision.Text = xnMore.InnerText
                            End Select
                        Next

                        ' Syncs the text boxes with the selected date entries, as the
                        ' SelectedIndexChanged handlers do.
                        If chkRange.Checked Then
                            If (ddlDataInicial.SelectedIndex > 0) Then
                                txtDataInicial.Visible = False
                            Else
                                txtDataInicial.Visible = True
                            End If

                            If (ddlDataFinal.SelectedIndex > 0) Then
                                txtDataFinal.Visible = False
                            Else
                                txtDataFinal.Visible = True
                            End If
                        End If

                        ' Stops after the first element with the matching name.
                        Exit For
                    End If
                Next
            End If

            ' Drops the cached document so later reads reload the file.
            _xmlConfigFile = Nothing
            parentList = Nothing

        End Sub
#End Region
    End Class
End Namespace
