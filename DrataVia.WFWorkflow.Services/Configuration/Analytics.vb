' Exposes workflow analytics and work-area settings through calls that go straight to the Domain
' layer and return its results unchanged. Analytics settings and dashboard settings go to
' Domain.Analytics, while pop-up pages, item-open settings, counters and summaries go to
' Domain.AreadeTrabalho. The module and its nested classes keep no state, so calls can come in any
' order, and any validation, storage or error handling happens in the Domain classes. Only
' PopUpConfig.GetDefaultItem adds logic of its own, a fallback lookup.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace Configuration
    Public Module Analytics
        ''' <summary>
        ''' The type is fully qualified because inside this module the name Analytics would resolve
        ''' to the module itself rather than to the Objects namespace.
        ''' </summary>
        Public Function GetInfo(ByVal contentId As Integer) As DrataVia.WFWorkflow.Objects.Analytics.Configuracao
            Return Domain.Analytics.Configuracao.GetInfo(contentId)
        End Function

        Public Sub DeleteInfo(ByVal contentId As Integer)
            Domain.Analytics.Configuracao.DeleteInfo(contentId)
        End Sub

        ''' <summary>
        ''' The object is handed over as is, so whether saving inserts or updates is decided by
        ''' Domain.Analytics.Configuracao.SaveInfo.
        ''' </summary>
        Public Sub SaveInfo(ByVal configInfo As DrataVia.WFWorkflow.Objects.Analytics.Configuracao)
            Domain.Analytics.Configuracao.SaveInfo(configInfo)
        End Sub

        ''' <summary>
        ''' Static wrappers over Domain.AreadeTrabalho.PopUpConfig for the ItemPageConfig records
        ''' that describe pop-up pages.
        ''' </summary>
        Public Class PopUpConfig
            Public Shared Function GetDefaultItem() As ItemPageConfig

                Dim pageInfo = Domain.AreadeTrabalho.PopUpConfig.GetDefaultItem()
                ' The domain default is used when there is one; only when it returns Nothing is a
                ' second lookup made with id 0.
                If pageInfo Is Nothing Then
                    '*Cria uma página padrão: 

                    pageInfo = Domain.AreadeTrabalho.PopUpConfig.GetInfo(0)

                End If
                ' If the id 0 lookup also returns Nothing, callers get Nothing, so they must check
                ' before using the page.
                Return pageInfo
            End Function

            Public Shared Function GetInfo(ByVal configId As Integer) As ItemPageConfig
                Return Domain.AreadeTrabalho.PopUpConfig.GetInfo(configId)
            End Function

            Public Shared Function GetInfobyAlias(ByVal configAlias As String) As ItemPageConfig
                Return Domain.AreadeTrabalho.PopUpConfig.GetInfobyAlias(configAlias)
            End Function

            ''' <summary>
            ''' When no alias is passed, an empty string is forwarded, and the Domain DeleteInfo
            ''' decides how the id and alias are combined.
            ''' </summary>
            Public Shared Sub DeleteInfo(ByVal configId As Integer, Optional ByVal configAlias As String = "")
                Domain.AreadeTrabalho.PopUpConfig.DeleteInfo(configId, configAlias)
            End Sub

            Public Shared Sub SaveInfo(ByVal configInfo As ItemPageConfig)
                Domain.AreadeTrabalho.PopUpConfig.SaveInfo(configInfo)
            End Sub

            Public Shared Function List() As IEnumerable(Of ItemPageConfig)
                Return Domain.AreadeTrabalho.PopUpConfig.List()
            End Function
        End Class

        Public Class ItemOpenConfig
            ''' <summary>
            ''' Inside this nested class the plain name ItemOpenConfig would mean the class itself,
            ''' so the full namespace is needed to reach the data type.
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

        ''' <summary>
        ''' Dashboard settings are read and written through the Config methods of
        ''' Domain.Analytics.AnalyticsDashboard, keyed by content id.
        ''' </summary>
        Public Class DashboardConfig
            Public Shared Function GetInfo(ByVal contentId As Integer) As DrataVia.WFWorkflow.Objects.Analytics.DashboardConfig
                Return Domain.Analytics.AnalyticsDashboard.GetConfigInfo(contentId)
            End Function


            Public Shared Sub DeleteInfo(ByVal contentId As Integer)
                Domain.Analytics.AnalyticsDashboard.DeleteConfigInfo(contentId)
            End Sub

            Public Shared Sub SaveInfo(ByVal configInfo As DrataVia.WFWorkflow.Objects.Analytics.DashboardConfig)
                Domain.Analytics.AnalyticsDashboard.SaveConfigInfo(configInfo)
            End Sub
        End Class

        ''' <summary>
        ''' The counters return whatever Agrupadores computes for the user; addFinished is forwarded
        ''' unchanged.
        ''' </summary>
        Public Function GetInboxCount(ByVal userId As Integer) As Integer
            Return Domain.AreadeTrabalho.Agrupadores.GetInboxCount(userId)
        End Function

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
        ''' The four flags go to Agrupadores.ListResumos in the same order; their effect on the
        ''' returned summaries is defined there.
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
