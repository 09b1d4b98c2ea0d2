' Holds a form's full record: the same header values as Formulario, plus four text properties for
' layout, data sources, configuration and execution settings. Every field sits behind a plain
' property with no checks, so any string, including Nothing, is stored as given. The class carries
' the same FFOR_FORMULARIO tag and the same FOR_ names as Formulario, and adds FOR_C_LAYOUT,
' FOR_C_DATASOURCES, FOR_C_CONFIGURATION and FOR_C_EXECCONFIG. Equality and hashing rest on Id
' alone.
Option Strict On
Option Explicit On

Imports DrataVia.DataMapper.DMPAttributes


Namespace Objects
''' <summary>
''' Shares its table tag with Formulario but is a separate type, so objects of the two classes never
''' compare equal, even when they have the same Id.
''' </summary>
<Serializable()> <DMPTableClass("SelbeRa", "FFOR_FORMULARIO")> Public Class FormularioConfig
    Implements Interfaces.IFormularioConfig

#Region "Propriedades"
    Private _Id As Integer
    Private _PortalId As Integer
    Private _AreaId As Integer
    Private _Titulo As String
    Private _Apelido As String
    Private _SystemForm As Boolean
    Private _DataPublicacao As Nullable(Of DateTime)
    Private _Publicador As Nullable(Of Integer)
    Private _Editor As Nullable(Of Integer)
    Private _DataEdicao As Nullable(Of DateTime)
    ''' <summary>
    ''' The four String fields from here on hold opaque text. Nothing in this class parses or checks
    ''' their contents.
    ''' </summary>
    Private _FormLayout As String
    Private _DataSources As String
    Private _Configuration As String
    Private _ExecConfig As String
    Private _IsWorkflowForm As Boolean

    ''' <summary>
    ''' This is the key property for the mapper tag and the only value used by Equals and
    ''' GetHashCode. Keep it unchanged while the object is a key in a hash-based collection.
    ''' </summary>
    <DMPIdProperty("FOR_N_CODIGO")>
    Public Property Id As Integer Implements Interfaces.IFormularioConfig.Id
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("FOR_N_POR_N_CODIGO")>
    Public Property PortalId As Integer Implements Interfaces.IFormularioConfig.PortalId
        Get
            Return _PortalId
        End Get
        Set(value As Integer)
            _PortalId = value
        End Set
    End Property

    <DMPProperty("FOR_N_ARE_N_CODIGO")>
    Public Property AreaId As Integer Implements Interfaces.IFormularioConfig.AreaId
        Get
            Return _AreaId
        End Get
        Set(value As Integer)
            _AreaId = value
        End Set
    End Property

    <DMPProperty("FOR_C_TITULO")>
    Public Property Titulo As String Implements Interfaces.IFormularioConfig.Titulo
        Get
            Return _Titulo
        End Get
        Set(value As String)
            _Titulo = value
        End Set
    End Property

    <DMPProperty("FOR_C_APELIDO")>
    Public Property Apelido As String Implements Interfaces.IFormularioConfig.Apelido
        Get
            Return _Apelido
        End Get
        Set(value As String)
            _Apelido = value
        End Set
    End Property

    <DMPProperty("FOR_B_SYSTEMFORM")>
    Public Property SystemForm As Boolean Implements Interfaces.IFormularioConfig.SystemForm
        Get
            Return _SystemForm
        End Get
        Set(value As Boolean)
            _SystemForm = value
        End Set
    End Property

    <DMPProperty("FOR_D_PUBLICACAO")>
    Public Property DataPublicacao As Nullable(Of DateTime) Implements Interfaces.IFormularioConfig.DataPublicacao
        Get
            Return _DataPublicacao
        End Get
        Set(value As Nullable(Of DateTime))
            _DataPublicacao = value
        End Set
    End Property

    <DMPProperty("FOR_N_USU_PUBLICADOR")>
    Public Property Publicador As Nullable(Of Integer) Implements Interfaces.IFormularioConfig.Publicador
        Get
            Return _Publicador
        End Get
        Set(value As Nullable(Of Integer))
            _Publicador = value
        End Set
    End Property

    <DMPProperty("FOR_N_USU_EDITOR")>
    Public Property Editor As Nullable(Of Integer) Implements Interfaces.IFormularioConfig.Editor
        Get
            Return _Editor
        End Get
        Set(value As Nullable(Of Integer))
            _Editor = value
        End Set
    End Property

    <DMPProperty("FOR_D_EDICAO")>
    Public Property DataEdicao As Nullable(Of DateTime) Implements Interfaces.IFormularioConfig.DataEdicao
        Get
            Return _DataEdicao
        End Get
        Set(value As Nullable(Of DateTime))
            _DataEdicao = value
        End Set
    End Property

    <DMPProperty("FOR_C_LAYOUT")>
    Public Property FormLayout As String Implements Interfaces.IFormularioConfig.FormLayout
        Get
            Return _FormLayout
        End Get
        Set(value As String)
            _FormLayout = value
        End Set
    End Property


    <DMPProperty("FOR_C_DATASOURCES")>
    Public Property DataSources As String Implements Interfaces.IFormularioConfig.DataSources
        Get
            Return _DataSources
        End Get
        Set(value As String)
            _DataSources = value
        End Set
    End Property


    <DMPProperty("FOR_C_CONFIGURATION")>
    Public Property Configuration As String Implements Interfaces.IFormularioConfig.Configuration
        Get
            Return _Configuration
        End Get
        Set(value As String)
            _Configuration = value
        End Set
    End Property

    ''' <summary>
    ''' PublishedForm has a property of the same name (PFR_C_EXECCONFIG), as it does for FormLayout,
    ''' DataSources and Configuration.
    ''' </summary>
    <DMPProperty("FOR_C_EXECCONFIG")>
    Public Property ExecConfig As String Implements Interfaces.IFormularioConfig.ExecConfig
        Get
            Return _ExecConfig
        End Get
        Set(value As String)
            _ExecConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Maps to FOR_B_USEWORKFLOW, the same name Formulario uses for its IsWorkflowForm.
    ''' </summary>
    <DMPProperty("FOR_B_USEWORKFLOW")>
    Public Property IsWorkflowForm As Boolean Implements Interfaces.IFormularioConfig.IsWorkflowForm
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
        ' Requires the exact type FormularioConfig, so Nothing, a subclass, or a Formulario with
        ' an equal Id all give False.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(FormularioConfig) Then
            Return False
        Else
            ' For example, two FormularioConfig objects with Id 12 but different FormLayout text
            ' are equal here.
            If Me._Id = DirectCast(obj, FormularioConfig)._Id Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors Equals by hashing only _Id, so equal objects give equal hashes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _Id.GetHashCode()
    End Function

#End Region

End Class
End Namespace
