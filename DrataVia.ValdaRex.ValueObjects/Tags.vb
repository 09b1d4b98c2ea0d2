' Describes a tag with a name, view URL, identifier, qualifier and readers string, named against
' WPTAG_TAGS by DataMapper attributes. Every string property reads through a private field and
' comes back as "" when that field is Nothing. Id alone decides equality and the hash code.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> <DMPTableClass("ValdaRex", "WPTAG_TAGS")> _
Public Class Tags
    <DMPIdProperty("TAG_N_ID", 0, False)> _
    Public Overridable Property Id As Integer
    Private _name As String
    Private _viewURL As String
    Private _identifier As String
    Private _qualifier As String
    Private _readers As String

    <DMPProperty("TAG_C_NAME")> _
    Public Overridable Property Name As String
        Get
            ' Nothing & String.Empty gives "", so Name never returns Nothing, and the four string
            ' properties after it never do either.
            Return Me._name & String.Empty
        End Get

        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    <DMPProperty("TAG_C_VIEWURL")> _
    Public Overridable Property ViewURL As String
        Get
            Return Me._viewURL & String.Empty
        End Get

        Set(ByVal value As String)
            Me._viewURL = value
        End Set
    End Property

    <DMPProperty("TAG_N_IDENTIFIER")> _
    Public Overridable Property Identifier As String
        Get
            Return Me._identifier & String.Empty
        End Get

        Set(ByVal value As String)
            Me._identifier = value
        End Set
    End Property

    <DMPProperty("TAG_C_QUALIFIER")> _
    Public Overridable Property Qualifier As String
        Get
            Return Me._qualifier & String.Empty
        End Get

        Set(ByVal value As String)
            Me._qualifier = value
        End Set
    End Property

    <DMPProperty("TAG_C_READERS")> _
    Public Overridable Property Readers As String
        Get
            Return Me._readers & String.Empty
        End Get

        Set(ByVal value As String)
            Me._readers = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only for an argument whose runtime type is exactly Tags and whose Id matches;
    ''' Nothing or any other type gives False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Tags) Then Return False
        If Me.Id = DirectCast(obj, Tags).Id Then Return True _
                                                     Else Return False
    End Function

    ''' <summary>
    ''' The hash is the Id itself, consistent with Equals; tag 12 hashes to 12.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
