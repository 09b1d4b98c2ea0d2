' Applies the same discovery pattern to grid downloads. A nested controller, built once, composes
' every exported subclass found beside this assembly, and GetProvider or Current return the
' enabled one with the highest Priority, or Nothing. LorvavexGridDownloadArgs carries the module
' Guid, file name, in-memory stream and path that OnBeforeDownload receives.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Linq
Imports System.Web

<Serializable> 
<InheritedExport()> _
  Public MustInherit Class LorvavexGridDownloadProvider
	Private Class LorvavexGridDownloadProviderController
		Private Shared ReadOnly _lock As New Object()
		Private Shared _current As LorvavexGridDownloadProviderController
 	  <ImportMany()> Public Property Providers() As LorvavexGridDownloadProvider()

		Public Shared Function GetCurrent() As LorvavexGridDownloadProviderController
			SyncLock _lock
				If _current Is Nothing Then
					_current = New LorvavexGridDownloadProviderController()
				End If
			End SyncLock
			Return _current
		End Function

		Public ReadOnly Property Provider As LorvavexGridDownloadProvider
			Get
				If Providers IsNot Nothing AndAlso Providers.Length > 0 Then
					' Evaluated on each call, so a provider that switches Enabled off drops out at
					' once; with none enabled, FirstOrDefault gives Nothing.
					Return (From p In Providers Where p.Enabled Order By p.Priority Descending).FirstOrDefault()
				Else
					Return Nothing
				End If
			End Get
		End Property

		Private Sub New()
			Try
				' The folder comes from the assembly's code base URI, converted to a local path.
				' If that gives no existing directory, Providers stays Nothing and every lookup
				' returns Nothing.
				Dim path As String = System.IO.Path.GetDirectoryName(New Uri(GetType(LorvavexGridDownloadProvider).Assembly.EscapedCodeBase).LocalPath)
				If Not String.IsNullOrWhiteSpace(path) AndAlso Directory.Exists(path) Then
					Using catalog As New AggregateCatalog()
						catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(path))
						Using container As New CompositionContainer(catalog)
							container.ComposeParts(Me)
						End Using
					End Using
				End If
			Catch
				Providers = New LorvavexGridDownloadProvider() {}
			End Try
		End Sub
	End Class

	Public MustOverride Property Priority() As Integer
	Public MustOverride Function OnBeforeDownload(ByVal args As LorvavexGridDownloadArgs) As Boolean
	Public MustOverride Property Enabled() As Boolean

	Protected Sub New()
	End Sub

	Public Shared Function GetProvider() As LorvavexGridDownloadProvider
		Return LorvavexGridDownloadProviderController.GetCurrent().Provider
	End Function

	Public Shared ReadOnly Property Current() As LorvavexGridDownloadProvider
		Get
			Return GetProvider()
		End Get
	End Property
End Class

Public Class LorvavexGridDownloadArgs
    Property ModuleGuid As Guid
	Property FileName As String
	Property FileStream As MemoryStream
	Property FilePath As String
End Class
