' Builds a Telerik image gallery slideshow from the gallery chosen in module metadata, showing
' images as pictures and videos through a media player template. MetadataCollection offers slide
' duration, size, an images-only flag and a list of the current area's galleries. Page_Init calls
' LoadSlideShow once per ViewState lifetime, or again on refresh. LoadSlideShow sizes and
' localizes the control and hands the gallery items to BindSlideShow. BindSlideShow adds items by
' file extension and sets up video items with ImageGalleryContentTemplate.
Imports System.Web.UI
Imports DrataVia.Library.Settings
Imports DrataVia.ValdaRex.Management
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.IO

Partial Public Class SlideShow
	Inherits BaseModulesFactory

	Public Overrides ReadOnly Property ModuleGUID() As String
		Get
			Return "01AE28B6-FB4D-4888-AAD0-CF4BE25EEB48"
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleName() As String
		Get
			Return "slideshow"
		End Get
	End Property

	Public Overrides ReadOnly Property Interactive() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' A width and height of 0 act as "use defaults", which LoadSlideShow turns into 800x600.
	''' </summary>
	Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
		Get
			Dim MetadataList As New System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)

			AddMetaData(MetadataList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Number, "slideduration", 5)
			AddMetaData(MetadataList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Number, "width", 0)
			AddMetaData(MetadataList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Number, "height", 0)

			AddMetaData(MetadataList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "imagesonly", True)

			Dim mt As New DrataVia.ValdaRex.ValueObjects.Modules.Metadata
			mt.DefaultValue = 0
			mt.InputType = DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.List
			mt.PropertyName = "gallery"
			mt.PropertyTitle = "gallery"
			mt.Validation = ""
			mt.ListItems = New System.Collections.Generic.List(Of System.Web.UI.WebControls.ListItem)
			' Only galleries of the current page's area are offered.
			Dim Galleries As System.Collections.Generic.IEnumerable(Of BaseModules.ValueObjects.Gallery) = BaseModules.Management.Gallery.ListAll(Settings.Request.CurrentPage.Area.Id)
			If (Not Galleries Is Nothing AndAlso Galleries.Count > 0) Then
				For Each gallery As BaseModules.ValueObjects.Gallery In Galleries
					mt.ListItems.Add(New System.Web.UI.WebControls.ListItem(gallery.Description, gallery.Id))
				Next
			Else
				' With no galleries, the single entry has value 0, which LoadSlideShow treats as
				' no gallery selected.
				mt.ListItems.Add(New System.Web.UI.WebControls.ListItem(BaseModules.Management.MngGlossary.GetText("nogalleries"), 0))
			End If

			MetadataList.Add(mt)

			Return MetadataList
		End Get
	End Property

#Region "Private Properties for local management"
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

	Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		If Not Initialized OrElse DrataVia.ValdaRex.Management.Settings.Request.NeedsRefresh Then
			LoadSlideShow()
			Initialized = True
		End If
	End Sub

#Region "Private methods"
	Private Sub LoadSlideShow()
		' The control stays hidden unless the chosen gallery has at least one item.
		sldShow.Visible = False
		Dim galleryId As Integer = 0
		' A blank gallery value means 0. A non-numeric value makes the CType conversion throw.
		If Not String.IsNullOrWhiteSpace(GetMetaValue("gallery")) Then
			galleryId = CType(GetMetaValue("gallery"), Integer)
		End If
		If galleryId <> 0 Then
			Dim gi As Gallery = BaseModules.Management.Gallery.GetInfo(galleryId, True)

			If Not gi Is Nothing AndAlso Not gi.Items Is Nothing AndAlso gi.Items.Count <> 0 Then
				' Thumbnail size comes from application settings, defaulting to 60 px. The
				' thumbnail strip is as tall as one thumbnail.
				Dim thumbsHeight As Integer = GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsHeight", 60)
				Dim thumbsWidth As Integer = GetSetting(Of Integer)("ValdaRex.Gallery.ThumbsWidth", 60)

				sldShow.ThumbnailsAreaSettings.Height = System.Web.UI.WebControls.Unit.Pixel(thumbsHeight)
				sldShow.ThumbnailsAreaSettings.ThumbnailHeight = System.Web.UI.WebControls.Unit.Pixel(thumbsHeight)
				sldShow.ThumbnailsAreaSettings.ThumbnailWidth = System.Web.UI.WebControls.Unit.Pixel(thumbsWidth)
				sldShow.ImageAreaSettings.ResizeMode = Telerik.Web.UI.ImageGalleryResizeMode.Stretch

				Dim height As Integer = GetMetaValue("height")
				Dim width As Integer = GetMetaValue("width")

				' Values under the minimum fall back to the defaults. For example, height 50
				' becomes 600, while width 1024 is kept.
				If height = 0 OrElse height < 100 Then height = 600
				If width = 0 OrElse width < 200 Then width = 800

				sldShow.Width = System.Web.UI.WebControls.Unit.Pixel(width)
				sldShow.Height = System.Web.UI.WebControls.Unit.Pixel(height)
				sldShow.Visible = True

				BindSlideShow(gi.Items, BaseModules.Management.Gallery.GetPath(gi))

				' Internazionalizzazione controlli 
				sldShow.ToolbarSettings.EnterFullScreenButtonText = BaseModules.Management.MngGlossary.GetText("fullscreen")
				sldShow.ToolbarSettings.ExitFullScreenButtonText = BaseModules.Management.MngGlossary.GetText("extfullscreen")
				sldShow.ToolbarSettings.HideThumbnailsButtonText = BaseModules.Management.MngGlossary.GetText("hidethumbs")
				sldShow.ToolbarSettings.ItemsCounterFormat = BaseModules.Management.MngGlossary.GetText("imgcount")
				sldShow.ToolbarSettings.PauseButtonText = BaseModules.Management.MngGlossary.GetText("pause")
				sldShow.ToolbarSettings.PlayButtonText = BaseModules.Management.MngGlossary.GetText("startslide")
				sldShow.ToolbarSettings.ShowThumbnailsButtonText = BaseModules.Management.MngGlossary.GetText("showthumbs")

				' With imagesonly set to True, the description box is hidden.
				sldShow.ImageAreaSettings.ShowDescriptionBox = Not CBool(GetMetaValue("imagesonly"))

				' Metadata holds seconds and the control expects milliseconds, so the default 5
				' becomes 5000.
				sldShow.ClientSettings.AnimationSettings.SlideshowSlideDuration = GetMetaValue("slideduration") * 1000

			End If
		End If
	End Sub

	Private Sub BindSlideShow(galleryInfo As System.Collections.Generic.IEnumerable(Of GalleryItem), galleryPath As String)


		' Bind data

		Dim itemFileExtension As String

		' Items are added in ascending Order. Files whose extension is neither an image nor a
		' listed video type are skipped.
		For Each item As GalleryItem In (From p As GalleryItem In galleryInfo Order By p.Order)

			' The extension is lower-cased, so "PHOTO.JPG" matches ".jpg".
			itemFileExtension = Path.GetExtension(item.FileName).ToLower()

			If itemFileExtension.Equals(".gif") OrElse itemFileExtension.Equals(".jpg") _
			OrElse itemFileExtension.Equals(".jpeg") OrElse itemFileExtension.Equals(".png") Then

				'File è immagine
				Dim imgItem As New ImageGalleryItem()
				imgItem.Description = item.Description
				imgItem.Title = item.Title
				If Not String.IsNullOrWhiteSpace(item.FileName) Then
					' Thumbnails are expected in a "thumbs/" subfolder under the gallery path,
					' with the same file name.
					imgItem.ImageUrl = galleryPath & item.FileName
					imgItem.ThumbnailUrl = galleryPath & "thumbs/" & item.FileName
				End If
				sldShow.Items.Add(imgItem)

			ElseIf itemFileExtension.Equals(".mp4") OrElse itemFileExtension.Equals(".wmv") _
				OrElse itemFileExtension.Equals(".mpeg") OrElse itemFileExtension.Equals(".avi") _
				OrElse itemFileExtension.Equals(".mpg") Then

				'File è video
				Dim itemVideo As New ImageGalleryTemplateItem()


				' The video thumbnail is the part of the name before the first dot plus ".png".
				' For example, "clip.v2.mp4" maps to "thumbs/clip.png".
				itemVideo.ThumbnailUrl = galleryPath & "thumbs/" & item.FileName.ToString.Split(".")(0) & ".png"

				Dim VideoInstance As New ImageGalleryContentTemplate()

				VideoInstance.VideoURL = galleryPath & item.FileName
				VideoInstance.Title = item.Title
				VideoInstance.Description = item.Description
				VideoInstance.ID = item.Id
				' The raw metadata size is passed on, and the template applies its own minimums.
				VideoInstance.WidthPlayer = GetMetaValue("width")
				VideoInstance.HeightPlayer = GetMetaValue("height")

				itemVideo.ContentTemplate = VideoInstance

				sldShow.Items.Add(itemVideo)

			End If
		Next
	End Sub


	''' <summary>
	''' Holds a description, a title and image and thumbnail URLs built the same way as image items.
	''' With a blank file name, both URLs stay Nothing.
	''' </summary>
	Public Class GalleryFormattedItem
		Public Property Description As String
		Public Property ImageURL As String
		Public Property ThumbnailURL As String
		Public Property Title As String

		Public Sub New(descr As String, filename As String, imgtitle As String, galleryPath As String)
			Description = descr

			If Not String.IsNullOrWhiteSpace(filename) Then
				ImageURL = galleryPath & filename
				ThumbnailURL = galleryPath & "thumbs/" & filename
			End If

			Title = imgtitle
		End Sub

	End Class

	''' <summary>
	''' Template for video items. When the gallery instantiates it, a lightweight RadMediaPlayer
	''' configured from these properties is placed into the container.
	''' </summary>
	Public Class ImageGalleryContentTemplate
		Implements ITemplate
		Public Property Description As String
		Public Property VideoURL As String
		Public Property Title As String
		Public Property ID As String
		Public Property WidthPlayer As Integer
		Public Property HeightPlayer As Integer

		Private Sub InstantiateIn(container As Control) Implements ITemplate.InstantiateIn
			Dim radVideoPlayer As New RadMediaPlayer()

			radVideoPlayer.Source = VideoURL
			radVideoPlayer.Title = Title
			radVideoPlayer.ToolTip = Description
			radVideoPlayer.ID = ID
			radVideoPlayer.RenderMode = Telerik.Web.UI.RenderMode.Lightweight

			' The HD and subtitles toolbar buttons are hidden with inline styles.
			radVideoPlayer.ToolBar.HDButton.Style.Add("display", "none")
			radVideoPlayer.ToolBar.SubtitlesButton.Style.Add("display", "none")

			' These lines apply the same minimums as LoadSlideShow and write the result back to
			' the properties. The player is then 5 px narrower and 103 px shorter than the slide
			' area, so 800x600 gives 795x497.
			If HeightPlayer = 0 OrElse HeightPlayer < 100 Then HeightPlayer = 600
			If WidthPlayer = 0 OrElse WidthPlayer < 200 Then WidthPlayer = 800

			radVideoPlayer.Width = System.Web.UI.WebControls.Unit.Pixel(WidthPlayer - 5)
			radVideoPlayer.Height = System.Web.UI.WebControls.Unit.Pixel(HeightPlayer - 103)

			container.Controls.Add(radVideoPlayer)
		End Sub
	End Class
#End Region
End Class
