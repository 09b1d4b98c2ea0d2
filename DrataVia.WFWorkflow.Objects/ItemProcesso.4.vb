''' <summary>
''' Processo do Workflow.
''' </summary>
''' <remarks>
'''     IPR_EST_ESTADO
'''         <para>I = Inicializado</para>
'''         <para>C = Cancelado</para>
'''         <para>P = Pausado</para>
'''         <para>F = Finalizado</para>
''' </remarks>
<Serializable()> _
<DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")> _
Public Class ItemProcesso

    Inherits ItemProcessoBase

#Region " Methods "

    '// Construtor Publico
    Public Sub New()
        ' ItemProcesso is the only class of the three here whose declared constructor calls
        ' Initialize, so any setup Initialize does runs for full processes built with New.
        Me.Initialize()
    End Sub

#End Region

#Region " Properties - Database "

    ''' <summary>
    ''' Coleção dos acessos ao processo.
    ''' </summary>
    Public Overrides Property Acessos() As System.Collections.Generic.IEnumerable(Of ItemAcesso)
        Get
            ' Returns the inherited backing field exactly as last assigned, so it yields Nothing
            ' until a caller or the mapper sets it.
            Return _Acessos
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemAcesso))
            ' Stores the caller's sequence reference without copying or checking it, so Nothing is
            ' accepted and later changes to that collection show through this property.
            _Acessos = value
        End Set
    End Property
    ''' <summary>
    ''' Restrictions follow the same plain pass-through pattern as Acessos, using the inherited
    ''' _Restricoes field.
    ''' </summary>
    Public Overrides Property Restricoes() As System.Collections.Generic.IEnumerable(Of ItemRestricao)
        Get
            Return _Restricoes
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemRestricao))
            _Restricoes = value
        End Set
    End Property
    ''' <summary>
    ''' Readers are exposed through the IWItemReaders interface rather than a concrete type, so any
    ''' implementation can be assigned here.
    ''' </summary>
    Public Overrides Property Readers() As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders)
        Get
            Return _Readers
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders))
            _Readers = value
        End Set
    End Property

    ''' <summary>
    ''' Workflow a que o processo pertence.
    ''' </summary>
    <DrataVia.DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(ItemWorkflow), "IPR_N_IWF_N_CODIGO")> _
    Public Overrides Property Item As Interfaces.IWItemWorkflow
        Get
            ' The DMPManyToOne attribute above ties this property to ItemWorkflow through the
            ' IPR_N_IWF_N_CODIGO column; the getter itself only returns the stored reference.
            Return _Item
        End Get
        Set(value As Interfaces.IWItemWorkflow)
            ' Stores the reference as given, with no check that the workflow is an ItemWorkflow or
            ' that it is not Nothing.
            _Item = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Processo do Workflow.
''' </summary>
''' <remarks>
'''     IPR_EST_ESTADO
'''         <para>I = Inicializado</para>
'''         <para>C = Cancelado</para>
'''         <para>P = Pausado</para>
'''         <para>F = Finalizado</para>
''' </remarks>
<Serializable()> _
<DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO")> _
Public Class ItemProcessoMin

    Inherits ItemProcessoBase

#Region " Properties - Database "

    ''' <summary>
    ''' Coleção dos acessos ao processo.
    ''' </summary>
    Public Overrides Property Acessos() As System.Collections.Generic.IEnumerable(Of ItemAcesso)
        Get
            ' ItemProcessoMin is mapped to the same WIPR_ITEM_PROCESSO table as ItemProcesso but
            ' declares no constructor that calls Initialize.
            Return _Acessos
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemAcesso))
            _Acessos = value
        End Set
    End Property
    Public Overrides Property Restricoes() As System.Collections.Generic.IEnumerable(Of ItemRestricao)
        Get
            Return _Restricoes
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemRestricao))
            _Restricoes = value
        End Set
    End Property
    Public Overrides Property Readers() As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders)
        Get
            ' Same pass-through getter as in ItemProcesso, returning the inherited _Readers field.
            Return _Readers
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders))
            _Readers = value
        End Set
    End Property

    ''' <summary>
    ''' Workflow a que o processo pertence.
    ''' </summary>
    Public Overrides Property Item As Interfaces.IWItemWorkflow
        Get
            ' Unlike the other two classes, this Item property carries no DMPManyToOne attribute,
            ' so no related workflow type or column is declared for it here.
            Return _Item
        End Get
        Set(value As Interfaces.IWItemWorkflow)
            _Item = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Processo do Workflow.
''' </summary>
''' <remarks>
'''     IPR_EST_ESTADO
'''         <para>I = Inicializado</para>
'''         <para>C = Cancelado</para>
'''         <para>P = Pausado</para>
'''         <para>F = Finalizado</para>
''' </remarks>
<Serializable()> _
<DrataVia.DataMapper.DMPAttributes.DMPTableClass("WFWorkflow", "WIPR_ITEM_PROCESSO_FINALIZADO")> _
Public Class ItemProcessoFinalizado

    Inherits ItemProcessoBase

#Region " Properties - Database "

    ''' <summary>
    ''' Identificação do item processo.
    ''' </summary>
    Public Overrides Property Id As Integer
    ''' <summary>
    ''' Coleção dos acessos ao processo.
    ''' </summary>
    Public Overrides Property Acessos() As System.Collections.Generic.IEnumerable(Of ItemAcesso)
        Get
            ' ItemProcessoFinalizado is mapped to the separate WIPR_ITEM_PROCESSO_FINALIZADO table
            ' and also overrides Id as an auto-property, so its Id is stored in its own backing
            ' field and not through any base implementation.
            Return _Acessos
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemAcesso))
            _Acessos = value
        End Set
    End Property
    Public Overrides Property Restricoes() As System.Collections.Generic.IEnumerable(Of ItemRestricao)
        Get
            Return _Restricoes
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of ItemRestricao))
            _Restricoes = value
        End Set
    End Property
    ''' <summary>
    ''' Readers here behave the same as in the other two classes and share their inherited backing
    ''' field pattern.
    ''' </summary>
    Public Overrides Property Readers() As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders)
        Get
            Return _Readers
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of Interfaces.IWItemReaders))
            _Readers = value
        End Set
    End Property

    ''' <summary>
    ''' Workflow a que o processo pertence.
    ''' </summary>
    <DrataVia.DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(ItemWorkflowFinalizado), "IPR_N_IWF_N_CODIGO")> _
    Public Overrides Property Item As Interfaces.IWItemWorkflow
        Get
            ' The DMPManyToOne attribute points at ItemWorkflowFinalizado, using the same
            ' IPR_N_IWF_N_CODIGO column name as ItemProcesso, so a finished process links to a
            ' finished workflow.
            Return _Item
        End Get
        Set(value As Interfaces.IWItemWorkflow)
            _Item = value
        End Set
    End Property

#End Region

End Class
