''' <summary>
''' Estrutura que armazena os dados de cada tabela adicional recebida pelo WebAPI
''' </summary>
Public Class RestApiAdditionalAttachements
    Private _Key As String
    Private _XML As String
    Private _format As String
    Public ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property
    Public ReadOnly Property XML As String
        Get
            Return _XML
        End Get
    End Property
    Public Property Format As String
        Get
            Return _format
        End Get
        Set(value As String)
            _format = value
        End Set
    End Property
    ''' <summary>
    ''' Same effect as setting Format directly.
    ''' </summary>
    Sub SetFormatValue(ByVal format As String)
        Me.Format = format
    End Sub

    Public Sub New(ByVal key As String, ByVal xml As String, ByVal format As String)
        Me._Key = key
        Me._XML = xml
        Me.Format = format
    End Sub
End Class
