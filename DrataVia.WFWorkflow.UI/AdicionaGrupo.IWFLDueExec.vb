' Adds the IWFLDueExec interface to AdicionaGrupo1 and answers item deletion with a fixed result.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Objects.Events
Imports DrataVia.WFWorkflow.Services.Tools
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.ItemWorkflow
Imports DrataVia.WFWorkflow.Services.UI
Partial Public Class AdicionaGrupo1
    Inherits LorvavexComponentFactory
    Implements IWFLDueExec

    ''' <summary>
    ''' Returns True for any AtividadeId and removes nothing, so a delete request handled here never
    ''' fails and never changes stored data.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function
End Class
