' Holds one form's header record as plain get/set properties, each backed by a private field, with
' no logic in the setters. The class and every property carry DMP attributes naming
' FFOR_FORMULARIO and a FOR_-prefixed name, for the DrataVia data mapper imported here. Identity
' rests on Id alone: Equals and GetHashCode both read _Id, so sets and dictionaries treat two
' objects with the same Id as one.
Option Strict On
Option Explicit On

Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
''' <summary>
''' Serializable lets .NET serialization copy instances through all the private fields below.
''' FormularioConfig carries the same table tag with more fields.
''' </summary>
<Serializable()> <DMPTableClass("SelbeRa", "FFOR_FORMULARIO")> Public Class Formulario
    Implements Interfaces.IFormulario

#Region "Propriedades"
    Private _Id As Integer
    Private _PortalId As Integer
    Private _AreaId As Integer
    Private _Titulo As String
    Private _Apelido As String
    Private _SystemForm As Boolean
    ''' <summary>
    ''' The publication and edit fields are Nullable, so a form that was never published or edited
    ''' can hold Nothing rather than a default date or user number.
    ''' </summary>
    Private _DataPublicacao As Nullable(Of DateTime)
    Private _Publicador As Nullable(Of Integer)
    Private _Editor As Nullable(Of Integer)
    Private _DataEdicao As Nullable(Of DateTime)
    Private _IsWorkflowForm As Boolean

    ''' <summary>
    ''' DMPIdProperty, not DMPProperty, marks this as the key name. It is also the only value Equals
    ''' and GetHashCode compare.
    ''' </summary>
    <DMPIdProperty("FOR_N_CODIGO")>
    Public Property Id As Integer Implements Interfaces.IFormulario.Id
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("FOR_N_POR_N_CODIGO")>
    Public Property PortalId As Integer Implements Interfaces.IFormulario.PortalId
        Get
            Return _PortalId
        End Get
        Set(value As Integer)
            _PortalId = value
        End Set
    End Property

    <DMPProperty("FOR_N_ARE_N_CODIGO")>
    Public Property AreaId As Integer Implements Interfaces.IFormulario.AreaId
        Get
            Return _AreaId
        End Get
        Set(value As Integer)
            _AreaId = value
        End Set
    End Property

    <DMPProperty("FOR_C_TITULO")>
    Public Property Titulo As String Implements Interfaces.IFormulario.Titulo
        Get
            Return _Titulo
        End Get
        Set(value As String)
            _Titulo = value
        End Set
    End Property

    <DMPProperty("FOR_C_APELIDO")>
    Public Property Apelido As String Implements Interfaces.IFormulario.Apelido
        Get
            Return _Apelido
        End Get
        Set(value As String)
            _Apelido = value
        End Set
    End Property

    <DMPProperty("FOR_B_SYSTEMFORM")>
    Public Property SystemForm As Boolean Implements Interfaces.IFormulario.SystemForm
        Get
            Return _SystemForm
        End Get
        Set(value As Boolean)
            _SystemForm = value
        End Set
    End Property

    <DMPProperty("FOR_D_PUBLICACAO")>
    Public Property DataPublicacao As Nullable(Of DateTime) Implements Interfaces.IFormulario.DataPublicacao
        Get
            Return _DataPublicacao
        End Get
        Set(value As Nullable(Of DateTime))
            _DataPublicacao = value
        End Set
    End Property

    <DMPProperty("FOR_N_USU_PUBLICADOR")>
    Public Property Publicador As Nullable(Of Integer) Implements Interfaces.IFormulario.Publicador
        Get
            Return _Publicador
        End Get
        Set(value As Nullable(Of Integer))
            _Publicador = value
        End Set
    End Property

    <DMPProperty("FOR_N_USU_EDITOR")>
    Public Property Editor As Nullable(Of Integer) Implements Interfaces.IFormulario.Editor
        Get
            Return _Editor
        End Get
        Set(value As Nullable(Of Integer))
            _Editor = value
        End Set
    End Property

    <DMPProperty("FOR_D_EDICAO")>
    Public Property DataEdicao As Nullable(Of DateTime) Implements Interfaces.IFormulario.DataEdicao
        Get
            Return _DataEdicao
        End Get
        Set(value As Nullable(Of DateTime))
            _DataEdicao = value
        End Set
    End Property

    <DMPProperty("FOR_B_USEWORKFLOW")>
    Public Property IsWorkflowForm As Boolean Implements Interfaces.IFormulario.IsWorkflowForm
        Get
            Return _IsWorkflowForm
        End Get
        Set(value As Boolean)
            _IsWorkflowForm = value
        End Set
    End Property
#End Region

#Region " Overides "
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The runtime type must be exactly Formulario, so a derived instance compares unequal, and
        ' so does a FormularioConfig with the same Id. Nothing is never equal.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Formulario) Then
            Return False
        Else
            ' Only the Id is compared. Two objects that differ in title or dates but both have Id
            ' 5 are equal, and two new objects still at Id 0 are equal too.
            If Me._Id = DirectCast(obj, Formulario)._Id Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Hashes the same field Equals compares, so equal objects land in one bucket. Changing Id
    ''' while the object sits in a hash-based collection leaves it filed under its old hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _Id.GetHashCode()
    End Function

#End Region


End Class
End Namespace
