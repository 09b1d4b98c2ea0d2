' Renders a form value as a hidden input and carries it across requests. LoadField seeds Value
' from the matching SystemField, rendering writes it into the input's value attribute, and on
' postback LoadPostData replaces it with the submitted text. Control state stores Value wrapped
' around the AlvitixControl state, so both survive between requests.
#Region " Imports "

Imports System.ComponentModel
Imports System.Web.UI
Imports SELVILOR.Alvitix.Objects

#End Region

<DefaultProperty("Text"),
 ToolboxData("<{0}:AlvitixSystem runat='server' />")>
Public Class AlvitixSystem
    Inherits AlvitixControl
    Implements IPostBackDataHandler

#Region " Control state "

    ''' <summary>
    ''' Save wraps the AlvitixControl state and load unwraps it before passing it down. This
    ''' nesting order must match, or the base settings are lost.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New HiddenState With {.BaseState = MyBase.SaveControlState, .Value = Value}
    End Function

    Protected Overrides Sub LoadControlState(savedState As Object)
        ' When the saved object is not a HiddenState, all of it goes to the base and Value keeps
        ' its current value.
        Dim state As HiddenState = TryCast(savedState, HiddenState)
        Dim baseState As Object = savedState
        If state IsNot Nothing Then
            baseState = state.BaseState
            Value = state.Value
        End If
        MyBase.LoadControlState(baseState)
    End Sub

    <Serializable()>
    Private Class HiddenState
        Public Property BaseState As Object
        Public Property Value As String
    End Class

#End Region
#Region " Render "

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Input
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute("type", "hidden")
        ' A Nothing value renders as an empty attribute rather than being omitted.
        writer.AddAttribute("value", If(Value, String.Empty).ToString)
        ' The name is the UniqueID, so the posted form key matches the postDataKey that
        ' LoadPostData later reads.
        writer.AddAttribute("name", UniqueID)
        writer.AddAttribute("id", ClientID)
        writer.AddAttribute("data-field", ID)
        writer.AddAttribute("class", "nfm-field nfm-hidden")
    End Sub

#End Region
#Region " Public properties "

    ''' <summary>
    ''' Gets or sets the value.
    ''' </summary>
    ''' <value>The value.</value>
    Public Property Value As String

#End Region
#Region " IPostBackDataHandler implementation "

    Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        ' A missing key gives Nothing. Returning True triggers RaisePostDataChangedEvent, which
        ' does nothing here.
        Value = postCollection(postDataKey)
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

#End Region
#Region " Public methods "

    ''' <summary>
    ''' Read the value based on this control field information.
    ''' </summary>
    ''' <param name="fields">The form fields.</param>
    Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
        ' Unlike the base version, only Value and IsReadOnly are set, so UpdateSources and
        ' IsRequired keep their values. When no matching field is found, nothing changes.
        Dim field As SystemField = FindFormField(Of SystemField)(ID, fields)
        If field IsNot Nothing Then
            Me.Value = field.DefaultValue
            Me.IsReadOnly = field.IsReadOnly
        End If
    End Sub

#End Region

End Class
