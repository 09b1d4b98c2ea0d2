' Finds the icon generator for a module guid. InheritedExport exports each subclass, and the
' shared controller collects them into IconServices when first created. GetIconService searches
' that collection, and the id overload of GenerateIcon loads the node and passes it to the
' subclass's overload.
Imports System.ComponentModel.Composition
Imports System.Drawing
Imports DrataVia.WFWorkflow.Objects

<InheritedExport()>
Friend MustInherit Class ModuleIconService

    MustOverride ReadOnly Property ModuleGuid As String

    MustOverride Function GenerateIcon(node As Objects.Node) As Image

    Private Class ModuleIconServiceController
        Private _IconServices As IEnumerable(Of ModuleIconService)
        <ImportMany>
        Public Property IconServices As IEnumerable(Of ModuleIconService)
            Get
                Return _IconServices
            End Get
            Set(value As IEnumerable(Of ModuleIconService))
                _IconServices = value
            End Set
        End Property

        Public Sub New()
            Try
                ' Any exception here is swallowed, which can leave IconServices as Nothing, so
                ' every GetIconService call would return Nothing.
                If IconServices Is Nothing Then Library.MEFHelper.ComposeParts(Me)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private Shared Controller As New ModuleIconServiceController

    Public Function GenerateIcon(id As Integer) As Image
        Return GenerateIcon(Domain.Node.GetInfo(id))
    End Function

    Public Shared Function GetIconService(moduleGuid As String) As ModuleIconService
        Dim mtgInfo As ModuleIconService = Nothing
        If Not String.IsNullOrWhiteSpace(moduleGuid) AndAlso Not Controller Is Nothing AndAlso Not Controller.IconServices Is Nothing Then
            ' Guids are compared ignoring case, and the first matching service wins if several
            ' share a guid.
            mtgInfo = Controller.IconServices.
                Where(Function(c) moduleGuid.Equals(c.ModuleGuid, StringComparison.InvariantCultureIgnoreCase)).
                Select(Function(c) c).
                FirstOrDefault
        End If
        Return mtgInfo
    End Function
End Class
