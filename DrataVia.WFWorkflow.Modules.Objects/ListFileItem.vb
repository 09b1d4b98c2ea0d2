' Holds one listed file's details as plain get/set properties: an integer Id plus description,
' attachment type, origin, inclusion, name and file name strings. Nothing is validated or derived.
' Identity comes from Id alone, so instances with the same Id count as the same item in
' comparisons and hashed collections.
Imports System.ComponentModel.Composition
Imports DrataVia.DataMapper.DMPAttributes


Public Class ListFileItem

    Public Sub New()

    End Sub


    Private _Id As Integer

    Property Id() As Integer
        Get
            Return _Id
        End Get

        Set(ByVal value As Integer)
            _Id = value
        End Set

    End Property

    Private _Descricao As String

    Property Descricao() As String
        Get
            Return _Descricao
        End Get

        Set(ByVal value As String)
            _Descricao = value
        End Set

    End Property

    Private _TipoAnexo As String

    Property TipoAnexo() As String
        Get
            Return _TipoAnexo
        End Get

        Set(ByVal value As String)
            _TipoAnexo = value
        End Set

    End Property

    Private _Origem As String

    Property Origem() As String
        Get
            Return _Origem
        End Get

        Set(ByVal value As String)
            _Origem = value
        End Set

    End Property

    Private _Inclusao As String

    Property Inclusao() As String
        Get
            Return _Inclusao
        End Get

        Set(ByVal value As String)
            _Inclusao = value
        End Set

    End Property

    Private _Name As String

    Property Name() As String
        Get
            Return _Name
        End Get

        Set(ByVal value As String)
            _Name = value
        End Set

    End Property

    Private _Filename As String

    Property Filename() As String
        Get
            Return _Filename
        End Get

        Set(ByVal value As String)
            _Filename = value
        End Set

    End Property


    ''' <summary>
    ''' Equality looks only at Id, so two items with different names or file names still match. The
    ''' argument is cast straight to ListFileItem, so callers must compare against instances of this
    ''' type.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If Id = CType(obj, ListFileItem).Id Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    ''' <summary>
    ''' Returning Id keeps the hash consistent with Equals; for example, two items with Id 7 both
    ''' hash to 7 and land in the same bucket.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        GetHashCode = Id
    End Function

End Class
