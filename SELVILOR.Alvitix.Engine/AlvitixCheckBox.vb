' Renders a yes/no field as a checkbox inside a label, followed by its title in a span. LoadField
' first sets IsChecked, UpdateSources, IsReadOnly and IsRequired from the CheckBoxField whose name
' matches the control ID. Title and IsChecked then persist across postbacks in control state. Each
' postback of an editable box sets IsChecked in LoadPostData from whether the posted form holds
' the box's UniqueID. OnPreRender registers the control, so that call happens even when the box
' was cleared.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Web.UI
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' Yes/no field rendered as a checkbox inside a label holding the title.
''' </summary>
<DefaultProperty("Text")>
<ToolboxData("<{0}:AlvitixCheckBox runat='server' />")>
Public Class AlvitixCheckBox
    Inherits AlvitixControl
    Implements IPostBackDataHandler

    Public Property Title As String

    Public Property IsChecked As Boolean

#Region "Serialization"
    <Serializable()>
    Private Class CheckBoxState
        Public Property BaseState As Object
        Public Property Title As String
        Public Property IsChecked As Boolean
    End Class

    Protected Overrides Function SaveControlState() As Object
        Return New CheckBoxState With {
            .BaseState = MyBase.SaveControlState,
            .Title = Me.Title,
            .IsChecked = Me.IsChecked
        }
    End Function

    ''' <summary>
    ''' Anything other than a CheckBoxState, such as Nothing, goes to the base whole, and Title and
    ''' IsChecked are left unchanged.
    ''' </summary>
    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As CheckBoxState = TryCast(savedState, CheckBoxState)
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Title = state.Title
            Me.IsChecked = state.IsChecked
        End If

        MyBase.LoadControlState(basestate)
    End Sub
#End Region

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        ' A cleared checkbox posts nothing, so the page is asked to call LoadPostData anyway. A
        ' read-only one is rendered disabled and keeps its value.
        If Not Me.IsReadOnly Then Me.Page.RegisterRequiresPostBack(Me)
    End Sub

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, String.Format("nfm-field nfm-checkbox {0}", If(Me.IsRequired, "required", String.Empty)).Trim)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.AddAttribute("type", "checkbox")
        ' Only a checked box posts this value, and LoadPostData treats any non-empty posted value
        ' as checked.
        writer.AddAttribute("value", "true")
        If Me.IsChecked Then writer.AddAttribute("checked", "checked")
        ' UpdateSources marks the input with data-ninkitrigger.
        If Me.UpdateSources Then writer.AddAttribute("data-ninkitrigger", "true")
        If Me.IsRequired Then writer.AddAttribute("required", "required")
        If Me.IsReadOnly Then writer.AddAttribute("disabled", "disabled")
        If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
        ' The name is the UniqueID, which is the postDataKey LoadPostData receives.
        writer.AddAttribute("name", Me.UniqueID)
        writer.AddAttribute("id", Me.ClientID)
        writer.AddAttribute("data-field", Me.ID)
        writer.RenderBeginTag("input")
        writer.RenderEndTag()

        writer.RenderBeginTag("span")
        writer.WriteEncodedText(If(Me.Title, String.Empty))
        writer.RenderEndTag()
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        ' A checked box posts its value; a cleared one posts no key at all.
        Me.IsChecked = Not String.IsNullOrEmpty(postCollection(postDataKey))
        ' Returning True makes the page call RaisePostDataChangedEvent, which is empty, so no
        ' change event is ever raised.
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    ''' <summary>
    ''' With no CheckBoxField matching this control's ID, every property keeps its value.
    ''' </summary>
    Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
        ' The field name is matched to the control ID ignoring case, and only CheckBoxField
        ' entries are considered.
        Dim field As CheckBoxField = FindFormField(Of CheckBoxField)(Me.ID, fields)
        If field IsNot Nothing Then
            ' The stored default value is read as a Boolean through GetValue, with False passed as
            ' the fallback.
            Me.IsChecked = field.GetValue(Of Boolean)(field.DefaultValue, False)
            Me.UpdateSources = field.UpdateSources
            Me.IsReadOnly = field.IsReadOnly
            Me.IsRequired = field.IsRequired
        End If
    End Sub

End Class
