' Renders a single or multiple choice field as a label with a title span and a select element
' whose options come from Items, a list of key and display-text pairs. LoadField builds Items and
' the initial selection from the matching SelectionField. Control state carries the items and
' selection across postbacks. LoadPostData stores the posted keys in SelectedValue and their
' display texts in SelectedText. Several selected keys are kept as one comma-separated string
' throughout.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Collections.Specialized
Imports SELVILOR.Alvitix.Objects
Imports System.Text

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixSelection runat='server' />")> _
Public Class AlvitixSelection
	Inherits SELVILOR.Alvitix.Engine.AlvitixControl
	Implements IPostBackDataHandler

#Region "Properties"

	Public Property Title() As String

	Public Property SelectedValue() As String

	Public Property SelectedText() As String

	Public Property Items() As IEnumerable(Of KeyValuePair(Of String, String))

	Public Property IsMultiple() As Boolean

#End Region

#Region "State Management"

	<Serializable()> _
	Private Class SelectionState

		''' <summary>
		''' BaseState keeps the base control's own saved state nested inside this object.
		''' </summary>
		Public Property BaseState

		Public Property SelectedValue() As String

		Public Property SelectedText() As String

		Public Property Title() As String

		Public Property Items() As IEnumerable(Of KeyValuePair(Of String, String))

		Public Property IsMultiple() As Boolean

	End Class

	Protected Overrides Function SaveControlState() As Object
		Dim saveState As New SelectionState()

		' save additional state information 
		saveState.BaseState = MyBase.SaveControlState()
		saveState.SelectedValue = Me.SelectedValue
		saveState.SelectedText = Me.SelectedText
		saveState.Title = Me.Title
		' Items are kept in control state as well, so the option list survives a postback and is
		' available when LoadPostData maps keys to texts.
		saveState.Items = Me.Items
		saveState.IsMultiple = Me.IsMultiple

		' save state
		Return saveState
	End Function

	Protected Overrides Sub LoadControlState(savedState As Object)
		Dim loadState As SelectionState = TryCast(savedState, SelectionState)
		' A saved object of any other type goes to the base unchanged.
		Dim baseState As Object = savedState

		If loadState IsNot Nothing Then
			baseState = loadState.BaseState
			Me.SelectedValue = loadState.SelectedValue
			Me.SelectedText = loadState.SelectedText
			Me.Title = loadState.Title
			Me.Items = loadState.Items
			Me.IsMultiple = loadState.IsMultiple
		End If

		MyBase.LoadControlState(baseState)
	End Sub

#End Region

#Region "Overrides"

	Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
		Get
			Return HtmlTextWriterTag.Label
		End Get
	End Property

	Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
		writer.AddAttribute("class", $"nfm-field nfm-selection {If(Me.IsRequired, "required", String.Empty)}".Trim())
	End Sub

	Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
		writer.RenderBeginTag("span")
		writer.WriteEncodedText(Me.Title)
		writer.RenderEndTag()

		writer.AddAttribute("name", Me.UniqueID)
		writer.AddAttribute("id", Me.ClientID)
		If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
		If Me.UpdateSources Then writer.AddAttribute("data-ninkitrigger", "true")
		If Me.IsRequired Then writer.AddAttribute("required", "required")
		If Me.IsReadOnly Then
			writer.AddAttribute("readonly", "readonly")
			writer.AddAttribute("disabled", "true")
		End If
		If Me.IsMultiple Then writer.AddAttribute("multiple", "multiple")
		writer.AddAttribute("data-field", Me.ID)
		writer.RenderBeginTag("select")
		' Selected keys are split on commas and trimmed, so "a, b" selects the options keyed "a"
		' and "b"; a null SelectedValue gives a single empty key.
		Dim selectedValues() As String = If(Me.SelectedValue, String.Empty).Split(","c)
		For index As Integer = 0 To selectedValues.Length - 1
			selectedValues(index) = Trim(selectedValues(index))
		Next
		If Me.Items IsNot Nothing Then
			For Each item In Me.Items
				' Attributes added before RenderBeginTag attach to that option tag, and key
				' matching is exact.
				If selectedValues.Contains(item.Key) Then writer.AddAttribute("selected", "selected")
				writer.AddAttribute("value", item.Key)
				writer.RenderBeginTag("option")
				writer.WriteEncodedText(item.Value)
				writer.RenderEndTag()
			Next
		End If
		writer.RenderEndTag()

		MyBase.RenderContents(writer)
	End Sub

#End Region

#Region "Alvitix"

	Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
		' For a multiple select, the name-value collection joins the posted keys with commas, for
		' example "2,5".
		Me.SelectedValue = postCollection(postDataKey)

		Dim selectedValues() As String = If(Me.SelectedValue, String.Empty).Split(","c)
		Dim selectedTexts As New StringBuilder

		For Each value As String In selectedValues
			' Each posted key is looked up in Items, and a key with no matching item adds no text.
			Dim matchingItems = Me.Items.Where(Function(i) i.Key = value)

			If matchingItems.Select(Function(i) i).Any Then
				Dim item = Me.Items.Where(Function(i) i.Key = value).Select(Function(i) i).FirstOrDefault

				' Texts are joined with commas in posted order: items (2, Two) and (5, Five) with
				' the post "2,5" give "Two,Five".
				If selectedTexts.Length > 0 Then selectedTexts.Append(",")
				selectedTexts.Append(item.Value)
			End If
		Next

		Me.SelectedText = selectedTexts.ToString()

		' True leads the page to call RaisePostDataChangedEvent, which is empty.
		Return True
	End Function

	Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
	End Sub

	Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
		Dim selectionField As SelectionField = FindFormField(Of SelectionField)(Me.ID, fields)
		If selectionField Is Nothing Then Exit Sub

		Dim objectItems = selectionField.GetObjectItems()
		' Each object item's Value becomes the option key and its Name the shown text; if no items
		' are returned, Items stays as before.
		If objectItems IsNot Nothing Then Me.Items = objectItems.Select(Function(item) New KeyValuePair(Of String, String)(item.Value, item.Name)).ToArray()

		' DefaultValue can list several keys separated by commas, matching how RenderContents
		' splits SelectedValue; SelectedText is not set here.
		Me.SelectedValue = selectionField.DefaultValue
		Me.UpdateSources = selectionField.UpdateSources

		Me.IsReadOnly = selectionField.IsReadOnly
		Me.IsRequired = selectionField.IsRequired
	End Sub

#End Region

End Class
