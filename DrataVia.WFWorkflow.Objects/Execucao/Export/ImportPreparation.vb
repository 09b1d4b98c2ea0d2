Namespace Execucao.Export
    ''' <summary>
    ''' Indica um elemento de origem para comparação durante a preparação.
    ''' </summary>
    Public Enum SourceType As Short
        ImportFile = 1
        Existing = 2
    End Enum

    Public Enum OperationType As Short
        Insert = 1
        Update = 2
        Delete = 3
    End Enum

    ''' <summary>
    ''' Error is 0, so an unassigned PrepareResult reads as Error, not OK.
    ''' </summary>
    Public Enum PrepareResult As Short
        [Error] = 0
        WrongRelease = 1
        OK = 2

        ' Nomes lidos pela importação de processos (ProcessoImport de DrataVia.WFWorkflow.UI).
        InvalidImportFile = [Error]
        InvalidImportRelease = WrongRelease
    End Enum

End Namespace
