''' <summary>
''' Collects the outcome of a process import: the process id, an overall result and the messages
''' raised. The constructor starts at Success with an empty list and id 0. AddMessage appends each
''' message and moves the result from Success to Warnings to Errors, never back down.
''' </summary>
<Serializable()>
Public Class ImportResult

#Region "Properties"

    Public Property ProcessId As Integer

    Public Property Result As ResultType

    Public Property Messages As List(Of ImportMessage)

#End Region

#Region "Sub-Objects"

    Public Enum ResultType As Short
        Success = 1
        Warnings = 2
        Errors = 3
    End Enum

    <Serializable()>
    Public Class ImportMessage
        Public Property Message As String
        Public Property Type As MessageType
    End Class

    Public Enum MessageType
        OK = 1
        Warning = 2
        [Error] = 3
    End Enum

#End Region

#Region "Constructors"

    Public Sub New()
        Messages = New List(Of ImportMessage)
        Result = ResultType.Success
        ProcessId = 0
    End Sub

#End Region

#Region "Methods"

    Public Sub AddMessage(type As MessageType, content As String)
        If type = MessageType.Error Then
            Result = ResultType.Errors
        Else
            ' A warning after an error leaves Errors in place, and OK messages never change the
            ' result.
            If Result = ResultType.Success AndAlso type = MessageType.Warning Then
                Result = ResultType.Warnings
            End If
        End If
        Messages.Add(
            New ImportMessage() With {.Type = type,
                                    .Message = content})

    End Sub

#End Region

End Class
