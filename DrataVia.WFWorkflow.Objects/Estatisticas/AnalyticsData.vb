' Holds analytics rows at three levels: per step within a process, per detail within a stage, and
' per process. Each row counts items and keeps a last execution time, and inherits durations, SLA
' data, user and formatted text from FormattedValues.
Namespace Estatisticas
    Public Class Etapa
        Inherits FormattedValues

#Region "Properties"

        Public Property ItemsCount As Integer
        Public Property ProcessoName As String
        Public Property ProcessId As Integer

        Public Property Name As String
        Public Property Id As Integer
        Public Property LastExecution As DateTime

#End Region

    End Class

    Public Class EtapaDetalhe
        Inherits FormattedValues


#Region "Properties"

        Public Property ItemsCount As Integer
        Public Property Name As String
        Public Property Id As Integer
        ''' <summary>
        ''' StageName and StageId place this detail row under its stage, while Name and Id identify
        ''' the row itself.
        ''' </summary>
        Public Property StageName As String
        Public Property StageId As Integer
        Public Property LastExecution As DateTime

#End Region

    End Class


    Public Class Processos
        Inherits FormattedValues

#Region "Properties"

        Public Property ItemsCount As Integer
        Public Property Name As String
        Public Property Id As Integer
        Public Property LastExecution As DateTime

#End Region

    End Class

End Namespace
