Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Execucao.Restore

Partial Public Class Processo

    ''' <summary>
    ''' Process import and restore. During an import each module receives only an import
    ''' identifier: the key under which the import stored its id mapping in the request context.
    ''' The Replace and GetMappedValue members read that mapping by the key.
    ''' </summary>
    Public Class Import

        Public Shared Function PreparaImportacao(fileName As String) As PrepareReturn
            Return Domain.Import.PreparaImportacao(fileName)
        End Function

        Public Shared Function CarregaParametros(fileName As String, areaId As Integer, existingProcessId As Integer) As ImportParameters
            Return Domain.Import.CarregaParametros(fileName, areaId, existingProcessId)
        End Function

        Public Shared Function ImportaProcesso(importDefs As ImportParameters, Optional importPath As String = "IMPORTRESTORE") As ImportResult
            Return Domain.Import.ImportaProcesso(importDefs, importPath)
        End Function

        Public Shared Function RestoreProcess(fileName As String, processId As Integer) As ImportResult
            Return Domain.Restore.RestoreProcess(fileName, processId)
        End Function

        ''' <summary>
        ''' Saves the process as a restore point of the given type (USER when empty) and returns
        ''' the backup file.
        ''' </summary>
        Public Shared Function CreateRestorePoint(processId As Integer, Optional backupType As String = "") As String
            Return Domain.Restore.CreateRestorePoint(processId, backupType)
        End Function

        Public Shared Function ListRestorePoints(processId As Integer) As IEnumerable(Of RestorePointInfo)
            Return Domain.Restore.ListRestorePoints(processId)
        End Function

        ''' <summary>
        ''' Replaces the imported ids in one configuration value of the activity.
        ''' </summary>
        Public Shared Sub UpdateActivityConfig(importIdentifier As String, atividadeId As Integer, paramName As String)
            Domain.Import.UpdateActivityConfig(atividadeId, paramName, GetMapping(importIdentifier))
        End Sub

        Public Shared Function ReplaceActivityIds(importIdentifier As String, conteudo As String) As String
            Return Domain.Import.ReplaceActivityIds(conteudo, GetMapping(importIdentifier))
        End Function

        Public Shared Function ReplaceAccessList(importIdentifier As String, listaAcesso As String) As String
            Return Domain.Import.ReplaceAccessList(listaAcesso, GetMapping(importIdentifier))
        End Function

        Public Shared Function ReplaceMappedValue(importIdentifier As String, itemValue As String) As String
            Return Domain.Import.ReplaceMappedValue(itemValue, GetMapping(importIdentifier))
        End Function

        Public Shared Function GetMappedValue(importIdentifier As String, itemType As Constantes.Importacao.TipoMapeamento, oldValue As Integer) As Integer
            Return GetMapping(importIdentifier).GetMappedValue(itemType, oldValue)
        End Function

        Public Shared Function GetMappedValue(importIdentifier As String, itemType As Constantes.Importacao.TipoMapeamento, oldValue As String) As String
            Return GetMapping(importIdentifier).GetMappedValue(itemType, oldValue)
        End Function

        ''' <summary>
        ''' The mapping that the running import stored under this key.
        ''' </summary>
        Private Shared Function GetMapping(importIdentifier As String) As ImportMapping
            Return CType(Library.Context.GetContextValue(importIdentifier), ImportMapping)
        End Function

    End Class

End Class
