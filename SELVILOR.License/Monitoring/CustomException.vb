' Carries an error message plus an optional identifier, category name and field name. Each null
' argument is stored as an empty string, so none of these properties returns Nothing.
Namespace Global.DrataVia.Monitoring

    Public Class CustomException

        Inherits Exception

#Region " Members "

        Private _Message As String

#End Region

#Region " Public Properties "

        Public ReadOnly Property Identifier() As String

        Public ReadOnly Property CategoryName() As String

        Public ReadOnly Property FieldName() As String

        ''' <summary>
        ''' The base Exception constructor gets no message, so this override is what makes the
        ''' stored text visible through Message.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

#End Region

#Region " Public Constructors "

        Public Sub New(ByVal Message As String, Optional ByVal Identifier As String = Nothing, Optional ByVal CategoryName As String = Nothing, Optional ByVal FieldName As String = Nothing)

            Me.Identifier = If(Identifier, String.Empty)
            Me.CategoryName = If(CategoryName, String.Empty)
            Me.FieldName = If(FieldName, String.Empty)
            _Message = If(Message, String.Empty)

        End Sub

#End Region

    End Class

End Namespace
