' Renders a stored popup either as a text summary in edit mode or as a client script that opens
' the popup's URL in a new browser window, and handles the content lifecycle calls for delete and
' duplicate. Page_Load looks up the popup record by this control's ID and builds its output only
' on the first load or when the request asks for a refresh. A ViewState flag remembers whether
' output was built. Duplication reads both the base and the target records, then either creates
' the target from a copy of the base or overwrites the existing target.
Imports System.Web.UI
Imports DrataVia.ValdaRex.Management

Partial Public Class Popup
	Inherits BaseModulesFactory

	Public Overrides ReadOnly Property ModuleGUID() As String
		Get
			Return "BBAE510E-6E3B-4df2-A81A-559275039C17"
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleName() As String
		Get
			Return "popup"
		End Get
	End Property

	Public Overrides ReadOnly Property ConfigPage() As String
		Get
			Return "popup.aspx"
		End Get
	End Property

	Public Overrides ReadOnly Property ConfigPageHeight() As Integer
		Get
			Return 640
		End Get
	End Property

	Public Overrides ReadOnly Property ConfigPageWidth() As Integer
		Get
			Return 480
		End Get
	End Property

#Region "Public Methods"
	''' <summary>
	''' Reports success whatever the delete call does, because its result is not inspected here.
	''' </summary>
	Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
		BaseModules.Management.Popup.Delete(ContentId)
		Return True
	End Function

	''' <summary>
	''' Copies the popup of BaseContentId onto NewContentId. A missing base counts as success. A
	''' missing target is created, and an existing target is updated in place.
	''' </summary>
	Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
		Dim BaseContentInfo As ValueObjects.Popup = BaseModules.Management.Popup.GetInfo(BaseContentId)
		Dim NewContentInfo As ValueObjects.Popup = BaseModules.Management.Popup.GetInfo(NewContentId)

		' The base content has no popup stored, so there is nothing to copy.
		If BaseContentInfo Is Nothing Then
			Return True
		End If

		If (NewContentInfo Is Nothing) Then
			NewContentInfo = New ValueObjects.Popup
			' ContentId is assigned after the clone, so the record ends up keyed to the new
			' content whatever the clone carried over from the base.
			Library.Objects.Clone(NewContentInfo, BaseContentInfo)
			NewContentInfo.ContentId = NewContentId
			' A Create result of 0 is treated as failure; any other value is treated as success.
			If BaseModules.Management.Popup.Create(NewContentInfo) = 0 Then
				Return False
			Else
				Return True
			End If
		Else
			Library.Objects.Clone(NewContentInfo, BaseContentInfo)
			NewContentInfo.ContentId = NewContentId
			Return BaseModules.Management.Popup.Update(NewContentInfo)
		End If
	End Function

	Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
		Return ""
	End Function

	Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
		Return Nothing
	End Function

	Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean

	End Function
#End Region

#Region "Private Properties for local management"
	''' <summary>
	''' A missing ViewState entry reads as False, so the first request always builds the popup
	''' output.
	''' </summary>
	Private Property Initialized() As Boolean
		Get
			If Me.ViewState("Initialized") Is Nothing Then
				Return False
			Else
				Return CType(Me.ViewState("Initialized"), Boolean)
			End If
		End Get
		Set(ByVal Value As Boolean)
			Me.ViewState.Add("Initialized", Value)
		End Set
	End Property
#End Region

#Region "Base Modules Events"

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		If (Not Initialized) Or DrataVia.ValdaRex.Management.Settings.Request.NeedsRefresh Then
			Dim PopUpInfo As ValueObjects.Popup = BaseModules.Management.Popup.GetInfo(Me.ID)
			' Output needs a record with a non-zero ContentId and a non-blank Url. Anything else
			' hides the whole control.
			If Not PopUpInfo Is Nothing AndAlso PopUpInfo.ContentId <> 0 AndAlso PopUpInfo.Url.Trim <> "" Then
				If Settings.Request.IsEditMode Then
					' Operating in EditMode

					phpopup.Controls.Add(New LiteralControl("PopUp : " & PopUpInfo.Url & "[" & PopUpInfo.Width & "," & PopUpInfo.Height & "]"))
				Else
					Dim PopUpCode As String
					PopUpCode = ""
					' Each date present wraps the script in a pair of HTML comment markers in
					' dd/MM/yyyy HH:mm:ss form. The matching closing markers are appended after
					' the script.
					If PopUpInfo.StartDate.HasValue Then
						PopUpCode &= "<!--STARTDATE DT=" & PopUpInfo.StartDate.Value.ToString("dd/MM/yyyy HH:mm:ss") & "-->"
					End If
					If PopUpInfo.EndDate.HasValue Then
						PopUpCode &= "<!--ENDDATE DT=" & PopUpInfo.EndDate.Value.ToString("dd/MM/yyyy HH:mm:ss") & "-->"
					End If

					PopUpCode &= vbCrLf & "<SCRIPT language = ""javascript"">" & vbCrLf

					' The window name is "POPUP" plus the control ID, so each control gets its own
					' window name. With ID "ctl5", Width 400 and Height 0, the features are
					' "scrollbars=NO,width=400".
					PopUpCode &= " onload=window.open(""" & PopUpInfo.Url & """,""POPUP" & Me.ID & """,""scrollbars=NO"
					If PopUpInfo.Width > 0 Then
						PopUpCode &= ",width=" & PopUpInfo.Width
					End If

					If PopUpInfo.Height > 0 Then
						PopUpCode &= ",height=" & PopUpInfo.Height
					End If
					PopUpCode &= """);"

					PopUpCode &= "</SCRIPT>"

					If PopUpInfo.StartDate.HasValue Then
						PopUpCode &= "<!--/STARTDATE-->"
					End If
					If PopUpInfo.EndDate.HasValue Then
						PopUpCode &= "<!--/ENDDATE-->"
					End If

					phpopup.Controls.Add(New LiteralControl(PopUpCode))
				End If
				' The flag is set only when output was built. A hidden control checks the record
				' again on the next load.
				Initialized = True
			Else
				Me.Visible = False
			End If
		End If
	End Sub

#End Region
End Class
