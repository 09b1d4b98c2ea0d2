' Exception that carries a column name alongside its message; the constructor passes the message
' to Exception and stores the name in ColumnName, which stays writable afterwards.
Namespace Exceptions
    Public Class UniqueColumnException
        Inherits Exception

#Region " Properties "

        Private _ColumnName As String
        Public Property ColumnName() As String
            Get
                Return _ColumnName
            End Get
            Set(ByVal value As String)
                _ColumnName = value
            End Set
        End Property

#End Region

#Region " Functions "

        Public Sub New(ByVal message As String, ByVal columnName As String)
            MyBase.New(message)

            Me.ColumnName = columnName
        End Sub

#End Region

    End Class
End Namespace
