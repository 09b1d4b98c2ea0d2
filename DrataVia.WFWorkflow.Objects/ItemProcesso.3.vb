' Declares three mapped variants of a process item that share ItemProcessoBase. ItemProcesso and
' ItemProcessoMin map the same table, WIPR_ITEM_PROCESSO, and differ in that only ItemProcesso
' attaches a many-to-one mapping to Item. ItemProcessoFinalizado maps the finished-items table and
' links Item to ItemWorkflowFinalizado. None of the three attaches a mapping attribute to Acessos,
' Restricoes or Readers.
Imports System.Xml.Serialization
Imports refa = DrataVia.Library
Imports Newtonsoft.Json
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes


<Serializable()> _
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")> _
Public Class ItemProcesso
    Inherits ItemProcessoBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Declared as the IWItemWorkflow interface but mapped to the concrete ItemWorkflow through
    ''' IPR_N_IWF_N_CODIGO.
    ''' </summary>
    <DMPManyToOne(GetType(ItemWorkflow), "IPR_N_IWF_N_CODIGO")> _
    Public Overrides Property Item As Interfaces.IWItemWorkflow


    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

End Class

''' <summary>
''' Same table as ItemProcesso, but Item carries no mapping attribute, and the class has no explicit
''' constructor, so the implicit one calls the base constructor.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")>
Public Class ItemProcessoMin
    Inherits ItemProcessoBase

    Public Overrides Property Item As Interfaces.IWItemWorkflow
    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

End Class

<Serializable()> _
<DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO_FINALIZADO")> _
Public Class ItemProcessoFinalizado
    Inherits ItemProcessoBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Redeclared here so the id column IPR_N_CODIGO is attached to this class's own table mapping;
    ''' the other two classes do not redeclare Id.
    ''' </summary>
    <DMPIdProperty("IPR_N_CODIGO")>
    Public Overrides Property Id As Integer

    <DMPManyToOne(GetType(ItemWorkflowFinalizado), "IPR_N_IWF_N_CODIGO")> _
    Public Overrides Property Item As Interfaces.IWItemWorkflow

    Public Overrides Property Acessos As IEnumerable(Of ItemAcesso)
    Public Overrides Property Restricoes As IEnumerable(Of ItemRestricao)
    Public Overrides Property Readers As IEnumerable(Of Interfaces.IWItemReaders)

End Class
