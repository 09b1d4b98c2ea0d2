' Provider-neutral description of a database command: text, timeout, command type, cursor flag and
' a parameter collection. Both constructors set a zero timeout, text type and no cursor; only the
' string one sets CommandText.
Imports System.Data

Namespace Controls
    <Serializable()>
    Public Class DACommand
        Private _parameters As New DAParameterCollection

        ''' <summary>Command Text</summary>
        Public Property CommandText() As String

        ''' <summary>Command Timeout</summary>
        Public Property CommandTimeout() As Integer

        ''' <summary>Command Type</summary>
        Public Property CommandType() As CommandType

        ''' <summary>Return Cursor</summary>
        Public Property ReturnCursor() As Boolean

        Public Sub New()
            CommandTimeout = 0
            CommandType = CommandType.Text
            ReturnCursor = False
        End Sub
        Public Sub New(ByVal cmdText As String)
            CommandText = cmdText
            CommandTimeout = 0
            CommandType = CommandType.Text
            ReturnCursor = False
        End Sub

        ''' <summary>Parameter Collection</summary>
        Public ReadOnly Property Parameters() As DAParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Builds a default parameter without adding it; pass the result to Parameters.Add, which
        ''' rejects it until ParameterName is set.
        ''' </summary>
        Public Function CreateParameter() As DAParameter
            Return New DAParameter
        End Function
    End Class
End Namespace
