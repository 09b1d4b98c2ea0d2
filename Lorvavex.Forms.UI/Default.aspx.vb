' Hosts one form control in a container page and configures it from the request on the first load.
' SetupControl builds an open configuration from the PARAMS or WFLPARAMS value and keeps it in
' OpenConfig. InitializeForm then copies it onto flFormControl. A save or cancel in the form
' closes the containing window.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Controls
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Interfaces

Public Class ZFFormContainer
    Inherits Page

    Public Function GetRegionalization() As String
        Return Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function

    ''' <summary>
    ''' Kept in ViewState so the configuration chosen on the first request is still there on
    ''' postbacks, when SetupControl does not run.
    ''' </summary>
    Public Property OpenConfig As FormPopupControl.FormOpenConfiguration
        Get
            Return Me.ViewState("OpenConfig")
        End Get

        Set(value As FormPopupControl.FormOpenConfiguration)
            Me.ViewState.Add("OpenConfig", value)
        End Set
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            SetupControl()
        End If

        ' Attached on every request because event wiring does not carry over between page
        ' instances; otherwise postback saves and cancels would not close the window.
        AddHandler Me.flFormControl.FormDataSaved, AddressOf FormControlDataSaved
        AddHandler Me.flFormControl.ExecCancelled, AddressOf ExecCancelled
    End Sub

    Private Sub SetupControl()
        Try
            ' PARAMS takes precedence; if neither value yields a configuration, OpenConfig stays
            ' Nothing and the form is left uninitialized.
            If Not String.IsNullOrWhiteSpace(Request("PARAMS")) Then
                OpenConfig = FormPopupControl.GetPopupConfig()
            ElseIf Not String.IsNullOrWhiteSpace(Request("WFLPARAMS")) Then
                OpenConfig = Lorvavex.Forms.Engine.Workflow.Configuration.WorkflowAttViewer.GetViewConfig(Request("WFLPARAMS"))
            End If
            If (OpenConfig IsNot Nothing) Then
                InitializeForm()
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so the page still renders.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Erro, "ZFFormContainer.SetupControl", ex.ToString())
        End Try
    End Sub

    Private Sub InitializeForm()
        ' Every setting is assigned before Initialize, and test mode is always off here.
        flFormControl.FormId = OpenConfig.FormId
        flFormControl.FormVersion = OpenConfig.FormVersion
        flFormControl.FormAlias = OpenConfig.FormAlias
        flFormControl.ParentGUID = OpenConfig.ParentGUID
        flFormControl.FormItemId = OpenConfig.FormItemId
        flFormControl.IsTestMode = False
        flFormControl.EnableCancel = OpenConfig.ShowCancel
        flFormControl.HiddenSections = OpenConfig.HiddenSections
        flFormControl.DisabledSections = OpenConfig.DisableSections
        flFormControl.Enabled = OpenConfig.Enabled
        flFormControl.HideButtons = OpenConfig.HideButtons
        flFormControl.SerializedValues = OpenConfig.SerializedValues
        flFormControl.Initialize()
        flFormControl.Visible = True
    End Sub

    Private Sub FormControlDataSaved(ByVal formData As IFormsDataObject, ByVal isPartial As Boolean)
        ' Both handlers use the same type and key, so the close script is registered at most once
        ' per response.
        System.Web.UI.ScriptManager.RegisterStartupScript(Me.Page, GetType(String), "CloseContainerWindow", "CloseContainerWindow();", True)
    End Sub

    Private Sub ExecCancelled()
        System.Web.UI.ScriptManager.RegisterStartupScript(Me.Page, GetType(String), "CloseContainerWindow", "CloseContainerWindow();", True)
    End Sub

End Class
