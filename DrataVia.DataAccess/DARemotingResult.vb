' Carries the outcome of one data call across a serialization boundary. It holds the command's
' parameters plus whichever of the non-query count, DataTable, DataSet or scalar object that call
' produced. UpdateParameters then copies values from these parameters onto a caller's own
' parameter objects, matched by name, so the caller's instances see values set during execution.
Imports DrataVia.DataAccess.Controls


<Serializable()> _
Public Class DARemotingResult
    Private _Parameters As IEnumerable(Of DAParameter)
    Private _NonQueryResult As Int32
    Private _DataTableResult As DataTable
    Private _DataSetResult As DataSet
    Private _ObjectResult As Object

    Property Parameters() As IEnumerable(Of DAParameter)
        Get
            Return _Parameters
        End Get
        Set(ByVal value As IEnumerable(Of DAParameter))
            _Parameters = value
        End Set
    End Property

    Property NonQueryResult() As Integer
        Get
            Return _NonQueryResult
        End Get
        Set(ByVal value As Integer)
            _NonQueryResult = value
        End Set
    End Property

    Property DataTableResult() As DataTable
        Get
            Return _DataTableResult
        End Get
        Set(ByVal value As DataTable)
            _DataTableResult = value
        End Set
    End Property

    Property DataSetResult() As DataSet
        Get
            Return _DataSetResult
        End Get
        Set(ByVal value As DataSet)
            _DataSetResult = value
        End Set
    End Property

    Property ObjectResult() As Object
        Get
            Return _ObjectResult
        End Get
        Set(ByVal value As Object)
            _ObjectResult = value
        End Set
    End Property

    Public Sub UpdateParameters(ByVal params As IEnumerable(Of DAParameter))
        If Not Me.Parameters Is Nothing AndAlso Not params Is Nothing Then
            ' Pairs this result's parameters (p1, labelled Novo) with the caller's (p2, labelled
            ' Original) by ParameterName. A name present on only one side is left alone. If a name
            ' appears twice, every pairing is produced and the last write wins.
            Dim x = From p1 In Me.Parameters Join p2 In params On p1.ParameterName Equals p2.ParameterName
                    Where (Not p1 Is Nothing AndAlso Not p2 Is Nothing)
                    Select Original = p2, Novo = p1

            ' ToArray runs the whole join before any Value is written.
            For Each result In x.ToArray()
                result.Original.Value = result.Novo.Value
            Next
        End If
    End Sub

End Class
