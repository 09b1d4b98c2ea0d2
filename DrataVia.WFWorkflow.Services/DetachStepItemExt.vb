' Discovers AutoDetachedStepItem implementations through MEF and offers two ways to use them.
' RunExtensions hands a step item to each provider in turn, and GetProvider selects one by
' Identifier. One DetachStepItemExtInternal instance, created with the module, holds the provider
' list for all callers, so discovery runs once.
Imports DrataVia.WFWorkflow.Objects
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Services.Extensions


Public Module DetachStepItemExt


    Private _providers As New DetachStepItemExtInternal()

    Public ReadOnly Property providers() As DetachStepItemExtInternal
        Get
            Return _providers
        End Get
    End Property

    ''' <summary>
    '''   run all detach step item providers
    ''' </summary>
    ''' <param name = "stepItemInfo">Step item info</param>
    Public Sub RunExtensions(stepItemInfo As EtapaItem)
        ' A Nothing or empty provider list makes this do nothing. Providers run in enumeration
        ' order, and because no Try wraps the call, an exception from one stops the rest.
        If (providers IsNot Nothing) AndAlso (providers.AttachmentProviders IsNot Nothing) AndAlso (providers.AttachmentProviders.Count() <> 0) Then
            ''found provider
            For Each provider As AutoDetachedStepItem In providers.AttachmentProviders
                provider.DetachedStepItem(stepItemInfo)
            Next
        End If
    End Sub

    ''' <summary>
    '''   get a provider base on identifier
    ''' </summary>
    ''' <param name = "providerName">
    '''   provider name to get
    ''' </param>
    Public Function GetProvider(providerName As String) As AutoDetachedStepItem

        If (providers Is Nothing) OrElse (providers.AttachmentProviders Is Nothing) OrElse (providers.AttachmentProviders.Count() = 0) Then
            Throw New Exception("No attachment import providers found!")
        End If

        ' The Identifier match ignores case, so "Archive" and "ARCHIVE" find the same provider. If
        ' two providers share an identifier, the first in enumeration order wins.
        Dim provider = (From p In providers.AttachmentProviders
                        Where p.Identifier.Equals(providerName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

        If (provider Is Nothing) Then
            Throw New Exception(String.Format("The AutoDetachStepItem provider {0} was not found!", providerName))
        End If

        Return provider
    End Function

End Module

Public Class DetachStepItemExtInternal

    <ImportMany()>
    Public ReadOnly Property AttachmentProviders As IEnumerable(Of AutoDetachedStepItem)

    Public Sub New()
        Try
            ' If discovery throws, the catch raises a warning event and AttachmentProviders stays
            ' Nothing. GetProvider then throws its "not found" error.
            AttachmentProviders = If(AttachmentProviders, DrataVia.Library.MEFHelper.List(Of AutoDetachedStepItem)(True))
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "AutoDetachStepItem Providers", ex.ToString(), Monitoring.EventCodes.WFWorkflow, Nothing)
        End Try
    End Sub

End Class
