' Web control that renders a user's photo, name or both, either for a given user ID or for the
' current user, and optionally wraps them in a link. Its settings are saved in control state,
' registered in OnInit, so they survive postbacks even with view state off. TagKey picks the outer
' element, and the photo becomes either that element's src or a nested img, inlined as a base64
' data URI. OnPreRender hides the control when no user with a positive ID is found.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Objects.Interfaces
Imports System.ComponentModel
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.ValdaRex.Management.Settings
Imports System.Web.Hosting
Imports System.IO

<DefaultProperty("UserId")>
<ToolboxData("<{0}:UserAvatar runat='server' />")>
Public Class UserAvatar
	Inherits WebControl

	''' <summary>
	''' Bundles the base control state with the settings and must be serializable to persist in
	''' control state.
	''' </summary>
	<Serializable()>
	Private Class AvatarState
		Property State As Object
		Property UserId As Int32
		Property AlwaysShowPhoto As Boolean
		Property LinkUrl As String
		Property ShowCurrentUser As Boolean
	End Class

	Protected Overrides Function SaveControlState() As Object

		' Mode is not saved here, so it must be set again on each request.
		Return New AvatarState With {
			.State = MyBase.SaveControlState(),
			.UserId = UserId,
			.AlwaysShowPhoto = AlwaysShowPhoto,
			.LinkUrl = LinkUrl,
			.ShowCurrentUser = ShowCurrentUser
		}

	End Function

	Protected Overrides Sub LoadControlState(savedState As Object)

		Dim state As Object = savedState
		' State of any other type, including Nothing, is passed to the base unchanged.
		Dim avr As AvatarState = TryCast(savedState, AvatarState)
		If avr IsNot Nothing Then
			state = avr.State
			UserId = avr.UserId
			LinkUrl = avr.LinkUrl
			AlwaysShowPhoto = avr.AlwaysShowPhoto
			ShowCurrentUser = avr.ShowCurrentUser
		End If

		MyBase.LoadControlState(state)

	End Sub

	Protected Overrides Sub OnInit(e As EventArgs)

		Page.RegisterRequiresControlState(Me)
		MyBase.OnInit(e)

	End Sub

	Protected Overrides ReadOnly Property TagKey As System.Web.UI.HtmlTextWriterTag
		Get
			' With no link, ImageOnly renders a bare img and the other modes a span; with a link,
			' it is always an anchor.
			If String.IsNullOrWhiteSpace(LinkUrl) Then
				If Mode = UserAvatarMode.ImageOnly Then
					Return HtmlTextWriterTag.Img
				End If
				Return HtmlTextWriterTag.Span
			End If
			Return HtmlTextWriterTag.A
		End Get
	End Property

	Enum UserAvatarMode
		ImageAndName
		ImageOnly
		NameOnly
	End Enum

	<Bindable(True), Category("Appearance")>
	Property UserId As Int32

	<Bindable(True), Category("Appearance")>
	Property ShowCurrentUser As Boolean

	<Bindable(True), Category("Appearance")>
	Property AlwaysShowPhoto As Boolean

	<Bindable(True), Category("Appearance")>
	Property LinkUrl As String

	<Bindable(True), Category("Appearance")>
	Property Mode As UserAvatarMode

	Protected Overrides Sub AddAttributesToRender(writer As System.Web.UI.HtmlTextWriter)

		' Example: CssClass "small" gives "user small"; Trim drops the trailing space when
		' CssClass is empty.
		writer.AddAttribute("class", String.Format("user {0}", CssClass & String.Empty).Trim)
		If Not String.IsNullOrWhiteSpace(LinkUrl) Then
			writer.AddAttribute("href", LinkUrl)
		End If
		If TagKey = HtmlTextWriterTag.Img Then
			' For an img outer tag, src must be added as an attribute before the begin tag is
			' written.
			SetImageSrc(writer, GetUser)
		End If
		MyBase.AddAttributesToRender(writer)
	End Sub

	Private Function GetUser() As IUserInfo

		' ShowCurrentUser takes precedence over UserId.
		Return If(ShowCurrentUser, UserInfoManager.CurrentUser, UserInfoManager.GetUser(UserId))

	End Function

	Protected Overrides Sub OnPreRender(e As EventArgs)

		Dim u = GetUser()
		' A missing user or an ID below 1 hides the whole control.
		If u Is Nothing OrElse u.Id < 1 Then
			Visible = False
		End If
		MyBase.OnPreRender(e)

	End Sub

	Private Sub SetImageSrc(writer As HtmlTextWriter, usr As IUserInfo)

		If usr Is Nothing Then
			Return
		End If

		' Example: user 42 with Image1 "me.jpg" resolves to the users path followed by
		' "42/me.jpg".
		Dim photoPhysicalPath As String = AppSettings.Paths.Users & usr.Id & "/" & usr.Image1
		Dim photoExists As Boolean = Not String.IsNullOrWhiteSpace(usr.Image1) AndAlso File.Exists(HostingEnvironment.MapPath(photoPhysicalPath))

		' NameOnly never shows an image; AlwaysShowPhoto renders an img even without a file, just
		' without a src.
		If Mode = UserAvatarMode.NameOnly OrElse Not (photoExists OrElse AlwaysShowPhoto) Then
			Return
		End If

		If photoExists Then
			writer.AddAttribute("src", String.Format("data:image/png;base64,{0}", Convert.ToBase64String(File.ReadAllBytes(HostingEnvironment.MapPath(photoPhysicalPath)))))
		End If

		' When the outer tag is a span or an anchor, the pending src attribute goes onto this
		' nested img.
		If Not TagKey = HtmlTextWriterTag.Img Then
			writer.RenderBeginTag("img")
			writer.RenderEndTag()
		End If

	End Sub

	Protected Overrides Sub RenderContents(writer As HtmlTextWriter)

		' An img outer tag has no children, since its photo is already in its attributes;
		' otherwise the name follows the image except in ImageOnly mode.
		If TagKey <> HtmlTextWriterTag.Img Then

			Dim usr = GetUser()
			If usr IsNot Nothing Then
				SetImageSrc(writer, usr)
				If Mode <> UserAvatarMode.ImageOnly Then
					writer.WriteEncodedText(usr.FullName)
				End If
			End If

		End If
		MyBase.RenderContents(writer)

	End Sub

End Class
