Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces

''' <summary>
''' Static service facade over the domain layer for workflow items, their attachments (Anexo) and
''' their history (Historico). An item id is looked up in the active items first, then in the
''' finished ones.
''' </summary>
Public Class ItemWorkflow

    Public Shared Function GetInfo(itemWorkflowId As Integer, Optional preloadProperties As List(Of String) = Nothing) As IWItemWorkflow
        Return Domain.ItemWorkflow.GetInfo(itemWorkflowId, preloadProperties)
    End Function

    Public Shared Sub Update(itemWorkflowInfo As IWItemWorkflow)
        Domain.ItemWorkflow.Update(itemWorkflowInfo)
    End Sub

    Public Shared Sub Delete(itemWorkflowId As Integer)
        Domain.ItemWorkflow.Delete(itemWorkflowId)
    End Sub

    Public Shared Function List(processoId As Integer, includeFinished As Boolean) As IEnumerable(Of IWItemWorkflow)
        Return Domain.ItemWorkflow.List(processoId:=processoId, includeFinished:=includeFinished)
    End Function

    ''' <summary>
    ''' Finished items of the process that ended on or before dataLimite.
    ''' </summary>
    Public Shared Function ListFinished(processoId As Integer, dataLimite As Date) As IEnumerable(Of Objects.ItemWorkflowFinalizado)
        Return Domain.ItemWorkflowFinalizado.List(processoId, dataLimite)
    End Function

    Public Shared Function ListChildren(itemWorkflowId As Integer, Optional includeFinished As Boolean = False) As IEnumerable(Of IWItemWorkflow)
        Return Domain.ItemWorkflow.ListChildren(itemWorkflowId, includeFinished)
    End Function

    Public Shared Function GetItemPath(itemWorkflowInfo As IWItemWorkflow, Optional fisico As Boolean = False) As String
        Return Domain.Tools.Dados.GetItemPath(itemWorkflowInfo, fisico)
    End Function

    Public Shared Function GetItemPath(itemWorkflowId As Integer, Optional fisico As Boolean = False) As String
        Return Domain.Tools.Dados.GetItemPath(itemWorkflowId, fisico)
    End Function

    Public Shared Function GetPackagePath(itemWorkflowInfo As IWItemWorkflow, fisico As Boolean) As String
        Return Domain.Engine.Package.GetPackagePath(itemWorkflowInfo, fisico)
    End Function

    Public Shared Function GetPackagePath(itemWorkflowId As Integer, fisico As Boolean) As String
        Return Domain.Engine.Package.GetPackagePath(itemWorkflowId, fisico)
    End Function

    ''' <summary>
    ''' Builds the package (.wfp) of a finished item in the folder itemPath.
    ''' </summary>
    Public Shared Sub CreatePackage(itemWorkflowId As Integer, itemPath As String)
        Domain.Engine.Package.GeraPacote(itemWorkflowId, itemPath)
    End Sub

    ''' <summary>
    ''' A value read from the item's attachment of an activity (id or alias) by searchXPath, or
    ''' Nothing when there is no such attachment.
    ''' </summary>
    Public Shared Function ReadAttachmentValue(itemWorkflowId As Integer, subProcessId As Integer, atvIdentifier As String, searchXPath As String, Optional clientActivityId As Integer = 0) As Object
        Return Domain.Context.AttachmentData.ReadAttachmentValue(itemWorkflowId, atvIdentifier, subProcessId, searchXPath, clientActivityId)
    End Function

    Public Class Anexo

        ''' <summary>
        ''' finalizado picks the finished item's attachments.
        ''' </summary>
        Public Shared Function GetInfo(anexoId As Integer, finalizado As Boolean) As IWAnexo
            If finalizado Then
                Return Domain.AnexoFinalizado.GetInfo(anexoId)
            Else
                Return Domain.AnexoItem.GetInfo(anexoId)
            End If
        End Function

        Public Shared Function GetInfo(itemProcessoId As Integer, activityIdentifier As String, dataOnly As Boolean) As IWAnexo
            Return GetInfo(itemProcessoId, activityIdentifier, 0, dataOnly)
        End Function

        ''' <summary>
        ''' The current attachment of an activity (id or alias) in the item of itemProcessoId.
        ''' </summary>
        Public Shared Function GetInfo(itemProcessoId As Integer, activityIdentifier As String, subProcessId As Integer, dataOnly As Boolean) As IWAnexo
            Return Domain.Listagens.Anexos.GetAttachment(Domain.ItemProcess.GetInfo(itemProcessoId).Item.Id, activityIdentifier, subProcessId, dataOnly)
        End Function

        Public Shared Function GetInfo(itemProcessoId As Integer, activityIdentifier As String, subProcessId As Integer, dataOnly As Boolean, activeOnly As Boolean, attachDateTime As Date) As IWAnexo
            Return Domain.Listagens.Anexos.GetAttachment(Domain.ItemProcess.GetInfo(itemProcessoId).Item.Id, activityIdentifier, subProcessId, dataOnly, activeOnly, attachDateTime)
        End Function

        Public Shared Function GetInfobyActiveId(activeAttachmentId As Integer) As Objects.AnexoFinalizado
            Return Domain.AnexoFinalizado.GetInfobyActiveId(activeAttachmentId)
        End Function

        Public Shared Function GetItemAttachment(itemWorkflowId As Integer, atvIdentifier As String, dataOnly As Boolean) As IWAnexo
            Return GetItemAttachment(itemWorkflowId, atvIdentifier, 0, dataOnly)
        End Function

        ''' <summary>
        ''' The current attachment of an activity (id or alias) in the item, from the active or the
        ''' finished attachments as the item is. Without dataOnly the file attachment is read.
        ''' </summary>
        Public Shared Function GetItemAttachment(itemWorkflowId As Integer, atvIdentifier As String, subProcessId As Integer, dataOnly As Boolean) As IWAnexo
            Return Domain.Context.AttachmentData.GetItemAttachment(itemWorkflowId, subProcessId, atvIdentifier, If(dataOnly, String.Empty, "downloadurl"), 0)
        End Function

        Public Shared Function Create(ByRef anexoInfo As Objects.AnexoItem, Optional manterAtivos As Boolean = False) As Integer
            Return Domain.AnexoItem.Create(anexoInfo, manterAtivos)
        End Function

        Public Shared Sub BatchCreate(anexos As IEnumerable(Of Objects.AnexoItem))
            Domain.AnexoItem.BatchCreate(anexos)
        End Sub

        Public Shared Sub Update(anexoInfo As IWAnexo)
            If TypeOf anexoInfo Is Objects.AnexoFinalizado Then
                Domain.AnexoFinalizado.Update(CType(anexoInfo, Objects.AnexoFinalizado))
            Else
                Domain.AnexoItem.Update(CType(anexoInfo, Objects.AnexoItem))
            End If
        End Sub

        Public Shared Sub Delete(anexoId As Integer)
            Domain.AnexoItem.Delete(anexoId)
        End Sub

        ''' <summary>
        ''' Marks the activity's earlier attachments inactive, except skipId.
        ''' </summary>
        Public Shared Sub EliminaAtivosAtividade(itemWorkflowId As Integer, atividadeId As Integer, subProcessId As Integer, Optional skipId As Integer = 0)
            Domain.AnexoItem.EliminaAtivosAtividade(itemWorkflowId, atividadeId, subProcessId, skipId)
        End Sub

        Public Shared Function Count(itemWorkflowInfo As IWItemWorkflow) As Integer
            If TypeOf itemWorkflowInfo Is Objects.ItemWorkflowFinalizado Then
                Return Domain.AnexoFinalizado.Count(itemWorkflowInfo.Id)
            Else
                Return Domain.AnexoItem.Count(itemWorkflowInfo.Id)
            End If
        End Function

        ''' <summary>
        ''' The item's attachments; a finished item's come from the finished attachments.
        ''' </summary>
        Public Shared Function List(itemWorkflowId As Integer, Optional processoId As Integer = -1, Optional ativos As Boolean = True, Optional dados As Boolean = False) As IEnumerable(Of IWAnexo)
            Return List(itemWorkflowId, processoId, 0, ativos, dados)
        End Function

        Public Shared Function List(itemWorkflowInfo As IWItemWorkflow) As IEnumerable(Of IWAnexo)
            Return List(itemWorkflowInfo.Id)
        End Function

        Public Shared Function List(itemWorkflowId As Integer, processoId As Integer, subProcessId As Integer, somenteAtivos As Boolean, incluirDados As Boolean) As IEnumerable(Of IWAnexo)
            Dim anexos As IEnumerable(Of IWAnexo) = Domain.AnexoItem.List(itemWorkflowId, processoId, subProcessId, somenteAtivos, incluirDados, False)
            If anexos Is Nothing OrElse Not anexos.Any() Then
                anexos = Domain.AnexoFinalizado.List(itemWorkflowId, processoId, subProcessId, somenteAtivos, incluirDados, False)
            End If
            Return anexos
        End Function

        ''' <summary>
        ''' Data attachments with Id above idRangeStart inserted between the two dates.
        ''' </summary>
        Public Shared Function List(itemWorkflowId As Integer, idRangeStart As Integer, anexoStartDate As Date, anexoEndDate As Date) As IEnumerable(Of IWAnexo)
            Return Domain.AnexoItem.List(itemWorkflowId, idRangeStart, anexoStartDate, anexoEndDate)
        End Function

        ''' <summary>
        ''' The attachment list shown to a user, filtered by the user's access.
        ''' </summary>
        Public Shared Function List(itemWorkflowId As Integer, finalizado As Boolean, userId As Integer, Optional processoId As Integer = -1, Optional ativos As Boolean = True) As List(Of Listagem.Anexo)
            Return Domain.Listagens.Anexos.List(itemWorkflowId, finalizado, userId, processoId, ativos)
        End Function

        Public Shared Function ListAll(processoId As Integer, subProcessId As Integer, somenteAtivos As Boolean, includeFinished As Boolean) As IEnumerable(Of IWAnexo)
            Dim anexos As New List(Of IWAnexo)
            anexos.AddRange(Domain.AnexoItem.ListAll(processoId, subProcessId, somenteAtivos))
            If includeFinished Then anexos.AddRange(Domain.AnexoFinalizado.ListAll(processoId, subProcessId, somenteAtivos))
            Return anexos
        End Function

        Public Shared Function GetDownloadExpireDate() As Date
            Return Domain.Tools.Dados.GetDownloadExpireDate()
        End Function

        ''' <summary>
        ''' Link to a zip of the chosen attachments of the item.
        ''' </summary>
        Public Shared Function GetDownloadURL(itemWorkflowId As Integer, finalizado As Boolean, attachmentIds As IEnumerable(Of Integer)) As String
            Return Domain.Listagens.Anexos.GetDownloadURL(itemWorkflowId, finalizado, attachmentIds)
        End Function

    End Class

    Public Class Historico

        Public Shared Sub Create(etapaItem As Objects.EtapaItem, itemProcesso As IWItemProcesso, logMessage As String, logLevel As Constantes.HistoryLogLevel, Optional tipoAcao As Constantes.ComponenteProcesso = Constantes.ComponenteProcesso.Evento, Optional acaoId As Integer = 0, Optional eventoId As Integer = 0, Optional userId As Integer = 0)
            Domain.HistoricoItem.Create(etapaItem, itemProcesso, logMessage, logLevel, tipoAcao, acaoId, eventoId, userId)
        End Sub

        ''' <summary>
        ''' Entry of the activity that itemParams runs, on its step item.
        ''' </summary>
        Public Shared Sub Create(itemParams As Execucao.ItemParametro, logMessage As String, logLevel As Constantes.HistoryLogLevel, Optional eventoId As Integer = 0, Optional userId As Integer = 0)
            Domain.HistoricoItem.Create(itemParams.EtapaItem, itemParams.ItemProcesso, logMessage, logLevel, Constantes.ComponenteProcesso.Atividade, itemParams.AtividadeId, eventoId, userId)
        End Sub

        Public Shared Function List(itemId As Integer, Optional etapaId As Integer = -1, Optional etapaItemId As Integer = -1, Optional instId As Integer = -1, Optional acaoId As Integer = -1, Optional decrescente As Boolean = False, Optional logLevel As Constantes.HistoryLogLevel = Constantes.HistoryLogLevel.Information) As IEnumerable(Of Objects.HistoricoItem)
            Return Domain.HistoricoItem.List(itemId, etapaId, etapaItemId, instId, acaoId, decrescente, logLevel)
        End Function

    End Class

End Class
