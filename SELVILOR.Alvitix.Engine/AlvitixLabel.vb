' Shows a read-only caption and value inside a label element, with no input and no postback
' handling. Title and Value are kept across postbacks through control state, which wraps the base
' control's state. LoadField sets only Value, taken from the DefaultValue of the LabelField whose
' ID matches this control's ID.
Imports System.Web.UI
Imports System.ComponentModel

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixLabel runat='server' />")> _
Public Class AlvitixLabel
    Inherits AlvitixControl

    Public Property Title As String

    Public Property Value As String

#Region "Serialization"
    <Serializable()>
    Private Class LabelState
        Public Property BaseState As Object
        Public Property Title As String
        Public Property Value As String
    End Class
    Protected Overrides Function SaveControlState() As Object
        Return New LabelState With {
            .BaseState = MyBase.SaveControlState,
            .Title = Me.Title,
            .Value = Me.Value
        }
    End Function
    ''' <summary>
    ''' A savedState that is not a LabelState is passed to the base as is, leaving Title and Value
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As LabelState = TryCast(savedState, LabelState)
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Title = state.Title
            Me.Value = state.Value
        End If

        MyBase.LoadControlState(basestate)
    End Sub
#End Region


    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nfm-field nfm-label")
    End Sub

    ''' <summary>
    ''' A blank Title omits the caption span entirely; the value span is always written, empty when
    ''' Value is null, and carries data-field so it can be located by ID.
    ''' </summary>
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        If Not String.IsNullOrWhiteSpace(Me.Title) Then
            writer.RenderBeginTag("span")
            writer.WriteEncodedText(Me.Title)
            writer.RenderEndTag()
        End If
        writer.AddAttribute("data-field", Me.ID)
        writer.RenderBeginTag("span")
        writer.WriteEncodedText(If(Me.Value, ""))
        writer.RenderEndTag()

    End Sub

    ''' <summary>
    ''' Only Value is loaded; Title is not taken from the field.
    ''' </summary>
    Public Overrides Sub LoadField(fields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField))
        Dim field = FindFormField(Of SELVILOR.Alvitix.Objects.LabelField)(Me.ID, fields)
        If field IsNot Nothing Then
            Me.Value = field.DefaultValue
        End If
    End Sub
End Class
