' Holds one published copy of a form: its layout, data sources, configuration and execution text,
' plus CRUD and control UI text, a version number, and who published it and when. It exposes part
' of these through IFormConfigInfo, where the interface's Id is filled by InstanceId rather than
' by FormId. The mapped properties carry DMP attributes with PFR_ names under FPFR_PUBLISHED_FORM,
' while FormTitle and IsWorkflowForm carry none. Equality and hashing use InstanceId only.
Option Strict On
Option Explicit On

Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
''' <summary>
''' Serializable covers every private field below, including FormTitle and IsWorkflowForm, which
''' have no mapper tag.
''' </summary>
<Serializable()> <DMPTableClass("SelbeRa", "FPFR_PUBLISHED_FORM")> Public Class PublishedForm
    Implements Lorvavex.Forms.Interfaces.IFormConfigInfo

#Region " Private Members "
    ''' <summary>
    ''' _InstanceId identifies this published record, and _FormId holds the PFR_FOR_N_ID value.
    ''' Nothing here stops several records from sharing one FormId, for instance versions 1 and 2,
    ''' while each keeps its own InstanceId.
    ''' </summary>
    Private _InstanceId As Integer
    Private _FormId As Integer
    Private _Apelido As String
    Private _Version As Integer
    Private _FormLayout As String
    Private _DataSources As String
    Private _Configuration As String
    Private _CRUDSource As String
    Private _ControlUI As String
    Private _GRIDControlUI As String
    Private _DataPublicacao As Nullable(Of DateTime)
    ''' <summary>
    ''' Publicador is a plain Integer here, so an absent publisher reads as 0, whereas Formulario
    ''' can keep Nothing for it.
    ''' </summary>
    Private _Publicador As Integer
    Private _ExecConfig As String
    Private _FormTitle As String
    Private _IsWorkflowForm As Boolean
#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Implements IFormConfigInfo.Id, so callers using the interface see InstanceId, not FormId, as
    ''' the Id.
    ''' </summary>
    <DMPIdProperty("PFR_N_ID")>
    Public Property InstanceId As Integer Implements Interfaces.IFormConfigInfo.Id
        Get
            Return _InstanceId
        End Get
        Set(value As Integer)
            _InstanceId = value
        End Set
    End Property

    ''' <summary>
    ''' FormId is not part of IFormConfigInfo, so only code holding a PublishedForm can read it.
    ''' </summary>
    <DMPProperty("PFR_FOR_N_ID")>
    Public Property FormId As Integer
        Get
            Return _FormId
        End Get
        Set(value As Integer)
            _FormId = value
        End Set
    End Property

    <DMPProperty("PFR_C_APELIDO")>
    Public Property Apelido As String Implements Interfaces.IFormConfigInfo.Apelido
        Get
            Return _Apelido
        End Get
        Set(value As String)
            _Apelido = value
        End Set
    End Property

    ''' <summary>
    ''' Version is a plain number, and nothing in this class assigns or increments it.
    ''' </summary>
    <DMPProperty("PFR_N_VERSION")>
    Public Property Version As Integer
        Get
            Return _Version
        End Get
        Set(value As Integer)
            _Version = value
        End Set
    End Property

    <DMPProperty("PFR_C_LAYOUT")>
    Public Property FormLayout As String Implements Interfaces.IFormConfigInfo.FormLayout
        Get
            Return _FormLayout
        End Get
        Set(value As String)
            _FormLayout = value
        End Set
    End Property


    <DMPProperty("PFR_C_DATASOURCES")>
    Public Property DataSources As String Implements Interfaces.IFormConfigInfo.DataSources
        Get
            Return _DataSources
        End Get
        Set(value As String)
            _DataSources = value
        End Set
    End Property


    <DMPProperty("PFR_C_CONFIGURATION")>
    Public Property Configuration As String Implements Interfaces.IFormConfigInfo.Configuration
        Get
            Return _Configuration
        End Get
        Set(value As String)
            _Configuration = value
        End Set
    End Property

    <DMPProperty("PFR_C_CRUDSOURCE")>
    Public Property CRUDSource As String
        Get
            Return _CRUDSource
        End Get
        Set(value As String)
            _CRUDSource = value
        End Set
    End Property


    <DMPProperty("PFR_C_CONTROLUI")>
    Public Property ControlUI As String
        Get
            Return _ControlUI
        End Get
        Set(value As String)
            _ControlUI = value
        End Set
    End Property


    <DMPProperty("PFR_C_GRIDCONTROLUI")>
    Public Property GRIDControlUI As String
        Get
            Return _GRIDControlUI
        End Get
        Set(value As String)
            _GRIDControlUI = value
        End Set
    End Property

    <DMPProperty("PFR_D_PUBLICACAO")>
    Public Property DataPublicacao As Nullable(Of DateTime)
        Get
            Return _DataPublicacao
        End Get
        Set(value As Nullable(Of DateTime))
            _DataPublicacao = value
        End Set
    End Property

    <DMPProperty("PFR_N_USU_PUBLICADOR")>
    Public Property Publicador As Integer
        Get
            Return _Publicador
        End Get
        Set(value As Integer)
            _Publicador = value
        End Set
    End Property

    <DMPProperty("PFR_C_EXECCONFIG")>
    Public Property ExecConfig As String Implements Interfaces.IFormConfigInfo.ExecConfig
        Get
            Return _ExecConfig
        End Get
        Set(value As String)
            _ExecConfig = value
        End Set
    End Property

    ''' <summary>
    ''' FormTitle has no DMP attribute, and neither does IsWorkflowForm below, unlike every other
    ''' property in this class.
    ''' </summary>
    Public Property FormTitle As String
        Get
            Return _FormTitle
        End Get
        Set(value As String)
            _FormTitle = value
        End Set
    End Property

    Public Property IsWorkflowForm As Boolean Implements Interfaces.IFormConfigInfo.IsWorkflowForm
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
        If obj Is Nothing OrElse obj.GetType IsNot GetType(PublishedForm) Then
            Return False
        Else
            ' Compares InstanceId, so two records with the same FormId but different InstanceIds,
            ' say 7 and 8, are unequal.
            If Me.InstanceId = DirectCast(obj, PublishedForm).InstanceId Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Hashes InstanceId to stay consistent with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return InstanceId.GetHashCode()
    End Function
#End Region

End Class
End Namespace
