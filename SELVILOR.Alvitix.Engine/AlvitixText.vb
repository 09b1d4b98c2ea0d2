#Region " Imports "

Imports System.ComponentModel
Imports System.Globalization
Imports System.Web.UI
Imports SELVILOR.Alvitix.Objects

#End Region

<DefaultProperty("Text"),
 ToolboxData("<{0}:AlvitixText runat='server' />")>
Public Class AlvitixText
    Inherits AlvitixControl
    Implements IPostBackDataHandler

#Region " Control state "

    ''' <summary>
    ''' Every setting that affects rendering is kept in control state so it survives postbacks.
    ''' The posted value later overwrites Text in LoadPostData.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New TextState With
            {
                .BaseState = MyBase.SaveControlState,
                .Text = If(IsPassword, Nothing, Text),
                .Title = Title,
                .MaxLenght = MaxLenght,
                .IsPassword = IsPassword,
                .Lines = Lines,
                .Watermark = Watermark,
                .FieldType = FieldType,
                .Pattern = Pattern
            }
    End Function

    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As TextState = TryCast(savedState, TextState)
        Dim baseState As Object = savedState
        If state IsNot Nothing Then
            baseState = state.BaseState
            Text = state.Text
            Title = state.Title
            MaxLenght = state.MaxLenght
            IsPassword = state.IsPassword
            Lines = state.Lines
            Watermark = state.Watermark
            FieldType = state.FieldType
            Pattern = state.Pattern
        End If
        MyBase.LoadControlState(baseState)
    End Sub

    <Serializable()>
    Private Class TextState
        Public Property BaseState As Object
        Public Property Text As String
        Public Property Title As String
        Public Property MaxLenght As Integer
        Public Property IsPassword As Boolean
        Public Property Lines As Integer
        Public Property Watermark As String
        Public Property FieldType As Constants.FieldTypeValues
        Public Property Pattern As String
    End Class

#End Region
#Region " Render "
    ''' <summary>
    ''' The outer label wraps both the title span and the input, so clicking the title focuses
    ''' the input.
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        ' For example, a required field gives "nfm-field nfm-text required". Otherwise Trim
        ' drops the trailing space, giving "nfm-field nfm-text".
        writer.AddAttribute("class", String.Format("nfm-field nfm-text {0}", If(IsRequired, "required", String.Empty)).Trim)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.RenderBeginTag("span")
        writer.WriteEncodedText(Title)
        writer.RenderEndTag()

        Dim type As String = "text"

        ' Password, number and currency fields force Lines to 1. This overwrites the Lines
        ' property itself, not just the output.
        If IsPassword Then
            type = "password"
            Lines = 1
        Else
            If FieldType = Constants.FieldTypeValues.Number OrElse FieldType = Constants.FieldTypeValues.Currency Then
                Lines = 1
            End If
        End If
        ' Attributes queued with AddAttribute attach to the next RenderBeginTag. They must all
        ' be added after the span closes and before the input or textarea opens.
        writer.AddAttribute("type", type)
        If UpdateSources Then writer.AddAttribute("data-ninkitrigger", "true")
        If IsRequired Then writer.AddAttribute("required", "required")
        If IsReadOnly Then writer.AddAttribute("readonly", "readonly")
        ' Zero or a negative value renders no length limit.
        If MaxLenght > 0 Then
            writer.AddAttribute("maxlength", MaxLenght.ToString)
        End If
        If Not String.IsNullOrWhiteSpace(Watermark) Then writer.AddAttribute("placeholder", Watermark)
        If Not String.IsNullOrWhiteSpace(Pattern) Then writer.AddAttribute("pattern", Pattern)
        If Not String.IsNullOrWhiteSpace(ValidationGroup) Then writer.AddAttribute("data-validationgroup", ValidationGroup)
        writer.AddAttribute("name", UniqueID)
        writer.AddAttribute("id", ClientID)
        writer.AddAttribute("data-field", ID)
        ' More than one line renders a textarea with the text as encoded content. Zero or one
        ' renders a single input.
        If Lines > 1 Then
            writer.AddAttribute("rows", Lines.ToString)
            writer.RenderBeginTag("textarea")
            writer.WriteEncodedText(If(Text, String.Empty))
        Else
            ' A password input never writes the current text back into the page.
            If Not IsPassword Then
                writer.AddAttribute("value", If(Text, String.Empty))
            End If
            writer.RenderBeginTag("input")
        End If
        writer.RenderEndTag()

        ' Child controls render after the input, still inside the label.
        MyBase.RenderContents(writer)

    End Sub

#End Region
#Region " Public properties "

    ''' <summary>
    ''' Gets or sets the text.
    ''' </summary>
    ''' <value>A <see cref="String"/> with the text.</value>
    Public Property Text As String

    ''' <summary>
    ''' Gets or sets the title.
    ''' </summary>
    ''' <value>A <see cref="String"/> containing the title.</value>
    Public Property Title As String

    ''' <summary>
    ''' Gets or sets the maximum number of characters for this field.
    ''' </summary>
    ''' <value>The maximum numeber of characters.</value>
    Public Property MaxLenght As Integer
    ''' <summary>
    ''' Gets or sets a value indicating whether this is password.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if is password; otherwise, <c>false</c>.
    ''' </value>
    Public Property IsPassword As Boolean

    ''' <summary>
    ''' Gets or sets the number of lines this field occupies.
    ''' </summary>
    ''' <value>The number of lines.</value>
    Public Property Lines As Integer
    ''' <summary>
    ''' Gets or sets the watermark to display when the textfield is empty.
    ''' </summary>
    ''' <value>The watermark.</value>
    Public Property Watermark As String
    ''' <summary>
    ''' Gets or sets the type of the field.
    ''' </summary>
    ''' <value>The type of the field.</value>
    Public Property FieldType As Constants.FieldTypeValues
    ''' <summary>
    ''' Gets or sets the regular expression used for validating the content of this field.
    ''' </summary>
    ''' <value>The regular expression test pattern.</value>
    Public Property Pattern As String

#End Region
#Region " IPostBackDataHandler implementation "

    Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        ' A key missing from the post sets Text to Nothing. For password fields this posted
        ' text is the only source of Text, since it is never rendered back.
        Me.Text = postCollection(postDataKey)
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
        ' Only a TextBoxField match applies. IsRequired is not taken from it and keeps its set
        ' or restored value.
        Dim field As TextBoxField = FindFormField(Of TextBoxField)(ID, fields)
        If field IsNot Nothing Then
            Me.Text = field.DefaultValue
            Me.UpdateSources = field.UpdateSources
            Me.IsReadOnly = field.IsReadOnly
        End If
    End Sub

#End Region
#Region " Reading "

    ''' <summary>
    ''' Reads the field contents towards a <see cref="DateTime"/> property.
    ''' </summary>
    ''' <param name="prop">The property.</param>
    Public Sub ReadField(ByRef prop As Date?)
        Dim result As Date
        ' Dates parse with the invariant culture. Empty or unparsable text leaves prop
        ' unchanged rather than clearing it.
        If Not String.IsNullOrWhiteSpace(Text) AndAlso Date.TryParse(Text, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            prop = result
        End If
    End Sub

    ''' <summary>
    '''  Reads the field contents towards a <see cref="Boolean"/> property.
    ''' </summary>
    ''' <param name="prop">The property.</param>
    Public Sub ReadField(ByRef prop As Boolean?)
        Dim result As Boolean
        ' Only "True" or "False" (any case) parse. Text such as "1" or "yes" leaves prop
        ' unchanged.
        If Not String.IsNullOrWhiteSpace(Text) AndAlso Boolean.TryParse(Text, result) Then
            prop = result
        End If
    End Sub

    ''' <summary>
    ''' Reads the field contents towards a <see cref="Integer"/> property.
    ''' </summary>
    ''' <param name="prop">The property.</param>
    Public Sub ReadField(ByRef prop As Integer?)
        Dim result As Integer
        ' This uses the current culture with integer style, so "1,000" fails and leaves prop
        ' unchanged.
        If Not String.IsNullOrWhiteSpace(Text) AndAlso Integer.TryParse(Text, result) Then
            prop = result
        End If
    End Sub

    ''' <summary>
    ''' Reads the field contents towards a <see cref="Decimal"/> property.
    ''' </summary>
    ''' <param name="prop">The property.</param>
    Public Sub ReadField(ByRef prop As Decimal?)
        Dim result As Decimal
        ' This uses the current culture with number style. Under a culture with "." as decimal
        ' separator, "1,234.5" reads as 1234.5.
        If Not String.IsNullOrWhiteSpace(Text) AndAlso Decimal.TryParse(Text, result) Then
            prop = result
        End If
    End Sub

    ''' <summary>
    ''' Reads the field contents towards a <see cref="String"/> property.
    ''' </summary>
    ''' <param name="prop">The property.</param>
    Public Sub ReadField(ByRef prop As String)
        ' Unlike the typed overloads, this always assigns, including Nothing.
        prop = Me.Text
    End Sub

#End Region
End Class
