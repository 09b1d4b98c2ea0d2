' Stands for a location field that is hidden on every request, with fallback text saying it is not
' supported on the web. Title round-trips in control state alongside the base control's state, and
' LoadField copies only the read-only and required flags from the LocationField with a matching
' ID.
Imports System.Web.UI
Imports System.ComponentModel

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixLocation runat='server' />")>
Public Class AlvitixLocation
    Inherits AlvitixControl

    Public Property Title As String

    <Serializable()>
    Private Class LocationState
        Public Property BaseState As Object
        Public Property Title As String
    End Class

    Protected Overrides Function SaveControlState() As Object
        Return New LocationState With {
            .BaseState = MyBase.SaveControlState,
            .Title = Me.Title
        }
    End Function

    ''' <summary>
    ''' A savedState that is not a LocationState goes to the base unchanged.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As LocationState = TryCast(savedState, LocationState)
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Title = state.Title
        End If

        MyBase.LoadControlState(basestate)
    End Sub


    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, String.Format("nfm-field nfm-location {0}", If(Me.IsRequired, "required", String.Empty)).Trim)
    End Sub

    ''' <summary>
    ''' Setting Visible to False after the base pre-render makes ASP.NET skip this control's
    ''' rendering, so RenderContents writes nothing to the page while this remains.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Me.Visible = False
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.WriteEncodedText(Me.Title & " (não suportado na web)")
    End Sub


    ''' <summary>
    ''' Title is never set here; it keeps whatever value it already has or restores from control
    ''' state.
    ''' </summary>
    Public Overrides Sub LoadField(fields As IEnumerable(Of Objects.FormField))
        Dim field = FindFormField(Of Objects.LocationField)(Me.ID, fields)
        If field IsNot Nothing Then
            Me.IsReadOnly = field.IsReadOnly
            Me.IsRequired = field.IsRequired
        End If
    End Sub
End Class
