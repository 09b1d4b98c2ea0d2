Imports DrataVia.WFWorkflow.Objects

Public Module Extentions

    '''<summary> Retorna todas as colunas que podem ser retornadas como 
    ''' anexos das tarefas </summary>
    Public Function GetAttachmentColumns() As AttachmentColumn()
        Return WFWorkflow.Domain.Extentions.AttachmentColumn.GetColumns()
    End Function

    '''<summary> Retorna todas as colunas que podem ser retornadas como 
    ''' marcadores </summary>
    Public Function GetMarkerColumns() As MarkerColumn()
        Return WFWorkflow.Domain.Extentions.MarkerColumn.GetColumns()
    End Function

End Module
