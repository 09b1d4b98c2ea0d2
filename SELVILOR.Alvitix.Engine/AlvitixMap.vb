' Renders a form field as a div holding an optional title, location name and description, plus a
' static map image when the map is enabled and a coordinate is set. LoadField copies settings from
' the MapField whose ID matches this control. Control state carries those settings across
' postbacks. OnPreRender hides the control when it has nothing to show, and RenderContents
' normalises the height and builds the image request.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports SELVILOR.Alvitix.Objects

<DefaultProperty("Text")> _
<ToolboxData("<{0}:AlvitixMap runat='server' />")> _
Public Class AlvitixMap

	Inherits SELVILOR.Alvitix.Engine.AlvitixControl

#Region "Properties"

	Public Property Title() As String

	Public Property MapHeight As Integer

	Public Property Latitude As Decimal

	Public Property Longitude As Decimal

	Public Property LocationName As String

	Public Property LocationDescription As String

	Public Property ShowMap As Boolean

	Public Property TraceRoute As Boolean

#End Region

#Region "State Management"

	''' <summary>
	''' Serializable holder placed into control state; BaseState keeps whatever the base control
	''' saved, so both layers survive the round trip.
	''' </summary>
	<Serializable()> _
	Private Class MapState

		Public Property BaseState

		Public Property Title() As String

		Public Property MapHeight As Integer

		Public Property Latitude As Decimal

		Public Property Longitude As Decimal

		Public Property LocationName As String

		Public Property LocationDescription As String

		Public Property ShowMap As Boolean

		Public Property TraceRoute As Boolean

	End Class

	''' <summary>
	''' Wraps the base state together with the title, height, coordinates and location texts;
	''' LoadControlState unpacks this same object.
	''' </summary>
	Protected Overrides Function SaveControlState() As Object
		Dim saveState As New MapState()

		' save additional state information 
		saveState.BaseState = MyBase.SaveControlState()
		saveState.Title = Me.Title
		saveState.MapHeight = Me.MapHeight
		saveState.Latitude = Me.Latitude
		saveState.Longitude = Me.Longitude
		saveState.LocationName = Me.LocationName
		saveState.LocationDescription = Me.LocationDescription

		' save state
		Return saveState
	End Function

	''' <summary>
	''' When the saved object is not a MapState, it goes to the base unchanged and these properties
	''' keep their current values.
	''' </summary>
	Protected Overrides Sub LoadControlState(savedState As Object)
		Dim loadState As MapState = TryCast(savedState, MapState)
		Dim baseState As Object = savedState

		If loadState IsNot Nothing Then
			baseState = loadState.BaseState
			Me.Title = loadState.Title
			Me.MapHeight = loadState.MapHeight
			Me.Latitude = loadState.Latitude
			Me.Longitude = loadState.Longitude
			Me.LocationName = loadState.LocationName
			Me.LocationDescription = loadState.LocationDescription
		End If

		MyBase.LoadControlState(baseState)
	End Sub

#End Region

#Region "Overrides"

	Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
		Get
			Return HtmlTextWriterTag.Div
		End Get
	End Property

	Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
		' Trim drops the trailing space left when the field is not required, giving "nfm-field
		' nfm-map".
		writer.AddAttribute("class", $"nfm-field nfm-map {If(Me.IsRequired, "required", String.Empty)}".Trim())
	End Sub

	Protected Overrides Sub OnPreRender(e As EventArgs)
		MyBase.OnPreRender(e)

		' Make invisible without any settings !!!
		If String.IsNullOrWhiteSpace(Me.LocationName) AndAlso String.IsNullOrWhiteSpace(Me.LocationDescription) Then
			' With no name and no description, the control is hidden if the map is off or both
			' coordinates are zero, since nothing would be rendered.
			If Not Me.ShowMap OrElse (Me.Latitude = Decimal.Zero AndAlso Me.Longitude = Decimal.Zero) Then Me.Visible = False
		End If
	End Sub

	Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
		If Not String.IsNullOrWhiteSpace(Me.Title) Then
			writer.RenderBeginTag("span")
			writer.WriteEncodedText(Me.Title)
			writer.RenderEndTag()
		End If

		If Not String.IsNullOrWhiteSpace(Me.LocationName) Then
			writer.RenderBeginTag("h3")
			writer.WriteEncodedText(Me.LocationName)
			writer.RenderEndTag()
		End If

		If Not String.IsNullOrWhiteSpace(Me.LocationDescription) Then
			writer.RenderBeginTag("p")
			writer.WriteEncodedText(Me.LocationDescription)
			writer.RenderEndTag()
		End If


		' A height of zero is treated as unset and becomes 300 before the clamp below.
		If Me.MapHeight = 0 Then Me.MapHeight = 300

		If Me.ShowMap AndAlso (Me.Latitude <> Decimal.Zero OrElse Me.Longitude <> Decimal.Zero) Then
			' Height is clamped to 0..450, so a negative value ends at 0 and no image is written.
			Me.MapHeight = Math.Max(0, Math.Min(450, Me.MapHeight))

			If Me.MapHeight > 0 Then
				' Width is twice the height, capped at 650: height 300 gives 600 x 300, and height
				' 400 gives 650 x 400.
				Dim imageWidth As Integer = Math.Min(650, 2 * Me.MapHeight)

				writer.AddStyleAttribute("max-height", String.Format("{0}px", Me.MapHeight))
				' Invariant formatting keeps a dot in the coordinates whatever the server culture,
				' and the point parameter takes longitude before latitude.
				writer.AddAttribute("src", FormattableString.Invariant($"https://static-maps.yandex.ru/1.x/?lang=en-US&z=15&l=map&size={imageWidth},{Me.MapHeight}&pt={Me.Longitude},{Me.Latitude},vkgrm"))

				writer.RenderBeginTag("img")
				writer.RenderEndTag()
			End If
		End If
	End Sub

#End Region

#Region "Alvitix"

	Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
		' Without a MapField whose ID matches this control, the current settings are left
		' untouched.
		Dim mapField As MapField = FindFormField(Of MapField)(Me.ID, fields)
		If mapField Is Nothing Then Exit Sub

		Me.Title = mapField.Title
		Me.MapHeight = mapField.Height
		' Zero is passed as GetValue's default, and zero on both axes suppresses the image.
		Me.Latitude = mapField.GetValue(mapField.Latitude, Decimal.Zero)
		Me.Longitude = mapField.GetValue(mapField.Longitude, Decimal.Zero)
		Me.LocationName = mapField.LocationName
		Me.LocationDescription = mapField.LocationDescription

		Me.IsReadOnly = mapField.IsReadOnly
		Me.IsRequired = mapField.IsRequired
	End Sub

#End Region

End Class
