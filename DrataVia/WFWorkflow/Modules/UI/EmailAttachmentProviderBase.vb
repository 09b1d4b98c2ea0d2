Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting

Namespace WFWorkflow.Modules.UI
    ''' <summary>
    ''' Add-in that prepares the files attached by the e-mail step (Email1): each concrete subclass in
    ''' the bin folder is found without an Export attribute of its own. Without one, the files are
    ''' attached as they are.
    ''' </summary>
    <InheritedExport()>
    Public MustInherit Class EmailAttachmentProviderBase

        Private Class Controller
            Private Shared ReadOnly _current As New Lazy(Of Controller)(Function() New Controller())

            <ImportMany()> Public Property Providers As EmailAttachmentProviderBase()

            Public Shared ReadOnly Property Current As Controller
                Get
                    Return _current.Value
                End Get
            End Property

            Private Sub New()
                Try
                    Dim path As String = System.IO.Path.GetDirectoryName(New Uri(GetType(EmailAttachmentProviderBase).Assembly.EscapedCodeBase).LocalPath)
                    Using catalog As New AggregateCatalog()
                        catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(path))
                        Using container As New CompositionContainer(catalog)
                            container.ComposeParts(Me)
                        End Using
                    End Using
                Catch
                    Providers = New EmailAttachmentProviderBase() {}
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' The attachment to send for the file, or Nothing to attach the file as it is.
        ''' </summary>
        Public MustOverride Function ProcessAttachment(fileName As String, moduleGuid As String, atividadeId As Integer) As Net.Mail.Attachment

        ''' <summary>
        ''' The first add-in found, or Nothing.
        ''' </summary>
        Public Shared Function GetProvider() As EmailAttachmentProviderBase
            Return Controller.Current.Providers?.FirstOrDefault()
        End Function
    End Class
End Namespace
