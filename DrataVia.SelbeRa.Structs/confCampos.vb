' Holds one table field's description (id, name, size, required flag, type and control) in plain
' read/write properties, so callers fill and read it directly.
Imports System
Imports System.Web.HttpContext

'======================================================================
''' <summary>
''' Métodos para acessar/alterar campos de tabela.
''' </summary>
'======================================================================
Public Class confCampos
    Private intId As Integer
    Private strNome As String
    Private intTamanho As Integer
    ''' <summary>
    ''' The required flag is stored as Int16 while its property is Boolean, so Visual Basic converts
    ''' on each access: True is stored as -1, False as 0.
    ''' </summary>
    Private intObrigatorio As Int16
    Private strTipo As String
    Private strControle As String

    Property Id() As Integer
        Get
            Return intId
        End Get

        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property

    Property Nome() As String
        Get
            Return strNome
        End Get

        Set(ByVal value As String)
            strNome = value
        End Set
    End Property

    Property Tamanho() As Integer
        Get
            Return intTamanho
        End Get

        Set(ByVal value As Integer)
            ' Any integer is accepted here, including zero or negative sizes.
            intTamanho = value
        End Set
    End Property

    ''' <summary>
    ''' Reading turns any nonzero value into True, so a stored -1 reads as True; a new instance
    ''' reads False.
    ''' </summary>
    Property Obrigatorio() As Boolean
        Get
            Return intObrigatorio
        End Get

        Set(ByVal value As Boolean)
            intObrigatorio = value
        End Set
    End Property

    Property Tipo() As String
        Get
            Return strTipo
        End Get
        Set(ByVal value As String)
            strTipo = value
        End Set
    End Property

    Property Controle() As String
        Get
            Return strControle
        End Get

        Set(ByVal value As String)
            strControle = value
        End Set
    End Property

End Class
