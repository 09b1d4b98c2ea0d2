' Renders a numeric slider field as a label wrapping a title span and a range input. The input's
' name is the control's UniqueID, so the posted value comes back to LoadPostData under that key.
' LoadField seeds the value from the matching ScaleField, and control state keeps the value,
' title, bounds and step across postbacks. LoadPostData overwrites the value only when the posted
' text parses.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Collections.Specialized
Imports SELVILOR.Alvitix.Objects

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixScale runat='server' />")> _
Public Class AlvitixScale
	Inherits SELVILOR.Alvitix.Engine.AlvitixControl
	Implements IPostBackDataHandler

#Region "Properties"

	Public Property Value As Decimal

	Public Property Title() As String

	Public Property MinValue As Integer

	Public Property MaxValue As Integer

	Public Property ValueStep As Double

#End Region

#Region "State Management"

	''' <summary>
	''' BaseState nests the base control's saved state so LoadControlState can hand it back to the
	''' base.
	''' </summary>
	<Serializable()>
	Private Class ScaleState

		Public Property BaseState

		Public Property Value As Decimal

		Public Property Title() As String

		Public Property MinValue As Integer

		Public Property MaxValue As Integer

		Public Property ValueStep As Double

	End Class

	Protected Overrides Function SaveControlState() As Object
		Dim saveState As New ScaleState()

		' save additional state information 
		saveState.BaseState = MyBase.SaveControlState()
		saveState.Value = Me.Value
		saveState.Title = Me.Title
		saveState.MinValue = Me.MinValue
		saveState.MaxValue = Me.MaxValue
		saveState.ValueStep = Me.ValueStep

		' save state
		Return saveState
	End Function

	Protected Overrides Sub LoadControlState(savedState As Object)
		Dim loadState As ScaleState = TryCast(savedState, ScaleState)
		' Anything that is not a ScaleState goes to the base as is, leaving these properties
		' unchanged.
		Dim baseState As Object = savedState

		If loadState IsNot Nothing Then
			baseState = loadState.BaseState
			Me.Value = loadState.Value
			Me.Title = loadState.Title
			Me.MinValue = loadState.MinValue
			Me.MaxValue = loadState.MaxValue
			Me.ValueStep = loadState.ValueStep
		End If

		MyBase.LoadControlState(baseState)
	End Sub

#End Region

	''' <summary>
	''' These defaults give a 0 to 1 range in steps of 0.1, with MinValue staying at zero.
	''' </summary>
	Public Sub New()
		Me.MaxValue = 1
		Me.ValueStep = 0.1
	End Sub

#Region "Overrides"

	Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
		Get
			Return HtmlTextWriterTag.Label
		End Get
	End Property

	Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
		writer.AddAttribute("class", $"nfm-field nfm-scale {If(Me.IsRequired, "required", String.Empty)}".Trim())
	End Sub

	Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
		writer.RenderBeginTag("span")
		writer.WriteEncodedText(Me.Title)
		writer.RenderEndTag()

		writer.AddAttribute("type", "range")
		If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
		If Me.UpdateSources Then writer.AddAttribute("data-ninkitrigger", "true")
		If Me.IsRequired Then writer.AddAttribute("required", "required")
		' Browsers do not post disabled inputs, so a read-only field keeps its value from state
		' rather than from the post.
		If Me.IsReadOnly Then
			writer.AddAttribute("readonly", "readonly")
			writer.AddAttribute("disabled", "true")
		End If
		' Value and step use invariant culture so the browser sees a dot as the decimal separator,
		' for example 0.1 rather than 0,1.
		writer.AddAttribute("value", Me.Value.ToString(CultureInfo.InvariantCulture))
		writer.AddAttribute("min", Me.MinValue.ToString())
		writer.AddAttribute("max", Me.MaxValue.ToString())
		writer.AddAttribute("step", Me.ValueStep.ToString(CultureInfo.InvariantCulture))
		writer.AddAttribute("name", UniqueID)
		writer.AddAttribute("id", ClientID)
		writer.AddAttribute("data-field", Me.ID)
		writer.RenderBeginTag("input")
		writer.RenderEndTag()

		' Base content is rendered after the input, still inside the label.
		MyBase.RenderContents(writer)
	End Sub

#End Region

#Region "Alvitix"

	Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
		Dim requestValue As String = postCollection(postDataKey)

		If Not String.IsNullOrWhiteSpace(requestValue) Then
			' Commas become dots so a value like "0,7" parses under invariant culture as 0.7.
			requestValue = requestValue.Replace(",", ".")
		End If

		Dim parsedValue As Decimal
		' Empty or unparseable input leaves Value as it was.
		If Decimal.TryParse(requestValue, NumberStyles.Any, CultureInfo.InvariantCulture, parsedValue) Then
			Me.Value = parsedValue
		End If

		' Returning True makes the page call RaisePostDataChangedEvent, which does nothing here.
		Return True
	End Function

	Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
	End Sub

	Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
		Dim scaleField As ScaleField = FindFormField(Of ScaleField)(Me.ID, fields)
		If scaleField Is Nothing Then Exit Sub

		' Only the value, the update flag and the read-only and required flags come from the
		' field; zero is passed as the default for the value.
		Me.Value = scaleField.GetValue(scaleField.DefaultValue, Decimal.Zero)
		Me.UpdateSources = scaleField.UpdateSources

		Me.IsReadOnly = scaleField.IsReadOnly
		Me.IsRequired = scaleField.IsRequired
	End Sub

#End Region


End Class
