' Base for modules that link to a target portal page hosting the module with the fixed key used
' below, and build encrypted filter URLs for that page. The target page comes from the
' "target_page" setting when that setting names an existing page. Otherwise it is the page of the
' first unconfigured instance of that module, and the resolved URL is cached per instance.
' MetadataCollection offers the same candidate pages as the choices for that setting.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex
Imports DrataVia.Library
#End Region

Public MustInherit Class PendenciesBase
	Inherits ModuleFactory

#Region "Public Properties"
	''' <summary>
	''' Returns Nothing, not an empty list, when no page hosts the module, so no setting is offered.
	''' </summary>
	Public Overrides ReadOnly Property MetadataCollection() As List(Of Metadata)
		Get
			Dim pagesCollection As List(Of Metadata) = Nothing
			Dim pages = ListPagesWithModule("17876C8B-9924-4DC0-A6CE-AF28AB250CFE")
			If pages IsNot Nothing AndAlso pages.Count > 0 Then
				pagesCollection = New List(Of Metadata)
				Dim pagesMeta As New Metadata
				pagesMeta.InputType = Metadata.InputTypes.ListOfValue
				pagesMeta.PropertyName = "target_page"
				pagesMeta.PropertyTitle = "wareapage"
				' Each choice shows the page title and stores the page Id as its value, and the
				' pages arrive sorted by title.
				pagesMeta.ListItems = (From p In pages Select New ListItem(p.Title, p.Id)).ToList
				pagesCollection.Add(pagesMeta)
			End If

			Return pagesCollection
		End Get
	End Property
#End Region

	Protected Function GetFilterUrl(ByVal t As Objects.Constantes.FilterType, Optional ByVal list As Objects.Constantes.ListType = Objects.Constantes.ListType.PROCESS, Optional ByVal id As Integer = 0) As String
		Dim u = String.Empty
		' An empty base URL means no target page was found, so callers get an empty string instead
		' of a partial link.
		If Not String.IsNullOrWhiteSpace(BaseModuleUrl) Then
			u = $"{BaseModuleUrl}?LISTTYPE={Encryption.EncNumber(list)}&FILTERTYPE={Encryption.EncNumber(t)}"
			' Ids of zero or less add no SLA filter, so the link covers every SLA.
			If id > 0 Then
				u += $"&FILTERSLA={Encryption.EncNumber(id)}"
			End If
		End If

		Return u
	End Function

	Private _BaseModuleUrl As String
	Private ReadOnly Property BaseModuleUrl As String
		Get
			' Resolved once per instance, and String.Empty marks a failed lookup so it is not
			' retried.
			If _BaseModuleUrl Is Nothing Then
				Dim pageId = GetTargetPageId()
				If pageId < 1 Then
					_BaseModuleUrl = String.Empty
				Else
					_BaseModuleUrl = Management.PortalPage.GetURL(pageId)
				End If
			End If

			Return _BaseModuleUrl
		End Get
	End Property

	Private Function GetTargetPageId() As Integer
		Dim targetPageId = ConfiguredTargetPage()
		' As a fallback, the first module instance whose metadata is missing or has no
		' configuration value decides the page.
		If targetPageId = 0 Then
			Dim contents = Management.Content.ListModules("17876C8B-9924-4DC0-A6CE-AF28AB250CFE", True)
			For Each c In contents
				Dim meta = Management.Content.GetMetaValues(c.Id)
				If meta Is Nothing OrElse String.IsNullOrEmpty(meta("configuration")) Then
					Return c.PageId
				End If
			Next
		End If

		Return targetPageId
	End Function

	Private Function ConfiguredTargetPage() As Integer
		Dim targetPageId = 0

		' Any failure, such as a non-numeric setting, yields 0 so the caller falls back to the
		' module search.
		Try
			Dim metaTargetPageId As Integer = CInt(MyBase.GetMetaValue("target_page"))
			If metaTargetPageId > 0 Then
				targetPageId = metaTargetPageId
			End If
			' A page Id that does not resolve to an existing page is treated as unset.
			Dim page = Management.PortalPage.GetInfo(targetPageId)
			If page Is Nothing OrElse page.Id < 1 Then
				targetPageId = 0
			End If
		Catch ex As Exception
			targetPageId = 0
		End Try

		Return targetPageId
	End Function

	Private Function ListPagesWithModule(ByVal key As String) As IEnumerable(Of PortalPage)
		Dim p As New List(Of PortalPage)

		If Not String.IsNullOrWhiteSpace(key) Then
			Dim contents = Management.Content.ListModules(key, True)
			For Each c In contents
				Dim m = Management.Content.GetMetaValues(c.Id)
				' Uses the same unconfigured-instance test as GetTargetPageId, so the offered
				' pages match the fallback candidates.
				If m Is Nothing OrElse String.IsNullOrEmpty(m("configuration")) Then
					Dim page = Management.PortalPage.GetInfo(c.PageId)
					If page IsNot Nothing AndAlso page.Id > 0 Then
						p.Add(page)
					End If
				End If
			Next
		End If

		Return p.OrderBy(Function(item) item.Title)
	End Function
End Class
