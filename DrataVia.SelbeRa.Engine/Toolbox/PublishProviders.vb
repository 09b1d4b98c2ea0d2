Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports DrataVia.SelbeRa.Structs

Namespace Global.DrataVia.SelbeRa.Toolbox

    ''' <summary>
    ''' The form publish providers (FormPublishProvider exports) found in the folder of the assembly
    ''' that defines FormPublishProvider; composed once, when the class is first used.
    ''' </summary>
    Public NotInheritable Class PublishProviders

        <ImportMany()>
        Public Property Providers As FormPublishProvider()

        Private Shared ReadOnly allProviders As New PublishProviders

        Private Sub New()
            Dim dirName As String = IO.Path.GetDirectoryName(New Uri(GetType(FormPublishProvider).Assembly.EscapedCodeBase).LocalPath)
            Dim container As New CompositionContainer(DrataVia.Library.MEFHelper.BinCatalog(dirName))
            container.ComposeParts(Me)
        End Sub

        ''' <summary>
        ''' The providers, or Nothing when there is none.
        ''' </summary>
        Public Shared Function GetProviders() As FormPublishProvider()
            If allProviders.Providers IsNot Nothing AndAlso allProviders.Providers.Any() Then Return allProviders.Providers
            Return Nothing
        End Function

    End Class

End Namespace
