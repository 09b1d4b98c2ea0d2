' A base user control for forms that lists a record's saved values, shows them read-only, or
' exports them as XML. On Load it stores the record key in the request context, registers a client
' startup script, relays the save events of a child control named Subject1, and, when IsReadOnly
' is set, swaps input controls for display-only markup. GetToXml builds an XML skeleton and fills
' it with the row that a stored procedure named after the form's alias returns. A list kept in
' HttpContext.Items and keyed by FormID lets callers record control items during one request and
' test for them. CodigoAutomatico and GUID live in ViewState and can be written only once.
Imports System.Web
Imports System.Web.UI
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Namespace DrataVia.SelbeRa.UI

''' <summary>
''' Implements IFormsModel by keeping simple flags in fields and the record identity in ViewState.
''' The host page is expected to set FormID, IsReadOnly and IsStepMessage before Load, because
''' Page_Load reads them at once.
''' </summary>
Public Class FormsBase
    Inherits UserControl
    Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel
    Public Delegate Sub Evento()

#Region "Class Variables"
    Dim blnIsReadOnly As Boolean
    Dim blnIsStepMessage As Boolean
    Dim blnIsWorkFlowForm As Boolean
    Dim blnPreviewMode As Boolean
    Dim blnIsFormsContext As Boolean
    Dim lngFormID As Integer
    ''' <summary>
    ''' Starts as an empty Hashtable, so XmlDataSources is not Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Dim objXmlDataSources As New Hashtable
    Dim blnHasWorkflowCheckedXmlSource As Boolean
    Dim blnIsFormsPostBack As Boolean

#End Region

#Region "Public Properties"


    ''' <summary>
    ''' Read by Refresh. Setting it after Load has no effect on the current tree unless Refresh is
    ''' called again.
    ''' </summary>
    Public Property IsReadOnly() As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.IsReadOnly
        Get
            Return blnIsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            blnIsReadOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, ApplyToReadOnly converts only the top level of the tree and does not recurse into
    ''' child collections.
    ''' </summary>
    Public Property IsStepMessage() As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.IsStepMessage
        Get
            Return blnIsStepMessage
        End Get
        Set(ByVal Value As Boolean)
            blnIsStepMessage = Value
        End Set
    End Property

    Public Property XmlDataSources() As Hashtable Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.XmlDataSources
        Get
            Return objXmlDataSources
        End Get
        Set(ByVal value As Hashtable)
            objXmlDataSources = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The order is fixed: the context items are set first, then the client script is registered,
    ''' then the events are wired, then Refresh runs. Refresh may replace controls in the tree.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' CodigoAutomatico reads as 0 when ViewState has no value, so this branch runs only for a
        ' form bound to an existing record.
        If CodigoAutomatico > 0 Then
            ' The key includes FormID, so several forms on one page each get their own entry. For
            ' example, FormID 12 gives the key "lngFormID_12".
            Context.Items("lngFormID_" & FormID) = CodigoAutomatico
            Context.Items("ReloadFormInfo") = True
            ' __EVENTTARGET holds the ID of the control that caused the postback. A
            ' case-insensitive match on these fragments sets SkipNotify for postbacks raised by
            ' field edits.
            If Request.Params.Item("__EVENTTARGET") IsNot Nothing Then
                If Request.Params.Item("__EVENTTARGET").ToUpper.Contains("TXTBOX") OrElse
                    Request.Params.Item("__EVENTTARGET").ToUpper.Contains("CHECK") OrElse
                    Request.Params.Item("__EVENTTARGET").ToUpper.Contains("RADIO") OrElse
                  Request.Params.Item("__EVENTTARGET").ToUpper.Contains("COMBO") Then
                    Context.Items("SkipNotify") = True
                End If
            End If
        End If

        ' A control with ID updateFormAuto must exist. cMain.GetType() is called on the result of
        ' FindControl without a check.
        Dim cMain As Control = Me.FindControl("updateFormAuto")
        ScriptManager.RegisterStartupScript(cMain, cMain.GetType(), "UPDStartScript", "formUx.init();", True)

        ' Handlers are added again on every request, because event subscriptions are not kept
        ' across postbacks.
        MakeEvents()
        Refresh()

    End Sub

    ''' <summary>
    ''' Re-raises the BeforeSave, Saving and AfterSave events of Subject1 through this control's own
    ''' events, so subscribers only need to attach to the form. If Subject1 is absent, only the
    ''' RedirectForm handler is attached.
    ''' </summary>
    Private Sub MakeEvents()
        Dim oSubject As Subject
        oSubject = CType(Me.FindControl("Subject1"), Subject)
        If oSubject IsNot Nothing Then
            AddHandler oSubject.OnBeforeSave, AddressOf CallOnBeforeSave
            AddHandler oSubject.OnSaving, AddressOf CallOnSaving
            AddHandler oSubject.OnAfterSave, AddressOf CallOnAfterSave

        End If

        AddHandler OnAfterSave, AddressOf RedirectForm
    End Sub

    ''' <summary>
    ''' Matches the exact type or any subclass, but not interfaces. The last two branches of
    ''' ApplyToReadOnly use TypeOf so that they can match interfaces.
    ''' </summary>
    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As System.Type) As Boolean

        Return (Instance.GetType Is InstanceType) OrElse (Instance.GetType.IsSubclassOf(InstanceType))

    End Function

    Private Sub ApplyToReadOnly(ByRef ControlList As ControlCollection)

        Dim lblFormControl As Object = Nothing

        For intItem As Integer = 0 To ControlList.Count - 1
            ' The variable is reset on each pass, so an unmatched control is left as it is and not
            ' replaced.
            lblFormControl = Nothing
            If IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.Panel)) Then
                ' Panels are kept and made visible, so sections hidden in edit mode are shown in
                ' read-only mode.
                ControlList.Item(intItem).Visible = True
            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.UpdatePanel)) Then

                lblFormControl = New System.Web.UI.WebControls.Panel
                With CType(ControlList.Item(intItem), System.Web.UI.UpdatePanel)

                    ' A VB array declared with a bound of Count has Count+1 slots, so the last
                    ' slot stays Nothing. The null check below skips it.
                    Dim aControls(.ContentTemplateContainer.Controls.Count) As Control
                    ' The children are copied into an array first, because Controls.Add moves each
                    ' one out of the UpdatePanel's collection, and enumerating that live
                    ' collection while it shrinks would skip items.
                    .ContentTemplateContainer.Controls.CopyTo(aControls, 0)

                    For Each c As Control In aControls
                        If c IsNot Nothing Then
                            CType(lblFormControl, System.Web.UI.WebControls.Panel).Controls.Add(c)
                        End If
                    Next

                End With

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.UpdateProgress)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(TextBox)) Then

                ' This branch handles the TextBox type that is resolved through the imported
                ' namespaces. It reads the value from an inner control named txtBox, so it must
                ' stay ahead of the plain WebControls.TextBox branch.
                lblFormControl = New System.Web.UI.WebControls.Label
                ' The text is HTML-encoded before CRLF is turned into <br />, so user text cannot
                ' add markup but line breaks still show.
                lblFormControl.Text = HttpUtility.HtmlEncode(CType(ControlList.Item(intItem).FindControl("txtBox"), System.Web.UI.WebControls.TextBox).Text).Replace(vbCrLf, "<br />")

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.TextBox)) Then

                lblFormControl = New System.Web.UI.WebControls.Label
                lblFormControl.Text = HttpUtility.HtmlEncode(CType(ControlList.Item(intItem), System.Web.UI.WebControls.TextBox).Text).Replace(vbCrLf, "<br />")

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.DropDownList)) Then

                lblFormControl = New System.Web.UI.WebControls.Label
                Dim ddl As System.Web.UI.WebControls.DropDownList = CType(ControlList.Item(intItem), System.Web.UI.WebControls.DropDownList)
                ' Uses the selected item's text when there is one, falls back to the list's Text,
                ' and then to an empty string.
                lblFormControl.Text = HttpUtility.HtmlEncode(If(ddl?.SelectedItem?.Text, If(ddl?.Text, String.Empty)))

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.RadioButtonList)) Then

                lblFormControl = New System.Web.UI.WebControls.Label
                If CType(ControlList.Item(intItem), System.Web.UI.WebControls.RadioButtonList).SelectedItem IsNot Nothing Then
                    lblFormControl.Text = CType(ControlList.Item(intItem), System.Web.UI.WebControls.RadioButtonList).SelectedItem.Text
                End If

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.CheckBoxList)) Then

                lblFormControl = New System.Web.UI.WebControls.Panel
                With CType(ControlList.Item(intItem), System.Web.UI.WebControls.CheckBoxList)

                    For x As Integer = 0 To .Items.Count - 1
                        Dim lblPS As New System.Web.UI.WebControls.Label
                        lblPS.Text = .Items(x).Text
                        ' Each option becomes a static checkbox that is checked if the item was
                        ' selected, followed by its label and a line break, so every option stays
                        ' visible along with its state.
                        CType(lblFormControl, System.Web.UI.WebControls.Panel).Controls.Add(New System.Web.UI.LiteralControl(String.Concat("<input type='checkbox' ", IIf(.Items(x).Selected, "checked='true'", ""), " />")))
                        CType(lblFormControl, System.Web.UI.WebControls.Panel).Controls.Add(lblPS)
                        CType(lblFormControl, System.Web.UI.WebControls.Panel).Controls.Add(New System.Web.UI.LiteralControl("<br>"))
                    Next

                End With

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.ValidationSummary)) Then

                ' Validators, images, input buttons and ControlValidation are replaced with empty
                ' Labels, which removes them from the read-only view.
                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.CompareValidator)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.RangeValidator)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.RegularExpressionValidator)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.CustomValidator)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.RequiredFieldValidator)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.HtmlControls.HtmlImage)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.HtmlControls.HtmlInputButton)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(DrataVia.SelbeRa.Toolbox.Web.UI.ControlValidation)) Then

                lblFormControl = New System.Web.UI.WebControls.Label

            ElseIf IsTyped(ControlList.Item(intItem), GetType(FormsFileUpload)) OrElse
                    IsTyped(ControlList.Item(intItem), GetType(System.Web.UI.WebControls.FileUpload)) Then

                ' For a plain FileUpload, fub is Nothing and fileName stays empty, so the label is
                ' hidden. Only FormsFileUpload has a stored name to show.
                lblFormControl = New System.Web.UI.WebControls.Label
                Dim fileName As String = String.Empty
                Dim fub As FormsFileUpload = TryCast(ControlList.Item(intItem), FormsFileUpload)
                If fub IsNot Nothing Then
                    fileName = fub.UploadedFileName
                End If
                If String.IsNullOrWhiteSpace(fileName) Then
                    lblFormControl.Visible = False
                Else
                    If Not (fileName.StartsWith("http")) Then
                        ' A relative path has its first character removed before the site URL is
                        ' prepended. For example, "/up/a.pdf" becomes SiteURL + "up/a.pdf".
                        fileName = String.Concat(DrataVia.ValdaRex.Management.Settings.Request.SiteURL, fileName.Substring(1))
                    End If
                    ' The link text is the part after the last slash. In the example above it is
                    ' "a.pdf". The href is attribute-encoded and the text is HTML-encoded.
                    lblFormControl.Text = String.Format("<a href=""{0}"">{1}</a>", HttpUtility.HtmlAttributeEncode(fileName), HttpUtility.HtmlEncode(fileName.Substring(fileName.LastIndexOf("/") + 1)))
                End If
            ElseIf IsTyped(ControlList.Item(intItem), GetType(HTMLControl)) Then

                lblFormControl = New System.Web.UI.WebControls.Label
                ' The editor's HTML is used without encoding, so rich content renders as authored.
                lblFormControl.Text = CType(ControlList.Item(intItem).FindControl("HTMLContent"), Telerik.Web.UI.RadEditor).Html

            ElseIf IsTyped(ControlList.Item(intItem), GetType(FormsAccessList)) Then

                lblFormControl = New System.Web.UI.WebControls.Label
                Dim sb As New System.Text.StringBuilder()

                ' Lists only the selected entries, keeping the order of ListItems. If either
                ' sequence is Nothing, the label is left empty.
                Dim selectedValues As System.Collections.Generic.IEnumerable(Of String) = DirectCast(ControlList.Item(intItem).FindControl("selItems"), DrataVia.ServerControls.SelectList).SelectedValues
                If (selectedValues IsNot Nothing) Then
                    Dim items As System.Collections.Generic.IEnumerable(Of System.Web.UI.WebControls.ListItem) = DirectCast(ControlList.Item(intItem).FindControl("selItems"), DrataVia.ServerControls.SelectList).ListItems
                    If (items IsNot Nothing) Then
                        sb.AppendLine("<ul>")

                        For Each li As System.Web.UI.WebControls.ListItem In items
                            If (selectedValues.Contains(li.Value)) Then
                                sb.AppendFormat("<li>{0}</li>", HttpUtility.HtmlEncode(li.Text))
                                sb.AppendLine()
                            End If
                        Next
                        sb.AppendLine("</ul>")
                    End If
                End If
                lblFormControl.Text = sb.ToString()

            ElseIf (TypeOf (ControlList.Item(intItem)) Is System.Web.UI.WebControls.HiddenField) Then
                lblFormControl = New System.Web.UI.WebControls.Label
                lblFormControl.Visible = False
            ElseIf TypeOf (ControlList.Item(intItem)) Is System.Web.UI.WebControls.IButtonControl Then
                lblFormControl = New System.Web.UI.WebControls.Label
                lblFormControl.Visible = False
            End If

            If Not lblFormControl Is Nothing Then
                ControlList.AddAt(intItem, CType(lblFormControl, Control))
                ControlList.RemoveAt(intItem + 1)
            End If

            If ControlList.Item(intItem).Controls.Count > 0 Then
                If IsStepMessage.Equals(False) Then
                    ApplyToReadOnly(ControlList.Item(intItem).Controls)
                End If
            End If

        Next intItem

    End Sub

    ''' <summary>
    ''' Runs the stored procedure "fd_Get_" + alias with the record key and writes each column of
    ''' the result as a child element under root/Item. For example, the alias "Cliente" calls
    ''' "fd_Get_Cliente".
    ''' </summary>
    Private Sub MakeXml(ByVal ControlList As ControlCollection, ByRef XmlDocument As System.Xml.XmlDocument, ByVal pstrRootName As String, ByVal pstrApelido As String, ByVal pintCodigoAutomatico As Integer)
        Try
            DrataVia.Library.Trace.Write("SaveForms", "MakeXml Start")
            Dim objForm As New DrataVia.SelbeRa.Management.DLFormulario
            Dim objConfiguracao As New DrataVia.SelbeRa.Structs.confFormulario
            Dim objFormsData As New DrataVia.SelbeRa.Management.DataTools
            Dim objParams As New ArrayList()
            Dim dttFilho As DataTable
            Dim strCampoChave As String

            objForm.GetInfo_Apelido(pstrApelido, DrataVia.SelbeRa.Management.DataTools.CurrentUserId)
            ' The key column name is read from configuration and defaults to CodigoAutomatico.
            strCampoChave = DrataVia.Library.Settings.GetSetting("SelbeRa.CampoChave", "CodigoAutomatico")

            DrataVia.Library.Trace.Write("SaveForms", String.Format("Codigo Automático: [{0}]", pintCodigoAutomatico))
            ' The parameter string is prefix + key field, then type "INT", size "4" and the value,
            ' joined with Separador. The key field name comes from the SelbeRa.CampoChave setting,
            ' default "CodigoAutomatico".
            objParams.Add(DrataVia.SelbeRa.Management.Constants.QRYPref("") _
                            & strCampoChave & "" & DrataVia.SelbeRa.Management.Constants.Separador _
                            & "INT" & DrataVia.SelbeRa.Management.Constants.Separador _
                            & "4" & DrataVia.SelbeRa.Management.Constants.Separador _
                            & pintCodigoAutomatico)

            ' The result table is expected to hold the row for pintCodigoAutomatico. An empty
            ' table leaves the Item element empty.
            dttFilho = DrataVia.SelbeRa.Management.DataTools.Execute("SelbeRa", String.Concat("fd_Get_", pstrApelido), objParams)

            Dim providerType = SelbeRa.Management.DataTools.GetProviderType()

            DrataVia.Library.Trace.Write("SaveForms", String.Format("dttFilho.Rows.Count: [{0}]", dttFilho.Rows.Count))
            DrataVia.Library.Trace.Write("SaveForms", String.Format("dttFilho.Columns.Count: [{0}]", dttFilho.Columns.Count))

            For intRows As Integer = 0 To dttFilho.Rows.Count - 1
                For intCols As Integer = 0 To dttFilho.Columns.Count - 1

                    Dim strColumnname = dttFilho.Columns(intCols).Caption.ToString()

                    ' Column names are upper-cased for the Oracle and XmlFast providers, so the
                    ' element names match the form those providers use.
                    If providerType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Oracle Or providerType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.XmlFast Then
                        strColumnname = strColumnname.ToUpper()
                    End If

                    XmlDocument.Item(pstrRootName).Item("Item").AppendChild(XmlDocument.CreateElement(strColumnname))

                    ' DBNull becomes an empty element. Other values are wrapped in CDATA, so
                    ' markup characters in data do not need escaping.
                    If IsDBNull(dttFilho.Rows(intRows)(dttFilho.Columns(intCols).Caption)) Then
                        XmlDocument.Item(pstrRootName).Item("Item").GetElementsByTagName(strColumnname).Item(0).InnerText = ""
                    Else
                        XmlDocument.Item(pstrRootName).Item("Item").GetElementsByTagName(strColumnname).Item(0).AppendChild(XmlDocument.CreateCDataSection(CStr(dttFilho.Rows(intRows)(strColumnname))))
                    End If

                Next
            Next
            DrataVia.Library.Trace.Write("SaveForms", "MakeXml End")
        Catch ex As Exception
            ' Errors are logged and then rethrown, so GetToXml does not return a partial document.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SelbeRa.UI.FormsBase.MakeXml", ex.ToString)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the form's XML definition file and, for each FormChild or FormGrid entry in the first
    ''' child of its root, fetches the rows whose parent GUID matches pstrGUID. Each row becomes an
    ''' element named after the entry's Facade and is appended to XmlElement after the call has
    ''' recursed into that row's own child forms.
    ''' </summary>
    Private Function CreateXMLFormChild(ByVal pintFormPaiId As Integer, ByVal pintPortalId As Integer, ByVal pintAreaId As Integer, ByRef XMLDocument As System.Xml.XmlDocument, ByVal pstrRootName As String, ByVal XmlElement As System.Xml.XmlElement, ByVal pstrGUID As String) As String

        Dim strDirectory As String
        strDirectory = SelbeRa.Management.Ferramentas.Diretorios.GetPathName(pintPortalId, pintAreaId, pintFormPaiId, SelbeRa.Management.DataTools.CurrentUserId(), SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.XML)

        Dim XmlDocumentFilho As New System.Xml.XmlDocument
        ' The definition file must exist at the path computed for this portal, area and form, or
        ' Load throws.
        XmlDocumentFilho.Load(strDirectory)

        Dim oCurrentNode As System.Xml.XmlElement
        Dim oChildNodes As System.Xml.XmlNodeList

        oCurrentNode = XmlDocumentFilho.DocumentElement

        If oCurrentNode.HasChildNodes Then

            ' Only the children of the root's first child are scanned. Entries elsewhere in the
            ' definition are ignored.
            oChildNodes = oCurrentNode.ChildNodes.Item(0).ChildNodes

            For intRows As Integer = 0 To oChildNodes.Count - 1
                ' Caso seja um Formulário Filho
                If InStr(oChildNodes.Item(intRows).Name, "FormChild") > 0 OrElse
                   InStr(oChildNodes.Item(intRows).Name, "FormGrid") > 0 Then

                    ' Pega valores do banco
                    Dim objFormsData As New DrataVia.SelbeRa.Management.DataTools
                    Dim objParams As New ArrayList()
                    Dim dttFilho As DataTable
                    Dim strCampoChave As String

                    ' The parent key column name comes from configuration, defaulting to
                    ' ParentGUID, and is sent as a VARCHAR of length 36.
                    strCampoChave = DrataVia.Library.Settings.GetSetting("SelbeRa.CampoParentGUID", "ParentGUID")
                    objParams.Add(SelbeRa.Management.Constants.QRYPref("") _
                                    & strCampoChave & "" & SelbeRa.Management.Constants.Separador _
                                    & "VARCHAR" & SelbeRa.Management.Constants.Separador _
                                    & "36" & SelbeRa.Management.Constants.Separador _
                                    & pstrGUID)

                    ' The procedure name is "fd_GetByParent_" plus the entry's Facade text. Each
                    ' entry must have a Facade child element.
                    dttFilho = SelbeRa.Management.DataTools.Execute("SelbeRa", String.Concat("fd_GetByParent_", oChildNodes.Item(intRows).Item("Facade").InnerText), objParams)

                    If (dttFilho.Rows.Count > 0) Then
                        For intRowsFilho As Integer = 0 To dttFilho.Rows.Count - 1
                            Dim oNewChildElement As System.Xml.XmlElement
                            oNewChildElement = XMLDocument.CreateElement(oChildNodes.Item(intRows).Item("Facade").InnerText)

                            For intColsFilho As Integer = 0 To dttFilho.Columns.Count - 1
                                oNewChildElement.AppendChild(XMLDocument.CreateElement(dttFilho.Columns(intColsFilho).Caption))
                                If IsDBNull(dttFilho.Rows(intRowsFilho)(dttFilho.Columns(intColsFilho).Caption)) Then
                                    oNewChildElement.GetElementsByTagName(dttFilho.Columns(intColsFilho).Caption).Item(0).InnerText = ""
                                Else
                                    oNewChildElement.GetElementsByTagName(dttFilho.Columns(intColsFilho).Caption).Item(0).AppendChild(XMLDocument.CreateCDataSection(CStr(dttFilho.Rows(intRowsFilho)(dttFilho.Columns(intColsFilho).Caption))))
                                End If
                            Next

                            Dim objDL As New SelbeRa.Management.DLFormulario
                            Dim objConfiguracaoFilho As New SelbeRa.Structs.confFormulario
                            objConfiguracaoFilho = objDL.GetInfo_Apelido(oChildNodes.Item(intRows).Item("Facade").InnerText, SelbeRa.Management.DataTools.CurrentUserId)
                            ' The recursion runs with the child form's configuration and that
                            ' row's value in the parent key column. It stops when a definition has
                            ' no child entries or a query returns no rows.
                            CreateXMLFormChild(objConfiguracaoFilho.Id, objConfiguracaoFilho.PortalID, objConfiguracaoFilho.AreaID, XMLDocument, pstrRootName, oNewChildElement, CStr(dttFilho.Rows(intRowsFilho)(strCampoChave)))
                            ' The element is attached only after its descendants have been added
                            ' to it.
                            XmlElement.AppendChild(oNewChildElement)
                        Next
                    End If

                End If
            Next

        End If


    End Function

    ''' <summary>
    ''' Forwards to the base implementation so that the interface member maps to UserControl
    ''' behaviour.
    ''' </summary>
    Overloads Sub DataBind() Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.DataBind
        MyBase.DataBind()
    End Sub
    Overloads Sub RenderControl(ByVal Writer As HtmlTextWriter) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.RenderControl
        MyBase.RenderControl(Writer)
    End Sub

#Region "Interface Methods"

    ''' <summary>
    ''' Converte os objetos TextBox e DropDownList lidos em uma coleção (System.Web.UI.ControlCollection)
    ''' para Labels de forma que os valores possam ser visualizados em modo ReadOnly (Visualizar).
    ''' </summary>
    Sub Refresh() Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.Refresh
        ' Page_Load calls this on every request, so a read-only form is converted again on each
        ' postback.
        If IsReadOnly = True Then
            ApplyToReadOnly(Controls)
        End If
    End Sub
    ''' <param name="pstrRootName">The Name of the Root Xml Node, Under which the Items Node will be added with data values of this selected form</param>
    Function GetToXml(ByVal pstrRootName As String, ByVal pstrApelido As String, ByVal pintCodigoAutomatico As Integer) As String Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.GetToXml

        Dim XmlDocument As New System.Xml.XmlDocument

        ' pstrRootName is concatenated straight into the markup, so it must be a valid XML element
        ' name. For example, "Form" gives <Form><Item/></Form>.
        XmlDocument.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><" & pstrRootName & "><Item/></" & pstrRootName & ">")

        DrataVia.Library.Trace.Write("SaveForms", "Before MakeXml")
        MakeXml(Controls, XmlDocument, pstrRootName, pstrApelido, pintCodigoAutomatico)
        DrataVia.Library.Trace.Write("SaveForms", "After MakeXml")
        ' InnerXml includes the ISO-8859-1 declaration. If MakeXml throws, the exception
        ' propagates and nothing is returned.
        Return XmlDocument.InnerXml

    End Function


    Public Sub ControlsClear() Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.ControlsClear
        Controls.Clear()
    End Sub

#End Region

#Region "Public Properties"


    Property GUID() As String Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.GUID
        Get
            ' Returns Nothing until a value has been stored.
            Return CType(ViewState.Item("GUID"), String)
        End Get
        Set(ByVal Value As String)
            ' The value is written once. Later assignments are ignored while ViewState already
            ' holds a GUID, so the identity survives postbacks.
            If ViewState.Item("GUID") Is Nothing Then
                ViewState.Item("GUID") = Value
            End If
        End Set
    End Property
    Property CodigoAutomatico() As Integer Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.CodigoAutomatico
        Get
            ' CType of Nothing to Integer yields 0, which Page_Load treats as no record.
            Return CType(ViewState.Item("CodigoAutomatico"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ' Like GUID, only the first assignment is kept.
            If ViewState.Item("CodigoAutomatico") Is Nothing Then
                ViewState.Item("CodigoAutomatico") = Value
            End If
        End Set
    End Property

    Public Event OnBeforeSave(ByVal sender As Object, e As SubjectVOEventArgs) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.OnBeforeSave
    Public Event OnSaving(ByVal sender As Object, e As SubjectVOEventArgs) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.OnSaving

    Private Sub CallOnAfterSave(ByVal sender As Object, e As SubjectVOEventArgs)
        ' Subscribers receive this form as the sender, not Subject1. The cache entry is cleared
        ' only after the handlers have run.
        RaiseEvent OnAfterSave(Me, e)

        ' Remove Itens customizados para Chave Pai
        If DrataVia.Library.CacheManagement.GetFromCache(String.Format("ParentValidation.{0}.{1}", GUID, DrataVia.SelbeRa.Structs.Tools.GetCurrentUserID)) IsNot Nothing Then
            DrataVia.Library.CacheManagement.RemoveFromCache(String.Format("ParentValidation.{0}.{1}", GUID, DrataVia.SelbeRa.Structs.Tools.GetCurrentUserID))
        End If

    End Sub

    Private Sub CallOnBeforeSave(ByVal sender As Object, e As SubjectVOEventArgs)
        ' Re-raised with Me as the sender, so subscribers see the form and not the Subject that
        ' raised it.
        RaiseEvent OnBeforeSave(Me, e)
    End Sub
    Private Sub CallOnSaving(ByVal sender As Object, e As SubjectVOEventArgs)
        RaiseEvent OnSaving(Me, e)
    End Sub

    Public Event OnAfterSave(ByVal sender As Object, e As SubjectVOEventArgs) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.OnAfterSave

    Public Property IsFormsContext As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.IsFormsContext
        Get
            Return blnIsFormsContext
        End Get
        Set(value As Boolean)
            blnIsFormsContext = value
        End Set
    End Property

    Private Sub RedirectForm(ByVal sender As Object, e As DrataVia.SelbeRa.Toolbox.Web.UI.SubjectVOEventArgs)
        ' Deprecated
    End Sub

    ''' <summary>
    ''' Looks up the form's portal and area by FormID and asks for its directory path for the
    ''' current user.
    ''' </summary>
    Function GetXmlDirectory() As String
        Dim objConfiguracao As DrataVia.SelbeRa.Structs.confFormulario = New SelbeRa.Management.DLFormulario().GetInfo_FormID(FormID, SelbeRa.Management.DataTools.CurrentUserId())
        Return SelbeRa.Management.Ferramentas.Diretorios.GetPathName(objConfiguracao.PortalID, objConfiguracao.AreaID, FormID, SelbeRa.Management.DataTools.CurrentUserId(), True)
    End Function

    ''' <summary>
    ''' Stores "name-value-text" strings in a per-request list. For example, ("cbo", "1", "Yes")
    ''' stores "cbo-1-Yes". A duplicate entry is not added twice. The list lasts only for the
    ''' current HttpContext.
    ''' </summary>
    Public Overloads Sub ControlItemsAdd(ByVal controlName As String, ByVal itemValue As String, ByVal itemText As String) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.ControlItemsAdd

        Dim items As List(Of String) = TryCast(HttpContext.Current.Items(ControlItemKey()), List(Of String))

        If (items Is Nothing) Then
            items = New List(Of String)()
        End If

        Dim newItem As String = ControlItemValue(controlName, itemValue, itemText)
        If (Not items.Contains(newItem)) Then
            items.Add(newItem)
        End If


        ' Items.Add would throw on an existing key, so Add is used only when the key is absent.
        ' Otherwise the entry is assigned.
        If (HttpContext.Current.Items(ControlItemKey()) Is Nothing) Then
            HttpContext.Current.Items.Add(ControlItemKey(), items)
        Else
            HttpContext.Current.Items(ControlItemKey()) = items
        End If
    End Sub

    ''' <summary>
    ''' Replaces any existing list with a new empty one, so checks made later in the same request
    ''' start fresh.
    ''' </summary>
    Public Overloads Sub ControlItemsClear() Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.ControlItemsClear
        If (HttpContext.Current.Items(ControlItemKey()) Is Nothing) Then
            HttpContext.Current.Items.Add(ControlItemKey(), New List(Of String)())
        Else
            HttpContext.Current.Items(ControlItemKey()) = New List(Of String)()
        End If
    End Sub

    Public Overloads Function ControlItemExists(ByVal controlName As String, ByVal itemValue As String, ByVal itemText As String) As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.ControlItemExists

        ' Returns False when no list has been created yet in this request.
        Dim items As List(Of String) = TryCast(HttpContext.Current.Items(ControlItemKey()), List(Of String))

        If (items IsNot Nothing) Then
            Return items.Contains(ControlItemValue(controlName, itemValue, itemText))
        End If

        Return False
    End Function

    ''' <summary>
    ''' The key includes FormID, so each form on a page keeps a separate list. For example, FormID
    ''' 12 gives "ControlItemsAdd12".
    ''' </summary>
    Private Function ControlItemKey() As String
        Return String.Format("ControlItemsAdd{0}", Me.FormID())
    End Function

    Private Function ControlItemValue(ByVal controlName As String, ByVal itemValue As String, ByVal itemText As String) As String
        Return String.Format("{0}-{1}-{2}", controlName, itemValue, itemText)
    End Function

#End Region

    ''' <summary>
    ''' Used as part of the context keys in Page_Load and ControlItemKey, and as the lookup key in
    ''' GetXmlDirectory. It must be set before those run.
    ''' </summary>
    Public Property FormID() As Integer Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.FormID
        Get
            Return lngFormID
        End Get
        Set(ByVal Value As Integer)
            lngFormID = Value
        End Set
    End Property


    Public Property IsWorkFlowForm As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.IsWorkFlowForm
        Get
            Return blnIsWorkFlowForm
        End Get
        Set(value As Boolean)
            blnIsWorkFlowForm = value
        End Set
    End Property

    Public Property HasWorkflowCheckedXmlSource As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.HasWorkflowCheckedXmlSource
        Get
            Return blnHasWorkflowCheckedXmlSource
        End Get
        Set(value As Boolean)
            blnHasWorkflowCheckedXmlSource = value
        End Set
    End Property

    Public Property isFormsPostBack As Boolean Implements DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel.isFormsPostBack
        Get
            Return blnIsFormsPostBack
        End Get
        Set(value As Boolean)
            blnIsFormsPostBack = value
        End Set
    End Property

End Class

End Namespace
