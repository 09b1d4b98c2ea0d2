' Turns a workflow process's GPS view into a stream, either serialized XML or a PNG drawn from
' SVG, by handing the work to provider subclasses. The shared constructor fills the provider list
' once from MEFHelper.List. GenerateGPS resolves the stored view for a GPSInfo and passes both to
' the provider whose Identifier matches the view's ProviderIdentifier. PreviewGPS does the same
' with an unsaved view built from a given configuration string. Subclasses build their output with
' ToStream or ToImage and may supply a GPSConfigurator control for editing that configuration.
Imports System.ComponentModel.Composition
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.UI
Imports System.Xml
Imports System.Xml.Linq
Imports Svg
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' InheritedExport makes each concrete subclass a MEF export of GPSViewProvider without its own
''' attribute.
''' </summary>
<InheritedExport()>
Public MustInherit Class GPSViewProvider
	Private Shared _Providers As IEnumerable(Of GPSViewProvider)

	Public MustOverride ReadOnly Property Name() As String
	Public MustOverride ReadOnly Property Identifier() As String
	Public MustOverride Function Generate(info As GPS.GPSInfo, view As Objects.ProcessGPSView) As Stream

	Public Shared ReadOnly Property Providers() As IEnumerable(Of GPSViewProvider)
		Get
			Return _Providers
		End Get
	End Property

	Public Shared Function List(processid As Integer) As IEnumerable(Of GPSViewProvider)
		' Keeps providers whose CheckAvailability passes; with the base implementation every
		' provider is kept.
		Return Providers.Where(Function(p) p.CheckAvailability(processid))
	End Function

	Shared Sub New()
		_Providers = MEFHelper.List(Of GPSViewProvider)(True)
	End Sub

	Public Shared Function GenerateGPS(info As GPS.GPSInfo) As Stream
		If info IsNot Nothing AndAlso Providers IsNot Nothing AndAlso Providers.Any() Then
			' With no view chosen, the negated process id becomes the view id, e.g. ProcessoId 12
			' gives ViewId -12; this also changes the caller's info object.
			If info.ViewId = 0 Then
				Dim process = DrataVia.WFWorkflow.Domain.ItemProcess.GetInfo(info.ItemProcessId)
				If process IsNot Nothing Then
					info.ViewId = -process.ProcessoId
				End If
			End If
			Dim view = DrataVia.WFWorkflow.Domain.ProcessGPSView.Read(info.ViewId)
			If view IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(view.ProviderIdentifier) Then
				Dim provider = GetProvider(view.ProviderIdentifier)
				If provider IsNot Nothing Then
					Return provider.Generate(info, view)
				End If
			End If
		End If

		' Reached when info is Nothing, no providers were loaded, the view is missing or has a
		' blank identifier, or no provider matches.
		Return Nothing
	End Function

	Friend Shared Function PreviewGPS(processid As Integer, providerIdentifier As String, config As String, Optional mode As GPS.ViewRenderMode = GPS.ViewRenderMode.SVG) As GPS.GPSPreview
		Dim view As New Objects.ProcessGPSView() With {.Configuration = config, .ProviderIdentifier = providerIdentifier, .ProcessId = processid}
		Dim provider = GetProvider(view.ProviderIdentifier)
		If provider IsNot Nothing Then
			Dim info = New GPS.GPSInfo() With {.RenderMode = mode}
			Return New GPS.GPSPreview() With {.info = info, .GPS = provider.Generate(info, view)}
		End If
		Return Nothing
	End Function

	Public Shared Function GetProvider(identifier As String) As GPSViewProvider
		' Matches case-insensitively and takes the first hit; identifier must not be Nothing,
		' since Equals is called on it.
		Dim provider = Providers.Where(Function(p) identifier.Equals(p.Identifier, StringComparison.OrdinalIgnoreCase))
		Return provider.Select(Function(p) p).FirstOrDefault()
	End Function

	Protected Shared Function ToStream(e As XElement) As Stream
		If e IsNot Nothing Then
			Dim output As New MemoryStream()
			e.Save(output, SaveOptions.DisableFormatting)
			' Rewinds so the caller reads from the start.
			output.Position = 0
			Return output
		End If
		Return Nothing
	End Function
	Protected Shared Function ToImage(svgElement As XElement) As Stream
		Dim output As Stream = Nothing
		' If opening or drawing the SVG throws, the exception is swallowed and Nothing is
		' returned.
		Try
			Using bitmap = SvgDocument.Open(ToXmlDocument(svgElement)).Draw()
				output = New MemoryStream()
				bitmap.Save(output, ImageFormat.Png)
				output.Position = 0
			End Using
		Catch ex As Exception
		End Try
		Return output
	End Function

	Private Shared Function ToXmlDocument(original As XElement) As XmlDocument
		Dim xmlDocument = New XmlDocument()
		Using xmlReader = original.CreateReader
			xmlDocument.Load(xmlReader)
		End Using
		Return xmlDocument
	End Function

	Protected Overridable Function CheckAvailability(processid As Integer) As Boolean
		Return True
	End Function

	Public Overridable Function CreateConfigurator() As GPSConfigurator
		Return Nothing
	End Function

End Class
''' <summary>
''' Web user control for a provider's settings: LoadConfig fills it from a configuration string, and
''' ReadConfig returns the edited string.
''' </summary>
Public MustInherit Class GPSConfigurator
	Inherits UserControl
	Public MustOverride Sub LoadConfig(viewid As Integer, processId As Integer, config As String, providerIdentifier As String)
	Public MustOverride Function ReadConfig() As String
	Public MustOverride ReadOnly Property IsValid() As Boolean

End Class
