' Lets a user build a list of error outputs for a service, each keyed by one HTTP status code, a
' status range or the exception case, and edit or remove entries. LoadConfig copies the list and
' the attach flag from a config into the control, Add_Click and the repeater commands change the
' list, and ReadConfig writes it back to a config. The list and AllowErrorAttachment are kept in
' control state so they survive postbacks, which needs the registration in OnInit.
' ValidateNewOutput parses and range-checks the input and rejects overlapping entries, reporting
' problems through the ValAddOutput validator.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Objects

Namespace DrataVia.SelbeRa.UI
    Public Class OutputsByStatusCode
        Inherits System.Web.UI.UserControl

        ''' <summary>
        ''' Wraps the base state together with the two fields so that one object round-trips through
        ''' control state; LoadControlState unwraps the same shape.
        ''' </summary>
        Protected Overrides Function SaveControlState() As Object
            Return New OutputsControlState With {.BaseState = MyBase.SaveControlState(),
                                                .AllowErrorAttachment = Me.AllowErrorAttachment,
                                                .ErrorOutputs = Me.ErrorOutputs}
        End Function

        Protected Overrides Sub LoadControlState(savedState As Object)
            ' If the saved state is not an OutputsControlState, it is passed to the base unchanged
            ' and both fields keep their defaults.
            Dim baseState As Object = savedState
            Dim custComponentState As OutputsControlState = TryCast(savedState, OutputsControlState)
            If custComponentState IsNot Nothing Then
                baseState = custComponentState.BaseState
                Me.AllowErrorAttachment = custComponentState.AllowErrorAttachment
                Me.ErrorOutputs = custComponentState.ErrorOutputs
            End If
            MyBase.LoadControlState(baseState)
        End Sub
        Protected Overrides Sub OnInit(e As EventArgs)
            ' Registration must happen during Init; without it ASP.NET never calls
            ' SaveControlState or LoadControlState, and ErrorOutputs would be lost on every
            ' postback.
            Page.RegisterRequiresControlState(Me)
            MyBase.OnInit(e)
        End Sub

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            ' Set on every load because AllowErrorAttachment can be set by the host page or
            ' restored from control state.
            Me.chkAttachErrorResponse.Visible = Me.AllowErrorAttachment
            If Not Me.Page.IsPostBack Then
                ' Glossary texts are loaded only on the first request; on postbacks the controls
                ' keep their text through view state.
                LoadRegionalization()
            End If
        End Sub

        Private Sub LoadRegionalization()
            Me.litOutputConfig.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("outputConfig")
            Me.litExplanation.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("outputConfigDesc")
            Me.lblType.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("type")
            Me.lblStart.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("start")
            Me.lblEnd.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("ending")
            Me.lblTitle.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("title")
            Me.btAddOutput.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("add")
            Me.litNoOutputs.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("outputNone")
            Me.litConfiguredOutputs.Text = DrataVia.SelbeRa.Management.MngGlossary.GetText("outputConfigured")
        End Sub
        Public Property AllowErrorAttachment As Boolean

        Private Property ErrorOutputs As IList(Of ServiceExeptionOutputConfiguration)
        Public Sub LoadConfig(config As IServiceWithExceptionOutputsActivity)
            ' A null config leaves ErrorOutputs null and the checkbox unchecked; Add_Click creates
            ' the list when it is first needed.
            Me.ErrorOutputs = config?.ErrorOutputs
            Me.chkAttachErrorResponse.Checked = config IsNot Nothing AndAlso config.AttachErrorResponse
            BindList()
        End Sub

        Private Sub BindList()
            Me.rptOutputs.DataSource = Me.ErrorOutputs
            Me.rptOutputs.DataBind()
        End Sub

        Public Sub ReadConfig(config As IServiceWithExceptionOutputsActivity)
            config.ErrorOutputs = CType(Me.ErrorOutputs, List(Of ServiceExeptionOutputConfiguration))
            config.AttachErrorResponse = Me.chkAttachErrorResponse.Checked
        End Sub


        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Computed in PreRender, after click and command handlers have rebound the repeater,
            ' so adding the first output or removing the last one shows in the same response.
            Me.noOutputs.Visible = (Me.rptOutputs.Items.Count = 0)
            Me.phOutputs.Visible = Not Me.noOutputs.Visible
            MyBase.OnPreRender(e)
        End Sub

        Protected Sub Add_Click(sender As Object, e As EventArgs)
            If Me.ErrorOutputs Is Nothing Then
                Me.ErrorOutputs = New List(Of ServiceExeptionOutputConfiguration)()
            End If
            ' Returns Nothing when the input fails validation; the text boxes are then left as
            ' typed so the user can correct them.
            Dim item As ServiceExeptionOutputConfiguration = ValidateNewOutput(Me.ddlOutputType.SelectedValue, Me.txtRangeStart.Text, Me.txtRangeEnd.Text, Me.txtTitle.Text)
            If item IsNot Nothing Then
                Dim edited As ServiceExeptionOutputConfiguration = Nothing
                ' hdEditKey holds the Value of the output picked with the edit command; if it
                ' matches no output any more, the item is added as a new one.
                If Not String.IsNullOrWhiteSpace(Me.hdEditKey.Value) Then
                    edited = Me.ErrorOutputs.FirstOrDefault(Function(o) o.Value = Me.hdEditKey.Value)
                End If
                If edited IsNot Nothing Then
                    edited.Title = item.Title
                    edited.InitialStatusCode = item.InitialStatusCode
                    edited.FinalStatusCode = item.FinalStatusCode
                Else
                    Me.ErrorOutputs.Add(item)
                End If
                Me.txtTitle.Text = String.Empty
                Me.txtRangeStart.Text = String.Empty
                Me.txtRangeEnd.Text = String.Empty
                Me.hdEditKey.Value = String.Empty
            End If
            BindList()
        End Sub
        Private Function ValidateNewOutput(mode As String, initial As String, final As String, title As String) As ServiceExeptionOutputConfiguration
            Dim item As ServiceExeptionOutputConfiguration = Nothing
            Dim hasTitle As Boolean = Not String.IsNullOrWhiteSpace(title)
            ' ReadStatusCode returns 0 for blank, non-numeric or out-of-range input, so the checks
            ' below only need to test for values above 0.
            Dim start = Me.ReadStatusCode(initial)
            Dim [end] = Me.ReadStatusCode(final)
            ' Reset to valid first so a message from an earlier attempt does not persist; a mode
            ' other than the three cases yields no item and no message.
            Me.ValAddOutput.IsValid = True
            Select Case mode
                Case "exception"
                    item = New ServiceExeptionOutputConfiguration With {.Title = If(hasTitle, title, "Exception")}
                Case "code"
                    If start > 0 Then
                        item = New ServiceExeptionOutputConfiguration With {.Title = If(hasTitle, title, String.Format("HTTP-STATUS: {0}", start)),
                            .InitialStatusCode = start, .FinalStatusCode = start}
                    Else
                        Me.ValAddOutput.Text = MngGlossary.GetText("httpStatusInvalid")
                        Me.ValAddOutput.IsValid = False
                    End If
                Case "range"
                    ' The end must be strictly greater than the start: 400 and 499 pass, while 500
                    ' and 500 fail, so a single code has to use the code mode; an invalid end
                    ' reads as 0 and also fails.
                    If start > 0 AndAlso [end] > start Then
                        item = New ServiceExeptionOutputConfiguration With {.Title = If(hasTitle, title, String.Format("HTTP-STATUS: {0}~{1}", start, [end])),
                            .InitialStatusCode = start, .FinalStatusCode = [end]}
                    Else
                        Me.ValAddOutput.Text = MngGlossary.GetText("httpStatusRangeIncorrect")
                        Me.ValAddOutput.IsValid = False
                    End If

            End Select
            ' The overlap check runs for every output; in edit mode (hdEditKey set) the output
            ' being edited is left out. Exception outputs carry codes 0 to 0, so a second exception output
            ' counts as overlapping. A 0~0 output never clashes with 404~404, while a new 450~460
            ' is rejected against an existing 400~499.
            If item IsNot Nothing Then
                ' On a null list the result is Nothing, which the If below treats as False.
                Dim output = Me.ErrorOutputs?.Any(Function(o) (String.IsNullOrWhiteSpace(Me.hdEditKey.Value) OrElse o.Value <> Me.hdEditKey.Value) AndAlso
                                        (o.InitialStatusCode <= item.InitialStatusCode AndAlso o.FinalStatusCode >= item.InitialStatusCode OrElse
                                        o.InitialStatusCode <= item.FinalStatusCode AndAlso Not o.FinalStatusCode < item.FinalStatusCode OrElse
                                        item.InitialStatusCode <= o.InitialStatusCode AndAlso item.FinalStatusCode >= o.InitialStatusCode))
                If output Then
                    Me.ValAddOutput.Text = MngGlossary.GetText("outputDup")
                    Me.ValAddOutput.IsValid = False
                    item = Nothing
                End If
            End If

            Return item
        End Function

        Private Function ReadStatusCode(code As String) As Integer
            Dim value As Integer = 0
            If Integer.TryParse(code, value) Then
                ' Only 300 to 599 are accepted: "404" gives 404, while "200", "abc" or an empty
                ' string give 0, since TryParse also leaves 0 when it fails.
                If value < 300 OrElse value > 599 Then
                    'Invalid
                    value = 0
                End If
            End If

            Return value
        End Function

        Private Sub rptOutputs_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptOutputs.ItemCommand
            If e.CommandName = "x" Then
                ' ItemIndex matches the list index because BindList binds ErrorOutputs directly to
                ' the repeater; rebinding then refreshes the rows.
                Me.ErrorOutputs.RemoveAt(e.Item.ItemIndex)
                BindList()
            ElseIf e.CommandName = "edit" Then
                Dim edited As ServiceExeptionOutputConfiguration = Me.ErrorOutputs(e.Item.ItemIndex)
                Me.txtTitle.Text = edited.Title
                ' Zero codes are shown as blank fields, so an exception output opens with empty
                ' start and end boxes.
                Me.txtRangeStart.Text = If(edited.InitialStatusCode > 0, edited.InitialStatusCode.ToString(), String.Empty)
                Me.txtRangeEnd.Text = If(edited.FinalStatusCode > 0, edited.FinalStatusCode.ToString(), String.Empty)
                Me.hdEditKey.Value = edited.Value
                ' The mode is inferred from the codes: 0 means exception, equal codes mean a
                ' single code, and anything else means a range, so 404~404 opens as code and
                ' 400~499 as range.
                If edited.InitialStatusCode = 0 Then
                    Me.ddlOutputType.SelectedValue = "exception"
                ElseIf edited.InitialStatusCode = edited.FinalStatusCode Then
                    Me.ddlOutputType.SelectedValue = "code"
                Else
                    Me.ddlOutputType.SelectedValue = "range"
                End If
            End If
        End Sub

        <Serializable>
        Private Class OutputsControlState
            Public Property ErrorOutputs As IList(Of ServiceExeptionOutputConfiguration)
            Public Property AllowErrorAttachment As Boolean
            Public Property BaseState As Object
        End Class
    End Class
End Namespace
