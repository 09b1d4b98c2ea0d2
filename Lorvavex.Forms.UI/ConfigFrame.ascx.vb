' Drives a property panel for one control of a form being edited. On each load it reads name=value
' pairs from a hidden field, picks the matching ControlConfig from FormControlsConfig (or creates
' one), and fills the panel's inputs from it. Child controls are found by ID prefix: "ph", "pnl"
' and "det" are containers walked recursively, "txt", "ddl" and "ctx" inputs bind to the config
' property named by the ID minus its three-letter prefix, and "lbl"/"lnk" are skipped. ControlId,
' CurrentConfig and a setup flag live in ViewState, so a config is reloaded only when the
' selection changes or a refresh is requested.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ServerControls
Imports Lorvavex.Forms.Management
Imports DrataVia.Globalization
Imports Telerik.Web.UI
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.ServerControls

Partial Public Class ConfigFrame
    Inherits EditorChildControl

    'PROPERTIES

    Private Property ControlId As String
        Get
            Return ViewState("ControlId")
        End Get
        Set(value As String)
            ViewState.Add("ControlId", value)
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState across postbacks, so the ControlConfig instance must be something
    ''' ViewState can serialize.
    ''' </summary>
    Private Property CurrentConfig As ControlConfig
        Get
            Return ViewState("CurrentConfig")
        End Get
        Set(value As ControlConfig)
            ViewState.Add("CurrentConfig", value)
        End Set
    End Property

    Private Property Initialized As Boolean
        Get

            ' A missing entry means the one-time label setup in Page_Load has not yet run.
            If ViewState("ConfigInitialized") Is Nothing Then
                Return False
            End If

            Return ViewState("ConfigInitialized")
        End Get
        Set(value As Boolean)
            ViewState.Add("ConfigInitialized", value)
        End Set
    End Property

    '///////////////////////////////////////////////////////////////////////////

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' With no form there is nothing to configure, and Initialized stays False, so setup
            ' runs on the first load that has a FormId.
            If FormId = Nothing Then
                Exit Sub
            End If

            ' Localization and the context pickers' FormId are assigned once, guarded by the flag
            ' stored in ViewState.
            If Not Initialized Then
                TrataRegionalization()
                Initialized = True
                ctxDefaultValue.FormId = FormId
                ctxConditionalShow.FormId = FormId
            End If

            ' Must run first: LoadParams sets ControlId, which AddControlEvents and
            ' CheckChangeFields both read to decide whether to do anything.
            LoadParams()

            AddControlEvents()
            CheckChangeFields()

            ' The response is marked already expired, private and no-store, so a cached copy built
            ' for an earlier selection is not shown again.
            Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
            Response.Cache.SetCacheability(HttpCacheability.Private)
            Response.Cache.SetValidUntilExpires(False)
            Response.Cache.SetNoStore()

        Catch ex As Exception
            ' Any failure is logged as an Information event and the page renders with whatever
            ' state was set before the exception.
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "SelbeRa.ConfigFrame.Page_Load", ex.ToString, EventCodes.SelbeRa_ConfigFrame, Nothing)
        End Try
    End Sub

    Private Sub LoadParams()
        ' The previous selection is captured before ControlId is cleared; the comparison below
        ' uses it to decide whether to reload.
        Dim currentControlId As String = ControlId

        ' Starting empty and hidden means a hidden value without OBJECTNAME leaves no selection,
        ' and PreRender then shows the noselection text.
        ControlId = String.Empty
        pnlPagina.Visible = False

        Dim moduleid As String = Nothing
        Dim forceRefresh As Boolean = False

        ' Example: "OBJECTNAME=txt1&MODITEMID=m1&REFRESHCONFIG=true" yields ControlId "txt1",
        ' moduleid "m1" and forceRefresh True; keys match case-insensitively.
        If Not String.IsNullOrWhiteSpace(txtHidden.Value) Then
            For Each param As String In txtHidden.Value.Split("&")
                If param.Split("=")(0).Equals("OBJECTNAME", StringComparison.InvariantCultureIgnoreCase) Then
                    ControlId = param.Split("=")(1)
                ElseIf param.Split("=")(0).Equals("MODITEMID", StringComparison.InvariantCultureIgnoreCase) Then
                    moduleid = param.Split("=")(1)
                ElseIf param.Split("=")(0).Equals("REFRESHCONFIG", StringComparison.InvariantCultureIgnoreCase) Then
                    forceRefresh = True
                End If
            Next
        End If

        ' Emptying the previous id forces the reload branch even for the same control, and the
        ' flag is stripped from the hidden field so the next postback does not refresh again.
        If forceRefresh Then
            currentControlId = String.Empty
            txtHidden.Value = txtHidden.Value.Replace("&REFRESHCONFIG=true", String.Empty)
        End If

        If Not String.IsNullOrWhiteSpace(ControlId) Then
            pnlPagina.Visible = True
            ' With an unchanged selection the inputs keep their posted values and CurrentConfig
            ' stays as restored from ViewState.
            If String.IsNullOrWhiteSpace(currentControlId) OrElse Not ControlId.Equals(currentControlId) Then
                If FormControlsConfig IsNot Nothing Then
                    ' A config matches only when both identifier and module identifier agree,
                    ' ignoring case; the first match is used.
                    CurrentConfig = FormControlsConfig.Where(Function(c) (c.Identifier.Equals(ControlId, StringComparison.InvariantCultureIgnoreCase) AndAlso c.ModuleIdentifier.Equals(moduleid, StringComparison.InvariantCultureIgnoreCase))).Select(Function(c) c).FirstOrDefault
                Else
                    CurrentConfig = Nothing
                End If

                ' No stored config for this control and module, so a default one is built and
                ' saved.
                If CurrentConfig Is Nothing Then
                    CreateConfig(moduleid)
                End If

                LoadControlConfigs()
            End If
        End If
    End Sub

    ''' <summary>
    ''' List items are addressed by index, so the markup's item order must match the glossary keys;
    ''' ddlAutoComplete and ddlSaveParent put T46 first, unlike the other yes/no lists.
    ''' </summary>
    Private Sub TrataRegionalization()
        noselection.Text = MngGlossary.GetText("selectone")
        ltitle.Text = Glossary.GetText("properties", Nothing)

        btnCollection.Text = MngGlossary.GetText("T25")
        btnCampos.Text = MngGlossary.GetText("formselection")

        btnAcessa.Text = MngGlossary.GetText("T19")
        btnEdita.Text = MngGlossary.GetText("T23")
        btnExclui.Text = MngGlossary.GetText("T135")

        btnDataSource.Text = MngGlossary.GetText("T130")
        btnValidacao.Text = MngGlossary.GetText("T40")

        lblToolTip.Text = MngGlossary.GetText("T11")
        lblFileName.Text = MngGlossary.GetText("T158")
        lblHabilitado.Text = MngGlossary.GetText("T12")
        ' Only the first 17 characters are shown, with "..." always appended; the full text goes
        ' in the tooltip.
        lblDisableAfterEdit.Text = Left(MngGlossary.GetText("T133"), 17) & "..."
        lblDisableAfterEdit.ToolTip = MngGlossary.GetText("T133")
        lblRepeatDirection.Text = MngGlossary.GetText("T16")
        lblApelido.Text = MngGlossary.GetText("T18")
        lblsensivel.Text = MngGlossary.GetText("sensibledata")
        ddlSensivel.Items(0).Text = MngGlossary.GetText("T45")
        ddlSensivel.Items(1).Text = MngGlossary.GetText("T46")
        lbltitulo.Text = MngGlossary.GetText("T54")
        lblObrigatorio.Text = MngGlossary.GetText("T29")
        lblObrigatorioMsg.Text = MngGlossary.GetText("T29") & ": Msg"
        lblExtentions.Text = MngGlossary.GetText("extentions")
        lblRows.Text = MngGlossary.GetText("T35")
        lblSelectionMode.Text = MngGlossary.GetText("T36")
        lblSelPor.Text = MngGlossary.GetText("T37")
        lblRepeatColums.Text = MngGlossary.GetText("T41")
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
        lblAutoComplete.Text = MngGlossary.GetText("autocomplete")
        ddlAutoComplete.Items(0).Text = MngGlossary.GetText("T46")
        ddlAutoComplete.Items(1).Text = MngGlossary.GetText("T45")
        defValueLbl.Text = MngGlossary.GetText("defvalue")

        ddlRepeatDirection.Items(0).Text = MngGlossary.GetText("T47")
        ddlRepeatDirection.Items(1).Text = MngGlossary.GetText("T48")
        ddlSelectionMode.Items(0).Text = MngGlossary.GetText("T49")
        ddlSelectionMode.Items(1).Text = MngGlossary.GetText("T50")
        ddlSelectBy.Items(0).Text = MngGlossary.GetText("T52")
        ddlSelectBy.Items(1).Text = MngGlossary.GetText("T51")

        ddlEnabled.Items(0).Text = MngGlossary.GetText("T45")
        ddlEnabled.Items(1).Text = MngGlossary.GetText("T46")

        ddlSorted.Items(0).Text = MngGlossary.GetText("T45")
        ddlSorted.Items(1).Text = MngGlossary.GetText("T46")

        ddlDisableAfterEdit.Items(0).Text = MngGlossary.GetText("T45")
        ddlDisableAfterEdit.Items(1).Text = MngGlossary.GetText("T46")

        ddlObrigatorio.Items(0).Text = MngGlossary.GetText("T45")
        ddlObrigatorio.Items(1).Text = MngGlossary.GetText("T46")

        ddlTextMode.Items(0).Text = MngGlossary.GetText("T100")
        ddlTextMode.Items(1).Text = MngGlossary.GetText("T101")
        ddlTextMode.Items(2).Text = MngGlossary.GetText("T102")

        ddlDefaultVisibility.Items(0).Text = MngGlossary.GetText("T45")
        ddlDefaultVisibility.Items(1).Text = MngGlossary.GetText("T46")

        ' Item 0 of ddlMsgBoardMode keeps its markup text.
        ddlMsgBoardMode.Items(1).Text = MngGlossary.GetText("msgboardasc")
        ddlMsgBoardMode.Items(2).Text = MngGlossary.GetText("msgboarddesc")

        ' The default template entries are inserted at the top; since this method runs once per
        ' ViewState lifetime, they are not inserted again on postbacks.
        ddlTemplateMsgBoard.Items.Insert(0, New ListItem(MngGlossary.GetText("defaulttemplate"), "DefaultMsgBoardTemplate.html"))
        ddlTemplateMsgBoardCont.Items.Insert(0, New ListItem(MngGlossary.GetText("defaultcontainer"), "DefaultMsgBoardContainer.html"))

        detMask.ToolTip = MngGlossary.GetText("maskttp")
        detPlaceHolder.ToolTip = MngGlossary.GetText("ttpttp")

        ' These texts are fixed literals instead of glossary lookups, and the items are found by
        ' value, so all four values must exist in the list's markup.
        lblChildMode.Text = "Formato de edição"
        ddlChildMode.Items.FindByValue("POPUP").Text = "Form completo em Janela"
        ddlChildMode.Items.FindByValue("INLINETOP").Text = "Form completo no topo da listagem"
        ddlChildMode.Items.FindByValue("INLINEOVER").Text = "Form completo sobre a listagem"
        ddlChildMode.Items.FindByValue("GRID").Text = "Campos selecionados em grid"
        lblDBMaxLenght.Text = MngGlossary.GetText("contentsize")
        ' Renders HTML5 number inputs, so the browser offers numeric entry for these fields.
        txtDBMaxLenght.Attributes.Add("type", "number")
        txtRows.Attributes.Add("type", "number")
        txtRepeatColums.Attributes.Add("type", "number")

        lblVisibilityMode.Text = MngGlossary.GetText("rendermode")
        ddlVisibilityMode.Items(0).Text = MngGlossary.GetText("section")
        ddlVisibilityMode.Items(1).Text = MngGlossary.GetText("hiddensection")
        ddlVisibilityMode.Items(2).Text = MngGlossary.GetText("fieldset")
        ddlVisibilityMode.Items(3).Text = MngGlossary.GetText("conditional")

        lblConditionalShow.Text = MngGlossary.GetText("conditionalshow")

        lblAddText.Text = MngGlossary.GetText("btnaddtext")

        ddlSaveParent.Items(0).Text = MngGlossary.GetText("T46")
        ddlSaveParent.Items(1).Text = MngGlossary.GetText("yesnovalidation")
        ddlSaveParent.Items(2).Text = MngGlossary.GetText("yesvalidation")
    End Sub

    ''' <summary>
    ''' Only controls in visible sections are collected (checkVisible True), so hidden sections get
    ''' no client handlers.
    ''' </summary>
    Private Sub AddControlEvents()
        If Not String.IsNullOrWhiteSpace(ControlId) Then
            Dim dicControls As New Dictionary(Of String, Control)
            AddControls(pnlPagina, dicControls, True)

            Dim jsControlId As String = HttpUtility.JavaScriptStringEncode(ControlId)

            For Each ctrlkey As String In dicControls.Keys
                If ctrlkey.ToLower.StartsWith("txt") Then
                    ' Example: for txtRows this emits
                    ' UpdateFieldValue(this,'Rows','txtRows','<encoded ControlId>'), naming the
                    ' config property by the ID minus its prefix, as LoadControlConfig does.
                    CType(dicControls(ctrlkey), TextBox).Attributes.Add("onchange", String.Format("UpdateFieldValue(this,'{0}','{1}','{2}');", dicControls(ctrlkey).ID.Substring(3), dicControls(ctrlkey).ID, jsControlId))
                ElseIf ctrlkey.ToLower.StartsWith("ddl") Then
                    CType(dicControls(ctrlkey), DropDownList).Attributes.Add("onchange", String.Format("UpdateFieldValue(this,'{0}','{1}','{2}');", dicControls(ctrlkey).ID.Substring(3), dicControls(ctrlkey).ID, jsControlId))
                ElseIf ctrlkey.ToLower.StartsWith("ctx") Then
                    ' Context pickers report changes through their own client callbacks rather
                    ' than an onchange attribute.
                    CType(dicControls(ctrlkey), FormsContextPicker).OnClientTextChange = "OnContextTextChange"
                    CType(dicControls(ctrlkey), FormsContextPicker).OnClientSelectedIndexChanged = "OnContextSelectionChange"
                End If
            Next

            ' Both ids are encoded before they go into the popup query strings built by
            ' GetPopupOpen.
            Dim encFormId As String = DrataVia.Library.Encryption.EncNumber(FormId)
            Dim encControle As String = DrataVia.Library.Encryption.EncQueryStr(ControlId)

            ' Runs after the loop so that, for a control with an alias, the generic alias handler
            ' added there is replaced by CheckNewAlias.
            PrepareExistingAlias()

            btnDataSource.Attributes.Add("onClick", GetPopupOpen("ControlDataSources", MngGlossary.GetText("dsconfigs"), encFormId, encControle))
            btnCollection.Attributes.Add("onClick", GetPopupOpen("CollectionItems", MngGlossary.GetText("itemmng"), encFormId, encControle))
            ' The edit, view and delete buttons share the AccessControl popup and differ only by
            ' the TYPE parameter.
            btnEdita.Attributes.Add("onClick", GetPopupOpen("AccessControl", MngGlossary.GetText("T23"), encFormId, encControle, "&TYPE=EDIT"))
            btnAcessa.Attributes.Add("onClick", GetPopupOpen("AccessControl", MngGlossary.GetText("T19"), encFormId, encControle, "&TYPE=VIEW"))
            btnExclui.Attributes.Add("onClick", GetPopupOpen("AccessControl", MngGlossary.GetText("T135"), encFormId, encControle, "&TYPE=DELETE"))
            btnValidacao.Attributes.Add("onClick", GetPopupOpen("ControlValidation", MngGlossary.GetText("T40"), encFormId, encControle))
            btnCampos.Attributes.Add("onClick", GetPopupOpen("ChildFormConfig", MngGlossary.GetText("formselection"), encFormId, encControle))
        End If
    End Sub

    Private Sub PrepareExistingAlias()
        ' Only an existing alias needs the confirmation check; CheckNewAlias receives the old
        ' alias and the encoded confirmation text.
        If CurrentConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CurrentConfig.Apelido) Then
            txtApelido.Attributes.Remove("onChange")
            txtApelido.Attributes.Add("onChange", $"CheckNewAlias(this,'{txtApelido.ID.Substring(3)}','{txtApelido.ID}','{HttpUtility.JavaScriptStringEncode(ControlId)}','{HttpUtility.JavaScriptStringEncode(MngGlossary.GetText("confirmchgalias"))}','ConfigFrame${txtApelido.ID}','{HttpUtility.JavaScriptStringEncode(CurrentConfig.Apelido)}')")
        End If
    End Sub

    Private Sub txtApelido_TextChanged(sender As Object, e As EventArgs) Handles txtApelido.TextChanged
        ' A changed alias can change whether the sensitive-data list may be edited.
        CheckChangeFields()
    End Sub

    Private Function GetPopupOpen(pagename As String, pagetitle As String, frmId As String, ctrlid As String, Optional qryStr As String = Nothing) As String
        ' Example: ("AccessControl","Edit","e1","c1","&TYPE=EDIT") opens
        ' ./Popups/AccessControl.aspx?FormId=e1&Controle=c1&TYPE=EDIT in the 'EditDialog' Telerik
        ' window; "return false" stops the button's postback.
        Return $"var ow = window.radopen('./Popups/{pagename}.aspx?FormId={frmId}&Controle={ctrlid}{qryStr}', 'EditDialog');ow.set_title('{HttpUtility.JavaScriptStringEncode(pagetitle)}');return false;"
    End Function

    Private Sub ConfigFrame_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' PreRender follows Load, so this reflects the panel visibility LoadParams settled on.
        If noselection IsNot Nothing Then
            noselection.Visible = Not pnlPagina.Visible
        End If
    End Sub


    'CONFIG

    Private Sub LoadControlConfigs()
        ' Hidden containers are included (checkVisible False) because SetupConfig decides
        ' visibility. Order matters: visibility first, then every input is reset, then only
        ' visible inputs are refilled.
        Dim currentControl As ControlProviderBase = FormModule.GetModule(CurrentConfig.ModuleIdentifier)
        Dim dicControls As New Dictionary(Of String, Control)

        AddControls(pnlPagina, dicControls, False)
        SetupConfig(currentControl, dicControls)
        ClearFieldValues(dicControls)
        LoadControlConfig()
    End Sub

    Private Sub SetupConfig(currentControl As ControlProviderBase, controlsCollection As Dictionary(Of String, Control))
        ' Every section is hidden first, and the module provider shows the ones its control type
        ' uses.
        For Each ctrlkey As String In controlsCollection.Keys.Where(Function(k) k.StartsWith("ph") OrElse k.StartsWith("pnl")).Select(Function(k) k)
            controlsCollection.Item(ctrlkey).Visible = False
        Next

        txtApelido.Attributes.Add("onkeyup", "ValidaApelido(this)")

        currentControl.SetupConfiguration(controlsCollection)

        ' The data source and autocomplete sections stay visible only if the provider showed them
        ' and the form has at least one data source.
        pnlDataSource.Visible = pnlDataSource.Visible AndAlso FormDataSources IsNot Nothing AndAlso FormDataSources.Any
        pnlAutoComplete.Visible = pnlAutoComplete.Visible AndAlso FormDataSources IsNot Nothing AndAlso FormDataSources.Any
    End Sub

    Private Sub AddControls(baseControl As Control, ByRef controlsList As Dictionary(Of String, Control), checkVisible As Boolean)
        For Each itemControl As Control In baseControl.Controls
            ' Keys are stored in lower case; two controls with the same ID anywhere in the tree
            ' make Dictionary.Add throw.
            If Not String.IsNullOrWhiteSpace(itemControl.ID) AndAlso Not itemControl.ID.ToLower.StartsWith("lbl") AndAlso Not itemControl.ID.ToLower.StartsWith("lnk") Then
                If itemControl.ID.StartsWith("ph") OrElse itemControl.ID.StartsWith("pnl") OrElse itemControl.ID.StartsWith("det") Then
                    ' A hidden container is still added as an entry but not descended into when
                    ' checkVisible is True, except "dettextrows", which is always walked.
                    If itemControl.Visible OrElse Not checkVisible OrElse itemControl.ID = "dettextrows" Then
                        controlsList.Add(itemControl.ID.ToLower, itemControl)
                        AddControls(itemControl, controlsList, checkVisible)
                        Continue For
                    End If
                End If
                controlsList.Add(itemControl.ID.ToLower, itemControl)
            End If
        Next
    End Sub

    Private Sub ClearFieldValues(controlsCollection As Dictionary(Of String, Control))

        ' Keys are already lower case from AddControls, so these prefix checks match regardless of
        ' the IDs' original casing.
        For Each ctrlkey As String In controlsCollection.Keys.Where(Function(k) k.StartsWith("txt") OrElse k.StartsWith("ddl") OrElse k.StartsWith("ctx")).Select(Function(k) k)
            If ctrlkey.StartsWith("txt") Then
                CType(controlsCollection.Item(ctrlkey), TextBox).Text = String.Empty
            ElseIf ctrlkey.StartsWith("ddl") Then
                CType(controlsCollection.Item(ctrlkey), DropDownList).ClearSelection()
            ElseIf ctrlkey.StartsWith("ctx") Then
                CType(controlsCollection.Item(ctrlkey), FormsContextPicker).Value = Nothing
            End If
        Next

        ' After clearing, these three lists fall back to their second item as the default.
        ddlSaveParent.SelectedIndex = 1
        ddlDisableAfterEdit.SelectedIndex = 1
        ddlRepeatDirection.SelectedIndex = 1
    End Sub

    Private Sub LoadControlConfig()
        Dim controlCollection As New Dictionary(Of String, Control)
        AddControls(pnlPagina, controlCollection, True)

        ' The key minus its prefix names the property, e.g. "txtrows" reads "rows"; a Nothing
        ' value leaves the cleared input as it is.
        For Each ctrlkey As String In controlCollection.Keys.Where(Function(k) IsValueControl(k)).Select(Function(k) k)
            Dim value = CurrentConfig.GetPropertyValue(ctrlkey.Substring(3))

            If value IsNot Nothing Then
                If ctrlkey.ToLower.StartsWith("txt") Then
                    CType(controlCollection.Item(ctrlkey), TextBox).Text = value
                ElseIf ctrlkey.StartsWith("ddl") Then
                    Dim ddl = CType(controlCollection.Item(ctrlkey), DropDownList)
                    ddl.ClearSelection()
                    ' A stored value absent from the list leaves no item selected.
                    If ddl.Items.FindByValue(value) IsNot Nothing Then
                        ddl.Items.FindByValue(value).Selected = True
                    End If
                ElseIf ctrlkey.StartsWith("ctx") Then
                    CType(controlCollection.Item(ctrlkey), FormsContextPicker).Value = value
                End If
            End If
        Next
    End Sub

    Private Function IsValueControl(controlname As String) As Boolean
        ' Anything not a container or button counts as a value control; other prefixes pass this
        ' test but match no branch in LoadControlConfig.
        Return Not controlname.ToLower.StartsWith("pnl") AndAlso Not controlname.ToLower.StartsWith("ph") AndAlso Not controlname.ToLower.StartsWith("det") AndAlso Not controlname.ToLower.StartsWith("btn")
    End Function

    Private Sub CreateConfig(controlModule As String)
        Dim currentControl As ControlProviderBase = FormModule.GetModule(controlModule)
        ' The display name comes from the module provider for the given module identifier.
        CurrentConfig = New ControlConfig() With {.Identifier = ControlId, .ModuleIdentifier = controlModule, .ModuleName = currentControl.NomeControle}

        ' Controls of this one module get a default DBMaxLenght of 1000.
        If CurrentConfig.ModuleIdentifier = "DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3" Then
            CurrentConfig.DBMaxLenght = 1000
        End If

        SaveControlConfig(CurrentConfig)
    End Sub

    Private Sub CheckChangeFields()
        If Not String.IsNullOrWhiteSpace(ControlId) Then
            ' The sensitive-data list is enabled by default and disabled only when the form has an
            ' alias and FormItems.ExisteCampo reports a field for it and the typed alias.
            ddlSensivel.Enabled = True

            If Not String.IsNullOrWhiteSpace(FormConfigInfo.Apelido) AndAlso FormItems.ExisteCampo(FormConfigInfo.Apelido, txtApelido.Text) Then
                ddlSensivel.Enabled = False
            End If
        End If
    End Sub
End Class
