' Declares three attribute-mapped classes that implement the ItemProcessoBase contract through
' plain auto-properties. ItemProcesso and ItemProcessoMin both map to WIPR_ITEM_PROCESSO, and
' ItemProcessoFinalizado maps to WIPR_ITEM_PROCESSO_FINALIZADO. Each differs in how its Item
' relation is declared.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Interfaces
Imports System.Collections.Generic
Imports System.Xml.Serialization

<Serializable()>
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")>
Public Class ItemProcesso
    Inherits ItemProcessoBase

    Public Overrides Property Acessos As IEnumerable(Of Objects.ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of Objects.ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

    ''' <summary>
    ''' Maps Item through column IPR_N_IWF_N_CODIGO to ItemWorkflow, with DMPCascade.None.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflow), "IPR_N_IWF_N_CODIGO", DMPCascade.None, False, False)>
    Public Overrides Property Item As IWItemWorkflow

    Public Sub New()

    End Sub

End Class

''' <summary>
''' Maps to the same table as ItemProcesso.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")>
Public Class ItemProcessoMin
    Inherits ItemProcessoBase

    Public Overrides Property Acessos As IEnumerable(Of Objects.ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of Objects.ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

    ''' <summary>
    ''' Unlike ItemProcesso, Item has no DMPManyToOne attribute here.
    ''' </summary>
    Public Overrides Property Item As IWItemWorkflow

    Public Sub New()

    End Sub

End Class

<Serializable()>
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO_FINALIZADO")>
Public Class ItemProcessoFinalizado
    Inherits ItemProcessoBase

    ''' <summary>
    ''' Overrides Id with a plain auto-property.
    ''' </summary>
    Overrides Property Id As Integer

    Public Overrides Property Acessos As IEnumerable(Of Objects.ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of Objects.ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

    ''' <summary>
    ''' Uses the same column as ItemProcesso, but its target is ItemWorkflowFinalizado instead of
    ''' ItemWorkflow.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflowFinalizado), "IPR_N_IWF_N_CODIGO", DMPCascade.None, False, False)>
    Public Overrides Property Item As IWItemWorkflow

    Public Sub New()

    End Sub

End Class
