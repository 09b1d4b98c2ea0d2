Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects.DocumentRepository
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Formulario
Imports DrataVia.WFWorkflow.Objects.Identificacao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.Sys

''' <summary>
''' Uma instanciação de processo a partir de Workflows Operacionais.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")> _
Public Class ItemProcesso
    Inherits ItemProcessoBase

    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)

    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)

    Public Overrides Property Readers As IEnumerable(Of IWItemReaders)

    ''' <summary>
    ''' Item is joined through column IPR_N_IWF_N_CODIGO to ItemWorkflow.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflow), "IPR_N_IWF_N_CODIGO")>
    Public Overrides Property Item As IWItemWorkflow

End Class

''' <summary>
''' Slim variant on the same table as ItemProcesso, but Item has no DMPManyToOne mapping here.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")>
Public Class ItemProcessoMin
    Inherits ItemProcessoBase

    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)

    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)

    Public Overrides Property Readers As IEnumerable(Of IWItemReaders)

    Public Overrides Property Item As IWItemWorkflow

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Cria a variante Min com os valores mapeados de um ItemProcesso.
    ''' </summary>
    Public Sub New(source As ItemProcesso)
        CopyFrom(source)
    End Sub
End Class

<Serializable()> _
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO_FINALIZADO")> _
Public Class ItemProcessoFinalizado
    Inherits ItemProcessoBase

    ''' <summary>
    ''' Id is overridden only in this class, mapped as the id of the finished table.
    ''' </summary>
    <DMPIdProperty("IPR_N_CODIGO")>
    Public Overrides Property Id As Integer

    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)

    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)

    Public Overrides Property Readers As IEnumerable(Of IWItemReaders)

    ''' <summary>
    ''' Same column as ItemProcesso, but the target type is ItemWorkflowFinalizado.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflowFinalizado), "IPR_N_IWF_N_CODIGO")> _
    Public Overrides Property Item As IWItemWorkflow

End Class

''' <summary>
''' Slim variant on the same table as ItemProcessoFinalizado; Item has no DMPManyToOne mapping
''' here.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO_FINALIZADO")> _
Public Class ItemProcessoFinalizadoMin
    Inherits ItemProcessoBase

    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)

    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)

    Public Overrides Property Readers As IEnumerable(Of IWItemReaders)

    Public Overrides Property Item As IWItemWorkflow

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Cria a variante Min com os valores mapeados de um ItemProcessoFinalizado.
    ''' </summary>
    Public Sub New(source As ItemProcessoFinalizado)
        CopyFrom(source)
    End Sub
End Class
