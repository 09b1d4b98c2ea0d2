' Describes a portal module: its id, owner, GUID, name, category, component and the Interactive
' and LocalOnly flags, named against WPMOD_MODULE by DataMapper attributes. Each string property
' pairs a private backing field with a getter that never returns Nothing. Id alone decides both
' equality and the hash code.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> <DMPTableClass("ValdaRex", "WPMOD_MODULE")> _
Public Class PortalModule
    <DMPIdProperty("MOD_N_ID", 0, False)> _
    Public Overridable Property Id As Integer
    ''' <summary>
    ''' These fields may hold Nothing, which the getters below hide.
    ''' </summary>
    Private _owner As String
    Private _guid As String
    Private _name As String
    Private _category As String
    Private _component As String

    <DMPProperty("MOD_C_OWNER")> _
    Public Overridable Property Owner As String
        Get
            ' Nothing & String.Empty evaluates to "", so an unset Owner reads as an empty string;
            ' the other string getters repeat this.
            Return Me._owner & String.Empty
        End Get

        Set(ByVal value As String)
            Me._owner = value
        End Set
    End Property

    <DMPProperty("MOD_C_GUID")> _
    Public Overridable Property Guid As String
        Get
            Return Me._guid & String.Empty
        End Get

        Set(ByVal value As String)
            Me._guid = value
        End Set
    End Property

    <DMPProperty("MOD_C_NAME")> _
    Public Overridable Property Name As String
        Get
            Return Me._name & String.Empty
        End Get

        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    <DMPProperty("MOD_C_CATEGORY")> _
    Public Overridable Property Category As String
        Get
            Return Me._category & String.Empty
        End Get

        Set(ByVal value As String)
            Me._category = value
        End Set
    End Property

    <DMPProperty("MOD_C_COMPONENT")> _
    Public Overridable Property Component As String
        Get
            Return Me._component & String.Empty
        End Get

        Set(ByVal value As String)
            Me._component = value
        End Set
    End Property

    <DMPProperty("MOD_N_INTERACTIVE")> _
    Public Overridable Property Interactive As Boolean
    <DMPProperty("MOD_N_LOCALONLY")> _
    Public Overridable Property LocalOnly As Boolean

    ''' <summary>
    ''' Only an argument whose runtime type is exactly PortalModule can be equal, so two modules
    ''' with Id 5 match even if their names differ.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(PortalModule) Then Return False
        If Me.Id = DirectCast(obj, PortalModule).Id Then Return True _
                                    Else Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
