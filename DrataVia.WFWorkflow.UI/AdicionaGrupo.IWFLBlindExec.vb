' Adds the IWFLBlindExec interface to AdicionaGrupo1 and answers BlindExecute with a fixed result.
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
    Implements IWFLBlindExec

    ''' <summary>
    ''' Reports success for every AtividadeId without reading configuration or touching any item;
    ''' the group assignment itself happens in ExecutaItem, reached through ExecMethod.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function
End Class
