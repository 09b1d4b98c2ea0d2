' Wraps the shared UserAvatar control as a configurable module. Metadata offers a link, a display
' mode list and a placeholder flag. OnInit reads those values through private properties, builds a
' UserAvatar child and adds it to this control. ShowCurrentUser always returns True, so the avatar
' shows the current user and the UserId value is never applied.
Imports DrataVia.ValdaRex.BaseModules.ValueObjects.Modules
Imports DrataVia.ValdaRex.Controls.UserAvatar

Public Class UserAvatar
	Inherits BaseModulesFactory

#Region "Methods"

	Public Overrides Function LicenseOK() As Boolean
		Return True
	End Function

#End Region

	Public Overrides ReadOnly Property ModuleGUID As String
		Get
			Return "5B5E4308-19B6-4485-8AA8-625FCA0309C6"
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleName As String
		Get
			Return "useravatar"
		End Get
	End Property

	Public Overrides ReadOnly Property Interactive As Boolean
		Get
			Return True
		End Get
	End Property

	Private Const linkurlkey As String = "linkurl"
	''' <summary>
	''' The mode list values are the UserAvatarMode enum values, which Mode later converts back from
	''' the stored string.
	''' </summary>
	Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
		Get
			Dim res As New List(Of ValdaRex.ValueObjects.Modules.Metadata) From
				{
					New ValdaRex.ValueObjects.Modules.Metadata() With
						{
						.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Link,
						.PropertyName = linkurlkey,
						.PropertyTitle = "link"
					   }
				}

			' mode metadata
			Dim lst As List(Of System.Web.UI.WebControls.ListItem) = New List(Of Web.UI.WebControls.ListItem)
			lst.Add(New System.Web.UI.WebControls.ListItem(BaseModules.Management.MngGlossary.GetText("avatarimageandname"), UserAvatarMode.ImageAndName))
			lst.Add(New System.Web.UI.WebControls.ListItem(BaseModules.Management.MngGlossary.GetText("avatarimageonly"), UserAvatarMode.ImageOnly))
			lst.Add(New System.Web.UI.WebControls.ListItem(BaseModules.Management.MngGlossary.GetText("avatarnameonly"), UserAvatarMode.NameOnly))
			res.Add(New ValdaRex.ValueObjects.Modules.Metadata() With
				{
					.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.List,
					.PropertyName = modekey,
					.PropertyTitle = "avatarmode",
					.ListItems = lst
				}
				   )

			' placeholder metadata
			res.Add(New ValdaRex.ValueObjects.Modules.Metadata() With
				{
					.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean,
					.PropertyName = placeholderkey,
					.PropertyTitle = "avatarplaceholder"
				}
				   )

			Return res
		End Get
	End Property

	Private ReadOnly Property LinkUrl As String
		Get
			' A metadata value that is not a string yields Nothing.
			Return TryCast(GetMetaValue(linkurlkey), String)
		End Get
	End Property

	Private Const modekey As String = "avatarmode"
	''' <summary>
	''' The default is ImageAndName. It is kept when the stored value is blank, is not a string, or
	''' fails the integer conversion, because that exception is swallowed.
	''' </summary>
	Private ReadOnly Property Mode As ValdaRex.Controls.UserAvatar.UserAvatarMode
		Get
			Dim res As ValdaRex.Controls.UserAvatar.UserAvatarMode = ValdaRex.Controls.UserAvatar.UserAvatarMode.ImageAndName

			Try
				Dim tmp As String = TryCast(GetMetaValue(modekey), String)
				If Not String.IsNullOrWhiteSpace(tmp) Then
					res = CInt(tmp)
				End If
			Catch ex As Exception

			End Try

			Return res
		End Get
	End Property

	Private Const placeholderkey As String = "avatarplaceholder"
	''' <summary>
	''' Any conversion failure, such as a missing or non-boolean value, leaves the result False.
	''' </summary>
	Private ReadOnly Property AlwaysShowPhoto As Boolean
		Get
			Dim res As Boolean = False

			Try
				res = CBool(GetMetaValue(placeholderkey))
			Catch ex As Exception

			End Try

			Return res
		End Get
	End Property

	Private ReadOnly Property ShowCurrentUser As Boolean
		Get
			Return True
		End Get
	End Property

	Private ReadOnly Property UserId As Integer
		Get
			Return 0
		End Get
	End Property

	''' <summary>
	''' The base OnInit runs first, and the avatar is then added during Init, so it exists before
	''' Load.
	''' </summary>
	Protected Overrides Sub OnInit(e As EventArgs)
		MyBase.OnInit(e)


		Dim ua As New ValdaRex.Controls.UserAvatar With
			{
			.ShowCurrentUser = Me.ShowCurrentUser,
			.LinkUrl = Me.LinkUrl,
			.Mode = Me.Mode,
			.AlwaysShowPhoto = Me.AlwaysShowPhoto
		}

		' UserId is assigned only when not showing the current user. With ShowCurrentUser
		' returning True, this branch is not taken.
		If Not Me.ShowCurrentUser Then
			ua.UserId = Me.UserId
		End If

		Me.Controls.Add(ua)

	End Sub

End Class
