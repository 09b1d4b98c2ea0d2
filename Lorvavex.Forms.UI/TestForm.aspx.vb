' Runs a form in test mode and shows what it submits. On the first request it takes an encrypted
' form id from the request and keeps it in view state. It then either validates the working
' configuration (version 0) or looks up a published version, and shows errors in a message
' repeater or configures and initializes the embedded TestForm control. Saved data is shown as
' indented JSON, while cancelling or testing again clears the control and repeats setup. ShowPanel
' switches between the four display areas so that at most one is visible.
Imports System.Web.UI.WebControls
Imports DrataVia
Imports DrataVia.Library
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Engine.Execution
Imports Newtonsoft.Json
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Public Class FormTest
    Inherits DrataVia.ValdaRex.PortalCore.Page

    ''' <summary>
    ''' Returns the two-letter ISO code of the current thread culture, e.g. "pt" for pt-BR.
    ''' </summary>
    Public Function GetRegionalization() As String
        Return System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function
    ''' <summary>
    ''' Kept in view state so it survives postbacks; 0 means no form is selected, and 0 is also
    ''' returned before any value has been stored.
    ''' </summary>
    Private Property FormId As Integer
        Get
            If ViewState("FormId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("FormId"))
            End If
        End Get
        Set(ByVal value As Integer)
            ' StateBag.Add replaces an existing entry under the same key, so setting the value
            ' repeatedly does not fail.
            Me.ViewState.Add("FormId", value)
        End Set
    End Property

    ''' <summary>
    ''' Chooses page-state storage from application settings: the compressed persister, the
    ''' session-based persister, or the base page's default for any other setting.
    ''' </summary>
    Protected Overrides ReadOnly Property PageStatePersister As System.Web.UI.PageStatePersister
        Get
            Select Case DrataVia.ValdaRex.Management.Settings.AppSettings.ViewstateType
                Case DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Compressed
                    Return New DrataVia.ValdaRex.PortalCore.CompressedStatePersister(Me)
                Case DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Session
                    Return New System.Web.UI.SessionPageStatePersister(Me)
                Case Else
                    Return MyBase.PageStatePersister
            End Select
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only on the first request; on postbacks FormId comes back from view state
        ' instead.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            SetupControl()
        End If
        ' Event handlers are attached on every request, postbacks included, because AddHandler
        ' registrations do not carry over between requests; without this, the save and cancel
        ' events raised during a postback would go unhandled.
        AddHandler TestForm.FormDataSaved, AddressOf FormControlDataSaved
        AddHandler TestForm.ExecCancelled, AddressOf ExecCancelled
    End Sub

    Private Sub TrataRegionalization()
        lblTitle.Text = MngGlossary.GetText("formtest")
        lblActions.Text = MngGlossary.GetText("errformconfig")
        resulttitle.Text = MngGlossary.GetText("execresult")
        btnAgain.Text = MngGlossary.GetText("testagain")
        btnClose.Text = MngGlossary.GetText("close")
    End Sub

    Private Sub SetupControl()
        ' When FORMID is present it is decrypted and overrides the stored id; when it is missing
        ' or blank, the view-state value stays, which is 0 on a first visit and leads to the
        ' config panel.
        If Not String.IsNullOrWhiteSpace(Request("FORMID")) Then FormId = Encryption.DecNumber(Request("FORMID"))
        If FormId = 0 Then
            ShowPanel("testconfig")
            Exit Sub
        End If
        ' A present VIEWCURRENT must be convertible by CBool, or the conversion throws; only a
        ' true value selects the latest published version.
        If Not Request("VIEWCURRENT") Is Nothing AndAlso CBool(Request("VIEWCURRENT")) = True Then
            Dim lastPublished = Management.PublishedForm.GetLastPublished(FormConfigManager.GetInfo(FormId).Apelido)
            If lastPublished Is Nothing Then
                ShowPanel("pendencies")
                ' Wraps the not-found error in a CompileMessage list so that the same repeater and
                ' ItemDataBound styling used for compiler messages can display it.
                Dim messages = (From it In (New List(Of CompilerReturn.CompileMessage))
                             Select it).ToList
                messages.Add(New CompilerReturn.CompileMessage With {.Text = MngGlossary.GetText("errpubnotfound"), .Type = CompilerReturn.CompileMessage.MessageType.ErrorMsg})
                rptActions.DataSource = messages
                rptActions.DataBind()
                Exit Sub
            End If
            SetupForm(lastPublished.Version)
        Else
            ' Version 0 selects the working configuration rather than a published version.
            SetupForm(0)
        End If
    End Sub

    ''' <summary>
    ''' Lets a caller run a form with explicit options instead of request values; FormId is assigned
    ''' first because SetupForm reads it.
    ''' </summary>
    Public Sub LoadForm(ByVal frmId As Integer, ByVal versionId As Integer, ByVal isTestMode As Boolean, ByVal supportsPartialSave As Boolean, ByVal isFormGrid As Boolean, ByVal formEnabled As Boolean, ByVal formItemId As Integer, ByVal parentGUID As String, ByVal enableCancel As Boolean, ByVal hiddenSections As IEnumerable(Of String), ByVal disabledSections As IEnumerable(Of String))
        FormId = frmId
        SetupForm(versionId, isTestMode, supportsPartialSave, isFormGrid, formEnabled, formItemId, parentGUID, enableCancel, hiddenSections, disabledSections)
    End Sub

    ''' <summary>
    ''' The defaults (test mode, partial save allowed, enabled, no cancel, nothing hidden or
    ''' disabled) are the options SetupControl relies on.
    ''' </summary>
    Private Sub SetupForm(ByVal versionId As Integer, Optional ByVal isTestMode As Boolean = True, _
                          Optional ByVal supportsPartialSave As Boolean = True, _
                          Optional ByVal isFormGrid As Boolean = False, _
                          Optional ByVal formEnabled As Boolean = True, _
                          Optional ByVal formItemId As Integer = 0, Optional ByVal parentGUID As String = Nothing, _
                          Optional ByVal enableCancel As Boolean = False, _
                          Optional ByVal hiddenSections As IEnumerable(Of String) = Nothing, _
                          Optional ByVal disabledSections As IEnumerable(Of String) = Nothing)
        Dim frmConfig = FormConfigManager.GetInfo(FormId)
        lblTableName.Text = String.Format("{0} <b>{1}</b>", MngGlossary.GetText("receivedvalues"), frmConfig.Titulo)

        ' Version 0 is checked by compiling the working configuration, and a failure lists the
        ' compiler's messages; any other version only needs its published record to exist. Either
        ' failure exits before TestForm is configured.
        If versionId = 0 Then
            Dim validationResult = CompilerTools.GetActions(frmConfig)
            If Not validationResult.IsSuccess Then
                rptActions.DataSource = validationResult.ReturnMessages
                rptActions.DataBind()
                ShowPanel("pendencies")
                Exit Sub
            End If
        Else
            Dim pubForm = Management.PublishedForm.GetInfo(FormId, versionId)
            If pubForm Is Nothing Then
                ShowPanel("pendencies")
                Dim messages = (From it In (New List(Of CompilerReturn.CompileMessage))
                             Select it).ToList
                messages.Add(New CompilerReturn.CompileMessage With {.Text = MngGlossary.GetText("errpubnotfound"), .Type = CompilerReturn.CompileMessage.MessageType.ErrorMsg})
                rptActions.DataSource = messages
                rptActions.DataBind()
                Exit Sub
            End If
        End If
        ShowPanel("form")

        ' FormControlDataSaved later reads FormId and FormVersion back from the control, so both
        ' mirror the values chosen here.
        TestForm.FormId = FormId
        TestForm.FormVersion = versionId
        TestForm.IsTestMode = isTestMode
        TestForm.SupportsPartialSave = supportsPartialSave
        TestForm.IsFormGrid = isFormGrid
        TestForm.Enabled = formEnabled
        TestForm.FormItemId = formItemId
        TestForm.HiddenSections = hiddenSections
        TestForm.DisabledSections = disabledSections
        TestForm.EnableCancel = enableCancel
        TestForm.ParentGUID = parentGUID
        ' Initialize is called after every option has been assigned.
        TestForm.Initialize()

    End Sub

    Private Sub rptActions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptActions.ItemDataBound
        ' Only Item and AlternatingItem rows carry a CompileMessage; header, footer and separator
        ' rows are skipped. Each message type maps to its own CSS class, and any other type falls
        ' back to "pubmessage".
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim action As CompilerReturn.CompileMessage = CType(e.Item.DataItem, CompilerReturn.CompileMessage)
            Dim idiomLabel = CType(e.Item.FindControl("lblActionItem"), Label)
            idiomLabel.Text = action.Text
            Select Case action.Type
                Case CompilerReturn.CompileMessage.MessageType.ErrorMsg
                    idiomLabel.CssClass = "puberror"
                Case CompilerReturn.CompileMessage.MessageType.SuccessMsg
                    idiomLabel.CssClass = "pubsuccess"
                Case CompilerReturn.CompileMessage.MessageType.WarnMsg
                    idiomLabel.CssClass = "pubwarning"
                Case CompilerReturn.CompileMessage.MessageType.ConfirmMsg
                    idiomLabel.CssClass = "pubconfirm"
                Case Else
                    idiomLabel.CssClass = "pubmessage"
            End Select
        End If
    End Sub

    Private Sub FormControlDataSaved(ByVal formData As Interfaces.IFormsDataObject, ByVal isPartial As Boolean)
        ShowPanel("result")
        'Return the Form Data
        litContent.Text = System.Web.HttpUtility.HtmlEncode(JsonConvert.SerializeObject(formData, Formatting.Indented))
        Dim publForm = Management.PublishedForm.GetInfo(TestForm.FormId, TestForm.FormVersion)
    End Sub

    ''' <summary>
    ''' Resetting FormId to 0 and rerunning setup makes the FORMID request value decide again; if
    ''' the request no longer carries it, the config panel is shown.
    ''' </summary>
    Private Sub ExecCancelled()
        TestForm.ClearFormControl()
        FormId = 0
        SetupControl()
    End Sub

    Private Sub btnAgain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAgain.Click
        ' Same reset as a cancelled run, so testing again starts from a fresh setup of the form.
        TestForm.ClearFormControl()
        FormId = 0
        SetupControl()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Emits a startup script that calls the client-side CancelEdit function once the response
        ' loads.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    ''' <summary>
    ''' Hides all four areas and then shows the named one; an unrecognised name leaves every area
    ''' hidden.
    ''' </summary>
    Private Sub ShowPanel(ByVal panel As String)
        FormTestConfig.Visible = False
        phPendencies.Visible = False
        TestForm.Visible = False
        phresult.Visible = False
        Select Case panel
            Case "testconfig"
                FormTestConfig.Visible = True
            Case "pendencies"
                phPendencies.Visible = True
            Case "form"
                TestForm.Visible = True
            Case "result"
                phresult.Visible = True
        End Select
    End Sub
End Class
