#Region "Imports"
Imports DrataVia.WFDomain.Interfaces
Imports DrataVia.WFDomain.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces
#End Region
''' <summary>
''' Classe que representa a tabela WIWF_ITEM_WORKFLOW
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "WIWF_ITEM_WORKFLOW")> _
Public Class ItemWorkflow
    Inherits ItemWorkflowBase
    Implements IWItemWorkflow

    ''' <summary>
    ''' Identificador único, mapeado para a coluna IWF_N_CODIGO.
    ''' </summary>
    <DMPIdProperty("IWF_N_CODIGO")>
    Public Overrides Property Id As Integer

    ''' <summary>
    ''' Processos associados ao item.
    ''' </summary>
    Public Overrides Property Processos As IEnumerable(Of Interfaces.IWItemProcesso)

End Class
