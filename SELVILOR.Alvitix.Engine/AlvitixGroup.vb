' Renders a fieldset whose legend shows Title, followed by each child control rendered in order.
' Title is kept across postbacks in control state, wrapped together with the base control's own
' state.
Imports System.ComponentModel
Imports System.Web.UI

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixGroup runat='server' />")> _
Public Class AlvitixGroup
    Inherits AlvitixControl

#Region "Serialization"
    <Serializable()>
    Private Class GroupState
        Public Property BaseState As Object
        Public Property Title As String
    End Class

    Protected Overrides Function SaveControlState() As Object
        Return New GroupState With {
                .BaseState = MyBase.SaveControlState,
                .Title = Me.Title
            }
    End Function

    ''' <summary>
    ''' A savedState that is not a GroupState goes to the base unchanged and Title keeps its current
    ''' value.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim State As GroupState = TryCast(savedState, GroupState)
        Dim BaseState As Object = savedState

        If State IsNot Nothing Then
            BaseState = State.BaseState

            Me.Title = State.Title
        End If

        MyBase.LoadControlState(BaseState)
    End Sub
#End Region

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Fieldset
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nfm-group")
    End Sub

    ''' <summary>
    ''' Children are rendered one by one inside the fieldset after the legend; a null Title gives an
    ''' empty legend.
    ''' </summary>
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.RenderBeginTag("legend")
        writer.WriteEncodedText(If(Me.Title, ""))
        writer.RenderEndTag()
        For Each UserControl As Control In Me.Controls
            UserControl.RenderControl(writer)
        Next
    End Sub

    Public Property Title As String
End Class
