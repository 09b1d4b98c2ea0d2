' Routes attachment requests to a provider chosen by name. The module holds one
' LorvavexAttachmentServiceInternal, whose constructor loads the LorvavexAttachmentProviderBase
' implementations through MEFHelper. Each public function resolves a provider with GetProvider and
' then delegates to it.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects.ViewModels

Public Module LorvavexAttachmentService

    Public ReadOnly Property providers As New LorvavexAttachmentServiceInternal

    Public Function GetProvider(providerName As String) As LorvavexAttachmentProviderBase

        ' This fails when loading found no providers, including when the constructor's load threw
        ' and left the list Nothing.
        If providers Is Nothing OrElse providers.AttachmentProviders Is Nothing OrElse providers.AttachmentProviders.Count = 0 Then
            Throw New Exception("No attachment import providers found!")
        End If
        ' Matching ignores case and skips disabled providers. If several providers share an
        ' identifier, the first enabled one wins.
        Dim provider As LorvavexAttachmentProviderBase = providers.AttachmentProviders.Where(Function(p) p.Enabled AndAlso p.Identifier.Equals(providerName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
        If provider Is Nothing Then
            Throw New Exception($"The attachment import provider {providerName} was not found!")
        End If

        Return provider
    End Function


    ''' <summary>
    ''' Any failure in GetProvider, whether there are no providers at all or no enabled match,
    ''' yields False.
    ''' </summary>
    Public Function ContainsProvider(providerName As String) As Boolean
        Try
            Dim provider As LorvavexAttachmentProviderBase = GetProvider(providerName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function AddAttachment(providerName As String, itemId As Integer, processId As Integer, attAlias As String, content As IEnumerable(Of ParamDetail)) As Integer
        Return GetProvider(providerName).AddAttachment(itemId, processId, attAlias, content)
    End Function

    Public Function CanAddAttachment(providerName As String, itemId As Integer, processId As Integer, attAlias As String) As Boolean
        Return GetProvider(providerName).CanAddAttachment(itemId, processId, attAlias)
    End Function
End Module

Public Class LorvavexAttachmentServiceInternal
    <ImportMany>
    Public ReadOnly Property AttachmentProviders As IEnumerable(Of LorvavexAttachmentProviderBase)

    Public Sub New()
        Try
            ' Fills the list from MEFHelper while it is still Nothing. A load error is logged and
            ' leaves the list Nothing, which GetProvider then reports as an exception.
            Me.AttachmentProviders = If(Me.AttachmentProviders, Library.MEFHelper.List(Of LorvavexAttachmentProviderBase)(True))
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Attachment Providers", ex.ToString(), Monitoring.EventCodes.Error)
        End Try
    End Sub
End Class
