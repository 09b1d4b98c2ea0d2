' Holds one workflow item as a plain serializable record: its identity, process and step data,
' owners, up to ten free-text parameters, decisions and SLA figures. It has no mapping attribute,
' and its only logic is six read-only SLA aliases. Those aliases only echo SLAProcesso or
' SLAEtapa, so writing either base property changes three readers at once.
Namespace Listagem

    <Serializable>
    Public Class Item
        Public Property ItemColor As String
        Public Property ItemId As Integer

        Public Property EtapaId As Integer

        Public Property NomeItem As String
        Public Property NomeProcesso As String
        Public Property IdProcesso As Integer
        Public Property ItemOrigem As Integer

        Public Property ItemStatus As String

        ''' <summary>
        ''' StartDate is a non-nullable Date, so an unset value reads as Date.MinValue, whereas
        ''' StepStart and the two deadlines are Nothing when absent.
        ''' </summary>
        Public Property StartDate As Date

        Public Property StepStart As DateTime?
        Public Property PrioridadeInt As Integer
        Public Property Prioridade As String

        Public Property NomeEtapa As String

        Public Property ApelidoEtapa As String

        Public Property MacroEtapa As String

        Public Property UserPriority As Integer

        Public Property EtapaItemId As String

        Public Property ItemProcessoId As Integer

        Public Property ItemWorkflowId As Integer
        Public Property Gerador As String
        Public Property Responsavel As String

        Public Property OwnerId As Integer

        Public Property GestoresProcesso As String
        Public Property GestoresEtapa As String

        ''' <summary>
        ''' This property is not initialised here, so reading Decisoes before a caller assigns a
        ''' dictionary yields Nothing.
        ''' </summary>
        Public Property Decisoes As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Bracketed because ReadOnly is a Visual Basic keyword; it is an ordinary writable flag,
        ''' not a read-only property.
        ''' </summary>
        Public Property [ReadOnly] As Boolean

        Public Property Finalizado As Boolean

        Public Property Param1 As String
        Public Property Param2 As String
        Public Property Param3 As String
        Public Property Param4 As String
        Public Property Param5 As String
        Public Property Param6 As String
        Public Property Param7 As String
        Public Property Param8 As String
        Public Property Param9 As String
        Public Property Param10 As String

        Public Property SLAProcesso As Integer

        Public Property DeadlineProcesso As DateTime?

        Public Property SLAEtapa As Integer

        Public Property DeadlineEtapa As DateTime?

        ' Outros nomes lidos pelos painéis (Analytics, área de trabalho) para o SLA do processo e da etapa.
        Public ReadOnly Property ProcessoSLAId As Integer
            Get
                ' Pure pass-through with no setter: with SLAProcesso = 48, ProcessoSLAId,
                ' SLAProcess and BaseSLAProcess all return 48.
                Return SLAProcesso
            End Get
        End Property
        Public ReadOnly Property SLAProcess As Integer
            Get
                Return SLAProcesso
            End Get
        End Property
        Public ReadOnly Property BaseSLAProcess As Integer
            Get
                Return SLAProcesso
            End Get
        End Property
        Public ReadOnly Property EtapaSLAId As Integer
            Get
                ' The same echo applies to the step: SLAEtapa = 8 makes EtapaSLAId, SLAStep and
                ' BaseSLAStep all read 8.
                Return SLAEtapa
            End Get
        End Property
        Public ReadOnly Property SLAStep As Integer
            Get
                Return SLAEtapa
            End Get
        End Property
        Public ReadOnly Property BaseSLAStep As Integer
            Get
                Return SLAEtapa
            End Get
        End Property

        Public Property MarkerValue As String

    End Class

End Namespace
