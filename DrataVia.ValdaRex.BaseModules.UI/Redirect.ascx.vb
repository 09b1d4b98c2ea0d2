' Sends the browser to a link configured in the "urlto" metadata when the page is viewed, and only
' displays that link in edit mode. The target first goes through context placeholder replacement
' and a special login-page token. A "WPCTXTMOVED" context entry is saved just before redirecting,
' and its presence makes Page_Load skip all work. Edit and properties actions hide the control's
' grandparent container.
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management

Partial Public Class Redirect
	Inherits BaseModulesFactory

	Public Overrides ReadOnly Property Interactive() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleGUID() As String
		Get
			Return "3AA82997-9C08-4084-B2EC-BCA54CF10E60"
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleName() As String
		Get
			Return "redirect"
		End Get
	End Property

	Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
		Get
			Dim MetadataList As New System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
			AddMetaData(MetadataList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Link, "urlto", "")
			Return MetadataList
		End Get
	End Property

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		If DrataVia.Library.ContextManagement.ContextManager.GetFromContext("WPCTXTMOVED") Is Nothing Then

			Dim WebPageToMove As String = GetMetaValue("urlto")
			Dim WebPageToMoveContext As String = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(WebPageToMove)
			' If placeholder replacement yields nothing, the raw metadata value is kept.
			If String.IsNullOrEmpty(WebPageToMoveContext) = False Then
				WebPageToMove = WebPageToMoveContext
			End If

			' The token is matched case-insensitively. The current query is URL-encoded onto
			' ReturnURL, so "?id=5" is appended as "%3fid%3d5".
			If WebPageToMove.ToLower() = "%%loginpage%%" Then
				WebPageToMove = String.Format("{0}Login.aspx?ReturnURL={1}", DrataVia.ValdaRex.Management.Settings.Request.SiteURL, DrataVia.ValdaRex.Management.Settings.Request.ReturnURL & Server.UrlEncode(Request.Url.Query))
			End If

			' Targets such as "Default.aspx?p=3" become "/Default.aspx?p=3", which resolves from
			' the site root.
			If WebPageToMove.ToLower().StartsWith("default") Then
				WebPageToMove = "/" & WebPageToMove
			End If

			If DrataVia.ValdaRex.Management.Settings.Request.IsEditMode = True Then
				lblURL.Text = WebPageToMove
			Else
				If DrataVia.ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.View OrElse _
				  DrataVia.ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.PrintPreview Then
					If Not String.IsNullOrWhiteSpace(WebPageToMove) Then
						DrataVia.Library.ContextManagement.ContextManager.SaveToContext("WPCTXTMOVED", True)
						' False lets the response continue instead of ending it. The Return stops
						' the rest of this handler.
						Response.Redirect(WebPageToMove, False)
						Return
					End If
				End If
				If DrataVia.ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.Edit Or _
				  DrataVia.ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.Properties Then
					' This requires the control to sit at least two levels deep in the control
					' tree.
					Parent.Parent.Visible = False
				End If
			End If
		End If
	End Sub
End Class
