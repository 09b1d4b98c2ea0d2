' Gives access to the work-area (AreadeTrabalho) settings, pop-up page records, item-open
' settings, and per-user counters and summaries by delegating every call to classes in the
' Domain.AreadeTrabalho namespace. Each method passes its arguments through and returns the Domain
' result unchanged. The module holds no state, so calls have no required order.
' PopUpConfig.GetDefaultItem is the only method with its own logic, trying the domain default
' first and then the record with id 0.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace Configuration
    Public Module AreaDeTrabalho

        ''' <summary>
        ''' Configuracao resolves through the Objects.AreadeTrabalho import, so here it is the
        ''' work-area settings type, not the analytics one.
        ''' </summary>
        Public Function GetInfo(ByVal contentId As Integer) As Configuracao
            Return Domain.AreadeTrabalho.Configuracao.GetInfo(contentId)
        End Function

        Public Sub DeleteInfo(ByVal contentId As Integer)
            Domain.AreadeTrabalho.Configuracao.DeleteInfo(contentId)
        End Sub

        ''' <summary>
        ''' The whole object is forwarded; persistence rules live in
        ''' Domain.AreadeTrabalho.Configuracao.SaveInfo.
        ''' </summary>
        Public Sub SaveInfo(ByVal configInfo As Configuracao)
            Domain.AreadeTrabalho.Configuracao.SaveInfo(configInfo)
        End Sub

        Public Class PopUpConfig
            Public Shared Function GetDefaultItem() As ItemPageConfig

                Dim pageInfo = Domain.AreadeTrabalho.PopUpConfig.GetDefaultItem()
                ' When no default pop-up page exists, the record with id 0 is requested instead.
                If pageInfo Is Nothing Then
                    '*Cria uma página padrão: 

                    pageInfo = Domain.AreadeTrabalho.PopUpConfig.GetInfo(0)

                End If
                ' A Nothing result from both lookups reaches the caller unchanged.
                Return pageInfo
            End Function

            Public Shared Function GetInfo(ByVal configId As Integer) As ItemPageConfig
                Return Domain.AreadeTrabalho.PopUpConfig.GetInfo(configId)
            End Function

            Public Shared Function GetInfobyAlias(ByVal configAlias As String) As ItemPageConfig
                Return Domain.AreadeTrabalho.PopUpConfig.GetInfobyAlias(configAlias)
            End Function

            ''' <summary>
            ''' Omitting configAlias sends an empty string, so a call such as DeleteInfo(5) forwards
            ''' the id 5 and an empty alias.
            ''' </summary>
            Public Shared Sub DeleteInfo(ByVal configId As Integer, Optional ByVal configAlias As String = "")
                Domain.AreadeTrabalho.PopUpConfig.DeleteInfo(configId, configAlias)
            End Sub

            Public Shared Sub SaveInfo(ByVal configInfo As ItemPageConfig)
                Domain.AreadeTrabalho.PopUpConfig.SaveInfo(configInfo)
            End Sub

            ''' <summary>
            ''' The sequence comes straight from the Domain List call and is not copied or filtered
            ''' here.
            ''' </summary>
            Public Shared Function List() As IEnumerable(Of ItemPageConfig)
                Return Domain.AreadeTrabalho.PopUpConfig.List()
            End Function
        End Class

        Public Class ItemOpenConfig
            ''' <summary>
            ''' Full qualification is required because the plain name ItemOpenConfig inside this
            ''' class refers to the enclosing class, not the data type.
            ''' </summary>
            Public Shared Function GetInfo(ByVal configId As Integer) As DrataVia.WFWorkflow.Objects.AreadeTrabalho.ItemOpenConfig
                Return Domain.AreadeTrabalho.ItemOpenConfig.GetInfo(configId)
            End Function

            Public Shared Sub DeleteInfo(ByVal configId As Integer)
                Domain.AreadeTrabalho.ItemOpenConfig.DeleteInfo(configId)
            End Sub

            Public Shared Sub SaveInfo(ByVal configInfo As DrataVia.WFWorkflow.Objects.AreadeTrabalho.ItemOpenConfig)
                Domain.AreadeTrabalho.ItemOpenConfig.SaveInfo(configInfo)
            End Sub
        End Class

        Public Function GetInboxCount(ByVal userId As Integer) As Integer
            Return Domain.AreadeTrabalho.Agrupadores.GetInboxCount(userId)
        End Function

        ''' <summary>
        ''' Both counters forward addFinished unchanged, so any filtering of finished items happens
        ''' in Agrupadores.
        ''' </summary>
        Public Function GetMyItemsCount(ByVal userId As Integer,
                                        ByVal addFinished As Boolean) As Integer
            Return Domain.AreadeTrabalho.Agrupadores.GetMyItemsCount(userId,
                                                                     addFinished)
        End Function

        Public Function GetOutlookCount(ByVal userId As Integer,
                                        ByVal addFinished As Boolean) As Integer
            Return Domain.AreadeTrabalho.Agrupadores.GetOutlookCount(userId,
                                                                     addFinished)
        End Function

        ''' <summary>
        ''' Each flag is passed positionally to Agrupadores.ListResumos, so the argument order must
        ''' match that method's signature.
        ''' </summary>
        Public Function ListResumos(ByVal userId As Integer,
                                    ByVal addInbox As Boolean,
                                    ByVal addMyItems As Boolean,
                                    ByVal addObservers As Boolean,
                                    ByVal groupItems As Boolean) As IEnumerable(Of IWResumos)
            Return Domain.AreadeTrabalho.Agrupadores.ListResumos(userId,
                                                    addInbox,
                                                    addMyItems,
                                                    addObservers,
                                                    groupItems)
        End Function
    End Module
End Namespace
