' An ASP.NET user control that edits a list of error outputs, each one either a catch-all
' exception entry, a single HTTP status code or a status range. The owner calls LoadConfig to push
' a configuration in; the list then lives in ErrorOutputs and survives postbacks through control
' state, which SaveControlState and LoadControlState wrap around the base state. Add_Click
' validates the form fields through ValidateNewOutput, then either updates the entry named by the
' hidden edit key or appends a new one. The repeater's commands remove an entry or load it back
' into the form for editing. Each change rebinds the repeater, and OnPreRender shows the empty or
' populated panel from the bound item count.
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Modules.Domain
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Objects.Validation


Namespace WFWorkflow.Modules.UI
Partial Public Class OutputsByStatusCode
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Enables control state for multivalue control data binding
    ''' https://msdn.microsoft.com/en-us/library/system.web.ui.control.savecontrolstate(v=vs.110).aspx
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        ' The list is stored together with the base state so it survives postbacks, and
        ' OutputsControlState is marked Serializable so the page can persist it.
        Return New OutputsControlState() With
               {
                   .BaseState = MyBase.SaveControlState(),
                   .ErrorOutputs = ErrorOutputs
               }
    End Function

    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim myState = savedState
        ' If the saved object is not an OutputsControlState, it is passed to the base unchanged
        ' and ErrorOutputs keeps its current value.
        Dim customState As OutputsControlState = TryCast(savedState, OutputsControlState)
        If customState IsNot Nothing Then
            myState = customState.BaseState
            ErrorOutputs = customState.ErrorOutputs
        End If
        MyBase.LoadControlState(myState)
    End Sub

    Protected Overrides Sub OnInit(e As EventArgs)
        ' Without this registration the page does not call SaveControlState or LoadControlState,
        ' and the list would be lost on every postback.
        Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
    End Sub

#Region " Properties "


    Public ReadOnly Property AttachErrorResponse() As Boolean
        Get
            Return chkAttachErrorResponse.Checked
        End Get
    End Property

    Private _ErrorOutputs As IList(Of ServiceExceptionConfig)
    Public Property ErrorOutputs() As IList(Of ServiceExceptionConfig)
        Get
            Return _ErrorOutputs
        End Get
        Set(ByVal Value As IList(Of ServiceExceptionConfig))
            _ErrorOutputs = Value
        End Set
    End Property


#End Region

#Region " Event Handlers "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' Texts are set only on the first request, so later postbacks rely on the controls
            ' keeping them.
            Me.LoadRegionalization()

        End If
    End Sub

#End Region

#Region " Private Methods "

    Private Sub LoadRegionalization()
        Me.litOutputConfig.Text = MngGlossary.GetText("outputConfig")
        Me.litExplanation.Text = MngGlossary.GetText("outputConfigDesc")
        Me.lblType.Text = MngGlossary.GetText("type")
        Me.lblStart.Text = MngGlossary.GetText("start")
        Me.lblEnd.Text = MngGlossary.GetText("ending")
        Me.lblTitle.Text = DrataVia.WFWorkflow.Domain.MngGlossary.GetText("title")
        Me.btAddOutput.Text = MngGlossary.GetText("add")
        Me.litNoOutputs.Text = MngGlossary.GetText("outputNone")
        Me.litConfiguredOutputs.Text = MngGlossary.GetText("outputConfigured")
    End Sub

    Friend Sub LoadConfig(config As IServiceExceptionsConfig, allowAtt As Boolean)
        chkAttachErrorResponse.Visible = allowAtt
        ' A null config leaves ErrorOutputs null and the checkbox unchecked, so the repeater binds
        ' nothing and the empty panel shows.
        ErrorOutputs = config?.ErrorOutputs
        chkAttachErrorResponse.Checked = If(config?.AttachErrorResponse, False)
        Me.BindList()
    End Sub

    Private Sub BindList()
        Me.rptOutputs.DataSource = ErrorOutputs
        Me.rptOutputs.DataBind()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        ' This runs after the event handlers, so it reflects any add, edit or remove made during
        ' this request.
        noOutputs.Visible = rptOutputs.Items.Count = 0
        phOutputs.Visible = Not noOutputs.Visible
        MyBase.OnPreRender(e)
    End Sub

    Protected Sub Add_Click(sender As Object, e As EventArgs)
        ' The list is created on demand so the first add works even when LoadConfig received no
        ' outputs.
        ErrorOutputs = If(ErrorOutputs, New List(Of ServiceExceptionConfig))

        Dim newItem = ValidateNewOutput(ddlOutputType.SelectedValue, txtRangeStart.Text, txtRangeEnd.Text, txtTitle.Text)
        If newItem IsNot Nothing Then
            Dim existing As ServiceExceptionConfig = Nothing
            If Not String.IsNullOrWhiteSpace(hdEditKey.Value) Then
                ' Entries are matched on Value; if the key matches nothing, the form data is
                ' appended as a new entry instead.
                existing = ErrorOutputs.FirstOrDefault(Function(item) item.Value = hdEditKey.Value)
            End If
            If existing IsNot Nothing Then
                ' Updating in place keeps the entry's position in the list and its Value key.
                existing.Title = newItem.Title
                existing.InitialStatusCode = newItem.InitialStatusCode
                existing.FinalStatusCode = newItem.FinalStatusCode
            Else
                ErrorOutputs.Add(newItem)
            End If
            ' Fields are cleared only on success, so a rejected entry stays in the form for
            ' correction.
            txtTitle.Text = String.Empty
            txtRangeStart.Text = String.Empty
            txtRangeEnd.Text = String.Empty
            hdEditKey.Value = String.Empty

        End If

        BindList()
    End Sub

    Private Function ValidateNewOutput(mode As String, initial As String, final As String, title As String) As ServiceExceptionConfig
        Dim result As ServiceExceptionConfig = Nothing
        ' A blank title becomes Nothing so that the If(...) defaults below supply a generated
        ' title.
        If String.IsNullOrWhiteSpace(title) Then title = Nothing
        Dim initialStatusCode = ReadStatusCode(initial)
        Dim finalStatusCode = ReadStatusCode(final)
        ValAddOutput.IsValid = True

        Select Case mode
            Case "exception"
                result = New ServiceExceptionConfig With {.Title = If(title, "Exception")}
            Case "code"
                ' "code" reads only the start field and uses it for both ends, so 404 gives the
                ' range 404 to 404 titled "HTTP-STATUS: 404".
                If initialStatusCode > 0 Then
                    result = New ServiceExceptionConfig With {.Title = If(title, $"HTTP-STATUS: {initialStatusCode}"), .InitialStatusCode = initialStatusCode, .FinalStatusCode = initialStatusCode}
                Else
                    ValAddOutput.Text = MngGlossary.GetText("httpStatusInvalid")
                    ValAddOutput.IsValid = False
                End If
            Case "range"
                ' The range must strictly increase. For example, 400 and 499 pass and are titled
                ' "HTTP-STATUS: 400~499". A start and end of 500 and 500 fails, and so does an end
                ' that could not be read, because it comes back as 0.
                If initialStatusCode > 0 AndAlso finalStatusCode > initialStatusCode Then
                    result = New ServiceExceptionConfig With {.Title = If(title, $"HTTP-STATUS: {initialStatusCode}~{finalStatusCode}"), .InitialStatusCode = initialStatusCode, .FinalStatusCode = finalStatusCode}
                Else
                    ValAddOutput.Text = MngGlossary.GetText("httpStatusRangeIncorrect")
                    ValAddOutput.IsValid = False
                End If
        End Select
        If result IsNot Nothing Then
            ' Duplicates are checked when adding and when editing; an edit leaves out the entry
            ' being edited. Exception entries keep both codes at 0, so a second exception entry
            ' overlaps the first (0 <= 0 and 0 >= 0) and is rejected.
            If ErrorOutputs?.Any(Function(o) (String.IsNullOrWhiteSpace(hdEditKey.Value) OrElse o.Value <> hdEditKey.Value) AndAlso o.InitialStatusCode <= result.FinalStatusCode AndAlso o.FinalStatusCode >= result.InitialStatusCode) Then
                ValAddOutput.Text = MngGlossary.GetText("outputDup")
                ValAddOutput.IsValid = False
                result = Nothing
            End If
        End If
        Return result
    End Function

    Private Function ReadStatusCode(code As String) As Integer
        Dim result = 0
        ' Text that does not parse, and any value outside 300 to 599, both give 0, which callers
        ' treat as invalid. For example, "200" and "abc" give 0, while "503" gives 503.
        If Integer.TryParse(code, result) AndAlso (result < 300 OrElse result > 599) Then result = 0

        Return result
    End Function

    Private Sub rptOutputs_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptOutputs.ItemCommand
        ' The item index equals the list index because the repeater is bound directly to
        ' ErrorOutputs.
        If e.CommandName = "x" Then
            ErrorOutputs.RemoveAt(e.Item.ItemIndex)
            BindList()
        ElseIf e.CommandName = "edit" Then
            Dim item = ErrorOutputs(e.Item.ItemIndex)
            txtTitle.Text = item.Title
            txtRangeStart.Text = If(item.InitialStatusCode > 0, item.InitialStatusCode.ToString, String.Empty)
            txtRangeEnd.Text = If(item.FinalStatusCode > 0, item.FinalStatusCode.ToString, String.Empty)
            ' With the key stored, the next Add_Click updates this entry instead of appending, and
            ' the overlap check leaves this entry out.
            hdEditKey.Value = item.Value
            ' The type is inferred from the codes: 0 means exception, unequal codes mean a range,
            ' and equal codes mean a single code.
            If item.InitialStatusCode = 0 Then
                ddlOutputType.SelectedValue = "exception"
            ElseIf item.InitialStatusCode <> item.FinalStatusCode Then
                ddlOutputType.SelectedValue = "range"
            Else
                ddlOutputType.SelectedValue = "code"
            End If

        End If
    End Sub


#End Region

#Region "Support Classes"

    ''' <summary>
    ''' Carries both the base control state and the list, so a single object round-trips through
    ''' control state.
    ''' </summary>
    <Serializable()>
    Private Class OutputsControlState
        Public Property ErrorOutputs() As IList(Of ServiceExceptionConfig)
        Public Property BaseState As Object
    End Class
#End Region

End Class

End Namespace
