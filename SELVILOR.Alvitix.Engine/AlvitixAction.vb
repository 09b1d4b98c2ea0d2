' Renders a form action as an HTML submit button and raises Click when that button posted the
' form. Its name is the UniqueID, so the page routes the postback to RaisePostBackEvent. Title,
' Value, IsMainAction and Color live in control state, not view state. SaveControlState wraps them
' with the base state in an ActionState, and LoadControlState unwraps that object before passing
' the base part on.
Imports System.ComponentModel
Imports System.Web.UI

''' <summary>
''' Submit button of a form. The page raises Click when this button posted the form; AlvitixForm
''' then saves the item, and the generated code stores Value when ID names this action.
''' </summary>
<DefaultProperty("Text")>
<ToolboxData("<{0}:AlvitixAction runat='server' />")>
Public Class AlvitixAction
    Inherits AlvitixControl
    Implements IPostBackEventHandler

    Public Event Click As EventHandler

    Public Property Title As String

    Public Property Value As String

    Public Property IsMainAction As Boolean

    Public Property Color As String

#Region "Serialization"
    ''' <summary>
    ''' BaseState holds the base class's own control state, so AlvitixControl gets back exactly what
    ''' it saved.
    ''' </summary>
    <Serializable()>
    Private Class ActionState
        Public Property BaseState As Object
        Public Property Title As String
        Public Property Value As String
        Public Property IsMainAction As Boolean
        Public Property Color As String
    End Class

    Protected Overrides Function SaveControlState() As Object
        Return New ActionState With {
            .BaseState = MyBase.SaveControlState,
            .Title = Me.Title,
            .Value = Me.Value,
            .IsMainAction = Me.IsMainAction,
            .Color = Me.Color
        }
    End Function

    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As ActionState = TryCast(savedState, ActionState)
        ' If savedState is not an ActionState (for example Nothing), it all goes to the base and
        ' the four properties keep their current values.
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Title = state.Title
            Me.Value = state.Value
            Me.IsMainAction = state.IsMainAction
            Me.Color = state.Color
        End If

        MyBase.LoadControlState(basestate)
    End Sub
#End Region

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Button
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute("type", "submit")
        ' The page finds the button that posted by this name and raises its postback event.
        writer.AddAttribute("name", Me.UniqueID)
        writer.AddAttribute("id", Me.ClientID)
        ' A Nothing Value is posted and rendered as an empty string.
        writer.AddAttribute("value", If(Me.Value, String.Empty))
        writer.AddAttribute("data-field", Me.ID)
        ' Gives "nfm-action main" for the main action and "nfm-action" otherwise, because Trim
        ' drops the space left by the empty second part.
        writer.AddAttribute("class", String.Format("nfm-action {0}", If(Me.IsMainAction, "main", String.Empty)).Trim)
        If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
        If Not String.IsNullOrWhiteSpace(Me.Color) Then writer.AddStyleAttribute(HtmlTextWriterStyle.BackgroundColor, Me.Color)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.WriteEncodedText(If(Me.Title, String.Empty))
    End Sub

    ''' <summary>
    ''' The event argument is ignored, so every postback from this button raises the same Click.
    ''' </summary>
    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub

End Class
