' Code-behind for a workflow activity editor page that configures how a published form is attached
' to an activity, including which form sections are shown or disabled, how the work item is
' chosen, and the notification email and closing text. On first load, Page_Load fills labels and
' lists, then loads the saved activity configuration and writes it into the controls through the
' CurrentConfig setter. On postbacks, server events keep the dependent panels in step. On OK, the
' CurrentConfig getter rebuilds a configuration object from the controls, which is validated and
' saved. Activity, process and area are looked up lazily from ItemId, in that order, and cached
' per request.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports Lorvavex.Forms.Engine.Workflow
Imports Lorvavex.Forms.Interfaces
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Public Class LorvavexAnForm1
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Fixed identifier string returned to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5"
        End Get
    End Property

    Private _ActivityInfo As Atividade = Nothing
    ''' <summary>
    ''' Read once per request from the inherited ItemId, then reused by CurrentProcess and by the
    ''' save in btnok_Click.
    ''' </summary>
    Private ReadOnly Property ActivityInfo As Atividade
        Get
            If _ActivityInfo Is Nothing Then
                _ActivityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            End If
            Return _ActivityInfo
        End Get
    End Property

    Private _CurrentProcess As DrataVia.WFWorkflow.Objects.Processo = Nothing
    ''' <summary>
    ''' Depends on ActivityInfo for the process id, so the first access triggers both lookups.
    ''' </summary>
    Private ReadOnly Property CurrentProcess As DrataVia.WFWorkflow.Objects.Processo
        Get
            If _CurrentProcess Is Nothing Then
                _CurrentProcess = DrataVia.WFWorkflow.Services.Processo.GetInfo(ActivityInfo.ProcessoId)
            End If
            Return _CurrentProcess
        End Get
    End Property

    Private _AreaId As Integer = Nothing
    ''' <summary>
    ''' The field defaults to 0, and 0 is treated as not yet loaded, so an area id of 0 would be
    ''' re-read from CurrentProcess on every access.
    ''' </summary>
    Private ReadOnly Property AreaId As Integer
        Get
            If _AreaId = Nothing Then
                _AreaId = CurrentProcess.AreaId
            End If
            Return _AreaId
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the form chosen in LoadFields survives postbacks, unlike the lazily
    ''' cached fields above, which reset on every request; the stored type must therefore be
    ''' serializable.
    ''' </summary>
    Private Property CurrentForm As Objects.PublishedForm
        Get
            If Me.ViewState("CurentForm") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.ViewState("CurentForm"), Objects.PublishedForm)
            End If

        End Get
        Set(value As Objects.PublishedForm)
            Me.ViewState.Add("CurentForm", value)
        End Set
    End Property

    Private _ContextValues As IEnumerable(Of ContextManagement.ContextVariable)
    Private ReadOnly Property ContextValues As IEnumerable(Of ContextManagement.ContextVariable)
        Get
            If _ContextValues Is Nothing Then
                _ContextValues = Tools.ListProcessContextData(CurrentProcess.Id)
            End If
            Return _ContextValues
        End Get
    End Property


    ''' <summary>
    ''' Runs only on the first request, because later requests restore control contents from
    ''' ViewState. The order matters: ddlItemOpen and ddlForms must be filled before LoadConfig
    ''' selects values in them, or the saved selections would find no matching items.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Page.IsPostBack Then
            TrataRegionalization()
            UpdateEditorToolbar()
            LoadFormsList()
            LoadConfig()
        End If

    End Sub

    ''' <summary>
    ''' Called only on the first request, so the four ddlItemOpen options are added once; each
    ''' option's value is the enum member's integer as a string, which CheckItemOpen and the
    ''' CurrentConfig getter parse back.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblFormSel.Text = MngGlossary.GetText("selectform")
        lblShowdivs.Text = MngGlossary.GetText("viewsections")
        lblDisableDivs.Text = MngGlossary.GetText("disabledsec")
        chkChangeAlias.Text = MngGlossary.GetText("changealias")
        lblAlias.Text = MngGlossary.GetText("attname")
        lblItemOpen.Text = MngGlossary.GetText("itemsel")


        lnkNewForm.Text = MngGlossary.GetText("createform")

        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("wfattached"), CStr(CInt(FormWorkflowSelectionType.WorkflowAttachment))))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("createempty"), CStr(CInt(FormWorkflowSelectionType.NewWorkFlow))))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("atttoitem"), CStr(CInt(FormWorkflowSelectionType.WorkflowArgument))))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("selitem"), CStr(CInt(FormWorkflowSelectionType.FormByIDSelection))))

        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        ' Dependent panels start hidden; LoadConfig and the change handlers show them when the
        ' selections require it.
        phSelDIVs.Visible = False
        pnlAttName.Visible = False
        pnlItemId.Visible = False

        lblMailDest.Text = MngGlossary.GetText("maildest")
        lblMailTitle.Text = MngGlossary.GetText("mailtitle")
        lblMailText.Text = MngGlossary.GetText("mailtext")
        lblCloseText.Text = MngGlossary.GetText("closetext")
        lblUser.Text = MngGlossary.GetText("svcuser")

        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

        ' The area id is passed to the form editor link in encrypted form.
        lnkNewForm.NavigateUrl = $"/WFAdmin/LorvavexForms/FormEdit.aspx?AREAID={DrataVia.Library.Encryption.EncNumber(AreaId)}"


    End Sub

    ''' <summary>
    ''' The form link snippet inserts the ##ANONYMOUSFORMLINK## placeholder that ValidateFields
    ''' requires in the mail body. Each context variable becomes a snippet in both editors that
    ''' inserts its path.
    ''' </summary>
    Private Sub UpdateEditorToolbar()
        mailText.Snippets.Clear()
        closeText.Snippets.Clear()

        mailText.Snippets.Add(MngGlossary.GetText("formlnk"), $"<a href=""##ANONYMOUSFORMLINK##"">{MngGlossary.GetText("formurl")}</a>")

        For Each v In ContextManagement.ContextManager.ListContextVariables(Nothing)
            mailText.Snippets.Add(v.Name, v.Path)
            closeText.Snippets.Add(v.Name, v.Path)
        Next

        mailText.EditModes = Telerik.Web.UI.EditModes.Design Or Telerik.Web.UI.EditModes.Html
        closeText.EditModes = Telerik.Web.UI.EditModes.Design Or Telerik.Web.UI.EditModes.Html

    End Sub

    ''' <summary>
    ''' Fills ddlForms with the area's forms and scopes the item and mail destination selectors to
    ''' the current process.
    ''' </summary>
    Private Sub LoadFormsList()

        EditorTools.UpdateFormsDropDownList(ddlForms, AreaId)
        ddlItemId.ProcessId = CurrentProcess.Id
        ddlMailDest.ProcessId = CurrentProcess.Id
    End Sub

    Private Sub chkChangeAlias_CheckedChanged(sender As Object, e As EventArgs) Handles chkChangeAlias.CheckedChanged
        CheckAttName()
    End Sub

    ''' <summary>
    ''' Also called from the CurrentConfig setter, because setting Checked in code does not raise
    ''' CheckedChanged.
    ''' </summary>
    Private Sub CheckAttName()
        pnlAttName.Visible = chkChangeAlias.Checked
    End Sub

    Private Sub ddlItemOpen_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlItemOpen.SelectedIndexChanged
        CheckItemOpen()
    End Sub
    ''' <summary>
    ''' The item id panel is hidden by default and shown only for the two selection types that need
    ''' an argument, each with its own label.
    ''' </summary>
    Private Sub CheckItemOpen()
        pnlItemId.Visible = False
        Select Case CType(CInt(ddlItemOpen.SelectedValue), FormWorkflowSelectionType)
            Case FormWorkflowSelectionType.WorkflowArgument
                pnlItemId.Visible = True
                lblItemId.Text = MngGlossary.GetText("selwfidds")
            Case FormWorkflowSelectionType.FormByIDSelection
                pnlItemId.Visible = True
                lblItemId.Text = MngGlossary.GetText("selformidds")
        End Select
    End Sub
    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadFields()
    End Sub

    ''' <summary>
    ''' Sections are rebound only when the selected alias differs from the stored form. For example,
    ''' with CurrentForm "A" and "B" selected, ClearFields runs first. If "B" has no published
    ''' version or has a blank Configuration, the section panel stays hidden and CurrentForm stays
    ''' Nothing. Reselecting "A" leaves the current checkbox selections untouched.
    ''' </summary>
    Private Sub LoadFields()

        Dim LoadDivs = CurrentForm Is Nothing OrElse CurrentForm.Apelido <> ddlForms.SelectedValue
        If LoadDivs Then
            ClearFields()
        End If

        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim _QForm = Management.PublishedForm.GetLastPublished(ddlForms.SelectedValue)

            If _QForm IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(_QForm.Configuration) Then
                    If LoadDivs Then
                        CurrentForm = _QForm
                        Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetExecConfiguration(CType(_QForm, IFormConfigInfo))
                        BindDIVs()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Both checkbox lists are bound to the same section list, using Apelido as both text and
    ''' value. The panel is shown only when at least one selectable section exists, and GetShowDIVS
    ''' and GetDisabledDIVS rely on that visibility.
    ''' </summary>
    Private Sub BindDIVs()
        Dim _divs = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetSelectableDIVS(CType(CurrentForm, IFormConfigInfo))

        If _divs IsNot Nothing AndAlso _divs.Any Then
            chkShowDIVs.DataTextField = "Apelido"
            chkShowDIVs.DataValueField = "Apelido"
            chkShowDIVs.DataSource = _divs
            chkShowDIVs.DataBind()

            chkDisableDivs.DataTextField = "Apelido"
            chkDisableDivs.DataValueField = "Apelido"
            chkDisableDivs.DataSource = _divs
            chkDisableDivs.DataBind()
            phSelDIVs.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Resetting CurrentForm makes the next LoadFields call treat any selected alias as new.
    ''' </summary>
    Private Sub ClearFields()
        CurrentForm = Nothing
        phSelDIVs.Visible = False
    End Sub

    ''' <summary>
    ''' Loads the activity's saved configuration and pushes it into the controls through the
    ''' CurrentConfig setter.
    ''' </summary>
    Private Sub LoadConfig()
        CurrentConfig = Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexAnForm.GetAnFormConfig(ActivityInfo)
    End Sub

    ''' <summary>
    ''' Returns the checked section values joined by ";". For example, with A, B and C listed and A
    ''' and C checked, the result is "A;C". The result is empty when the panel is hidden or nothing
    ''' is checked.
    ''' </summary>
    Private Function GetShowDIVS() As String
        If phSelDIVs.Visible Then

            If chkShowDIVs.Items.Cast(Of Object).Where(Function(d) CType(d, ListItem).Selected).Select(Function(d) d).Any Then
                Return String.Join(";", chkShowDIVs.Items.Cast(Of Object).Where(Function(d) CType(d, ListItem).Selected).Select(Function(d) CType(d, ListItem).Value))
            End If

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same scheme as GetShowDIVS, applied to the disabled-sections list.
    ''' </summary>
    Private Function GetDisabledDIVS() As String
        If phSelDIVs.Visible Then

            If chkDisableDivs.Items.Cast(Of Object).Where(Function(d) CType(d, ListItem).Selected).Select(Function(d) d).Any Then
                Return String.Join(";", chkDisableDivs.Items.Cast(Of Object).Where(Function(d) CType(d, ListItem).Selected).Select(Function(d) CType(d, ListItem).Value))
            End If

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The getter builds a new object from the current control state on every call. The setter
    ''' applies a configuration only when its FormAlias exists in ddlForms; otherwise the controls
    ''' are left as they are.
    ''' </summary>
    Private Property CurrentConfig As FormWorkflowAnConfig

        Get
            Dim _Invalidation As New FormWorkflowAnConfig With {.ActivityId = Me.ItemId,
                                                                .AttachmentAlias = If(chkChangeAlias.Checked, txtAlias.Text, String.Empty),
                                                                .FormAlias = ddlForms.SelectedValue,
                                                                .SelectionType = CType(CInt(ddlItemOpen.SelectedValue), FormWorkflowSelectionType),
                                                                .ShowDivs = GetShowDIVS(),
                                                                .DisabledDivs = GetDisabledDIVS(),
                                                                .EmailContent = mailText.Content,
                                                                .EmailDest = ddlMailDest.GetSelectedValue,
                                                                .EmailTitle = txtMailTitle.Text,
                                                                .CloseText = closeText.Content}

            ' ServiceUser is assigned only when a user is selected, so it keeps the object's
            ' default otherwise.
            If Not String.IsNullOrWhiteSpace(ddlUser.SelectedValue) Then
                _Invalidation.ServiceUser = CInt(ddlUser.SelectedValue)
            End If

            ' SelectionArgument is read only for the two selection types that show the item id
            ' panel, and is left unset for the others.
            If _Invalidation.SelectionType = FormWorkflowSelectionType.WorkflowArgument OrElse _Invalidation.SelectionType = FormWorkflowSelectionType.FormByIDSelection Then
                _Invalidation.SelectionArgument = ddlItemId.GetSelectedValue
            End If

            Return _Invalidation
        End Get
        Set(value As FormWorkflowAnConfig)

            If ddlForms.Items.FindByValue(value.FormAlias) IsNot Nothing Then

                ' Clearing CurrentForm before LoadFields forces the section lists to be rebound,
                ' so they are populated before the saved selections below are applied to them.
                ClearFields()
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(value.FormAlias).Selected = True
                LoadFields()

                If Not String.IsNullOrWhiteSpace(value.ShowDivs) Then
                    chkShowDIVs.ClearSelection()
                    ' Blank entries and section names no longer present in the form are ignored,
                    ' so a saved value such as "A;;X" with only A available checks only A.
                    Dim divs = value.ShowDivs.Split(New Char() {";"c})
                    For Each d In divs
                        If Not String.IsNullOrWhiteSpace(d) AndAlso chkShowDIVs.Items.FindByValue(d) IsNot Nothing Then
                            chkShowDIVs.Items.FindByValue(d).Selected = True
                        End If
                    Next
                End If

                If Not String.IsNullOrWhiteSpace(value.DisabledDivs) Then
                    chkDisableDivs.ClearSelection()
                    Dim divs = value.DisabledDivs.Split(New Char() {";"c})
                    For Each d In divs
                        If Not String.IsNullOrWhiteSpace(d) AndAlso chkDisableDivs.Items.FindByValue(d) IsNot Nothing Then
                            chkDisableDivs.Items.FindByValue(d).Selected = True
                        End If
                    Next
                End If

                If Not String.IsNullOrWhiteSpace(value.AttachmentAlias) Then
                    chkChangeAlias.Checked = True
                    txtAlias.Text = value.AttachmentAlias
                End If
                CheckAttName()

                ' CheckItemOpen is called explicitly because changing SelectedValue in code does
                ' not raise SelectedIndexChanged; the item id panel must be visible with the right
                ' label before its value is restored.
                ddlItemOpen.SelectedValue = CStr(CInt(value.SelectionType))
                CheckItemOpen()
                If Not String.IsNullOrWhiteSpace(value.SelectionArgument) Then
                    ddlItemId.SetSelectedValue(value.SelectionArgument)
                End If

                ddlUser.SelectedValue = value.ServiceUser.ToString
                mailText.Content = value.EmailContent
                closeText.Content = value.CloseText
                txtMailTitle.Text = value.EmailTitle
                ddlMailDest.SetSelectedValue(value.EmailDest)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Saves only when validation passes; any exception during validation or save shows the "E4"
    ''' message, and CloseAndRefresh is not reached.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            If Not ValidateFields() Then
                Exit Sub
            End If

            Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexAnForm.SaveActivityConfig(ActivityInfo, CurrentConfig)
            CloseAndRefresh()

        Catch ex As Exception
            Erro("E4")

        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order, and the first failure shows its message and stops. The item id is
    ''' required only when the selected type's numeric value is 2 or 3.
    ''' </summary>
    Private Function ValidateFields() As Boolean

        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Erro("errselform")
            Return False
        End If

        If CInt(ddlItemOpen.SelectedValue) = 3 OrElse CInt(ddlItemOpen.SelectedValue) = 2 Then
            If String.IsNullOrWhiteSpace(ddlItemId.GetSelectedValue) Then
                Erro("errwfidmissing")
                Return False
            End If
        End If

        If String.IsNullOrWhiteSpace(txtMailTitle.Text) Then
            Erro("errmailtitlemissing")
            Return False
        End If

        If String.IsNullOrWhiteSpace(ddlMailDest.GetSelectedValue) Then
            Erro("errmaildestmissing")
            Return False
        End If

        If String.IsNullOrWhiteSpace(mailText.Content) Then
            Erro("errmailmsgmissing")
            Return False
        End If

        ' The mail body must contain the placeholder inserted by the form link snippet from
        ' UpdateEditorToolbar.
        If Not mailText.Content.Contains("##ANONYMOUSFORMLINK##") Then
            Erro("errmaillinkmissing")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The argument is a glossary key; its translated text is shown in a browser alert registered
    ''' to run when the page next renders.
    ''' </summary>
    Private Sub Erro(message As String)
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{MngGlossary.GetText(message)}');", True)
    End Sub
End Class
