' Collects compiler messages, each with a type, and reports success when none of them is an error;
' the class and its nested message class are marked serializable.
Namespace FormsCompiler
    <Serializable()>
    Public Class CompilerReturn

        Public ReturnMessages As List(Of CompileMessage)

        ''' <summary>
        ''' True for an empty list; any message typed Error, or ErrorMsg with the same value, makes
        ''' it False.
        ''' </summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Not ReturnMessages.Where(Function(m) m.Type = CompileMessage.MessageType.Error).Any
            End Get
        End Property

        Public Sub New()
            ReturnMessages = New List(Of CompileMessage)
        End Sub

        Public Sub AddMessage(msg As String, type As CompileMessage.MessageType)
            ReturnMessages.Add(New CompileMessage With {.Text = msg, .Type = type})
        End Sub

        <Serializable()>
        Public Class CompileMessage

            Property Text As String

            Property Type As MessageType

            ''' <summary>
            ''' The *Msg members are aliases with equal values, so Warning and WarnMsg compare equal
            ''' and ToString may print either name.
            ''' </summary>
            Public Enum MessageType
                Message = 0
                Warning = 1
                Confirm = 2
                Success = 3
                [Error] = 4

                ' Names used by the test page for the same types.
                ErrorMsg = [Error]
                WarnMsg = Warning
                ConfirmMsg = Confirm
                SuccessMsg = Success
            End Enum
        End Class

    End Class

End Namespace
