' Defines the column-mapped state behind EtapaItem and exposes it through IStepExecution. Several
' mapped properties implement an interface member under a different name, and a second unmapped
' property carrying the interface's name shares the same backing field, so a write through either
' name is seen by both. SubProcessStart, BaseSubProcess and LoopReturn have no column or field of
' their own and go through the inherited metadata helpers. Creation is a view over DataInicio.
' Equality and hashing key on Id, but Equals only matches EtapaItem instances.
Imports DrataVia.WFWorkflow.Objects.Abstractions
<Serializable()>
Public Class EtapaItemBase
    Inherits MetadataObject
    Implements IStepExecution

    Private _Id As Integer
    ''' <summary>
    ''' Implements IStepExecution.Id directly, with no alias property, and is the only input to
    ''' Equals, GetHashCode and IdCrypt.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPIdProperty("ETI_N_CODIGO", 0, False)> Public Overridable Property Id As Integer Implements IStepExecution.Id
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Private _ItemProcessoId As Integer
    ''' <summary>
    ''' Mapped, but it has no IStepExecution counterpart.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_IPR_N_CODIGO", 0, Nothing, False, False)> Public Overridable Property ItemProcessoId As Integer
        Get
            Return _ItemProcessoId
        End Get
        Set(value As Integer)
            _ItemProcessoId = value
        End Set
    End Property

    Private _EtapaId As Integer
    ''' <summary>
    ''' IStepExecution.StepId is bound to this EtapaId property, not to the StepId property below,
    ''' so interface callers run EtapaId's accessors and a subclass override of StepId is never
    ''' reached through the interface.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_ETA_N_CODIGO", 0, Nothing, False, False)> Public Overridable Property EtapaId As Integer Implements IStepExecution.StepId
        Get
            Return _EtapaId
        End Get
        Set(value As Integer)
            _EtapaId = value
        End Set
    End Property

    ''' <summary>
    ''' The IStepExecution name of EtapaId. Not mapped: queries name "EtapaId".
    ''' </summary>
    Public Overridable Property StepId As Integer
        Get
            Return _EtapaId
        End Get
        Set(value As Integer)
            _EtapaId = value
        End Set
    End Property

    Private _UsuVinculado As Integer
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_USU_VINCULADO", 0, Nothing, False, False)> Public Overridable Property UsuVinculado As Integer Implements IStepExecution.AttachedUserId
        Get
            Return _UsuVinculado
        End Get
        Set(value As Integer)
            _UsuVinculado = value
        End Set
    End Property

    ''' <summary>
    ''' The IStepExecution name of UsuVinculado. Not mapped: queries name "UsuVinculado".
    ''' </summary>
    Public Overridable Property AttachedUserId As Integer
        Get
            Return _UsuVinculado
        End Get
        Set(value As Integer)
            _UsuVinculado = value
        End Set
    End Property

    Private _ListaEdicao As String
    ''' <summary>
    ''' ListaEdicao is backed by the ETI_C_LISTAEDICAO column; Assignees is its interface name.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_C_LISTAEDICAO", 100, Nothing, False, False)> Public Overridable Property ListaEdicao As String Implements IStepExecution.Assignees
        Get
            Return _ListaEdicao
        End Get
        Set(value As String)
            _ListaEdicao = value
        End Set
    End Property

    ''' <summary>
    ''' The IStepExecution name of ListaEdicao. Not mapped: queries name "ListaEdicao".
    ''' </summary>
    Public Overridable Property Assignees As String
        Get
            Return _ListaEdicao
        End Get
        Set(value As String)
            _ListaEdicao = value
        End Set
    End Property

    Private _Gestores As String
    ''' <summary>
    ''' Has no interface counterpart and no alias; it is reachable only by its own name.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_C_GESTORES", 0, Nothing, False, False)> Public Overridable Property Gestores As String
        Get
            Return _Gestores
        End Get
        Set(value As String)
            _Gestores = value
        End Set
    End Property

    Private _UsuCriador As Integer
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_USU_CRIADOR", 0, Nothing, False, False)> Public Overridable Property UsuCriador As Integer Implements IStepExecution.Creator
        Get
            Return _UsuCriador
        End Get
        Set(value As Integer)
            _UsuCriador = value
        End Set
    End Property

    ''' <summary>
    ''' The IStepExecution name of UsuCriador. Not mapped: queries name "UsuCriador".
    ''' </summary>
    Public Overridable Property Creator As Integer
        Get
            Return _UsuCriador
        End Get
        Set(value As Integer)
            _UsuCriador = value
        End Set
    End Property

    Private _UserPriority As Short
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_USERPRIORITY", 0, Nothing, False, False)> Public Overridable Property UserPriority As Short
        Get
            Return _UserPriority
        End Get
        Set(value As Short)
            _UserPriority = value
        End Set
    End Property

    Private _Enabled As Boolean
    ''' <summary>
    ''' The field starts as False, but the constructor sets it to True, so a new item starts enabled
    ''' unless it is changed afterwards.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_N_ENABLED", 0, Nothing, False, False)> Public Overridable Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Private _DataInicio As Nullable(Of DateTime)
    <DataMapper.DMPAttributes.DMPProperty("ETI_D_INICIO", 0, Nothing, False, False)> Public Overridable Property DataInicio As Nullable(Of DateTime)
        Get
            Return _DataInicio
        End Get
        Set(value As Nullable(Of DateTime))
            _DataInicio = value
        End Set
    End Property

    Private _Deadline As Nullable(Of DateTime)
    <DataMapper.DMPAttributes.DMPProperty("ETI_D_DEADLINE", 0, Nothing, False, False)> Public Overridable Property Deadline As Nullable(Of DateTime)
        Get
            ' Deadline and DataInicio are Nullable; an unset value reads HasValue = False.
            Return _Deadline
        End Get
        Set(value As Nullable(Of DateTime))
            _Deadline = value
        End Set
    End Property

    Private _SubProcessId As Integer
    ''' <summary>
    ''' SubProcessId (RequestSequenceId in IStepExecution) reads and writes the ETI_ISP_N_ID column.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_ISP_N_ID", 0, Nothing, False, False)> Public Overridable Property SubProcessId As Integer Implements IStepExecution.RequestSequenceId
        Get
            Return _SubProcessId
        End Get
        Set(value As Integer)
            _SubProcessId = value
        End Set
    End Property

    ''' <summary>
    ''' The IStepExecution name of SubProcessId. Not mapped: queries name "SubProcessId".
    ''' </summary>
    Public Overridable Property RequestSequenceId As Integer
        Get
            Return _SubProcessId
        End Get
        Set(value As Integer)
            _SubProcessId = value
        End Set
    End Property

    Private _ApelidoEtapa As String
    <DataMapper.DMPAttributes.DMPProperty("ETI_C_APELIDOETAPA", 0, Nothing, False, False)> Public Overridable Property ApelidoEtapa As String
        Get
            Return _ApelidoEtapa
        End Get
        Set(value As String)
            _ApelidoEtapa = value
        End Set
    End Property

    Public Sub New()
        ' MyBase.New runs first so the MetadataObject part is set up before this class's own
        ' state; Users then gets an empty list so callers can add editors without a null check.
        MyBase.New
        Users = New List(Of EtapaItemEditors)()
        ' Enabled is Overridable, so this assignment goes through a subclass's override, if there
        ' is one, during construction.
        Enabled = True
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' True only when this instance and obj are both EtapaItem (or derived from it) with the
        ' same Id; an instance that is not an EtapaItem equals nothing, not even itself, because
        ' TypeOf Me Is EtapaItem fails.
        Return obj IsNot Nothing AndAlso TypeOf Me Is EtapaItem AndAlso TypeOf obj Is EtapaItem AndAlso CType(obj, EtapaItem).Id = Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash is Id, so EtapaItem instances that compare equal hash alike.
        Return Id
    End Function

    Private _Users As IList(Of EtapaItemEditors)
    ''' <summary>
    ''' Excluded from JSON and carrying no mapping attribute; the setter accepts Nothing, which
    ''' undoes the constructor's empty list.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> Public Overridable Property Users() As IList(Of EtapaItemEditors)
        Get
            Return _Users
        End Get
        Set(ByVal value As IList(Of EtapaItemEditors))
            _Users = value
        End Set
    End Property

    Private _EtapaSla As EtapaSla
    <DataMapper.DMPAttributes.DMPManyToOneAttribute(GetType(EtapaSla), "ETI_N_ETS_N_CODIGO", DataMapper.DMPAttributes.DMPCascade.None, False, False)> Public Overridable Property EtapaSla() As EtapaSla
        Get
            Return _EtapaSla
        End Get
        Set(ByVal value As EtapaSla)
            _EtapaSla = value
        End Set
    End Property

    Private _UsersArray As Integer()
    ''' <summary>
    ''' Unmapped and independent of Users; updating one does not update the other.
    ''' </summary>
    Public Overridable Property UsersArray() As Integer()
        Get
            Return _UsersArray
        End Get
        Set(ByVal value As Integer())
            _UsersArray = value
        End Set
    End Property

    Private _SlaInfo As EtapaSla
    ''' <summary>
    ''' A second, unmapped EtapaSla slot beside the mapped EtapaSla property; nothing here copies
    ''' one into the other.
    ''' </summary>
    Public Overridable Property SlaInfo() As EtapaSla
        Get
            Return _SlaInfo
        End Get
        Set(ByVal value As EtapaSla)
            _SlaInfo = value
        End Set
    End Property

    Private _Metadados As String
    ''' <summary>
    ''' Overrides the base Metadados so the metadata text maps to ETI_C_METADATA and is left out of
    ''' JSON output.
    ''' </summary>
    <DataMapper.DMPAttributes.DMPProperty("ETI_C_METADATA", 0, Nothing, False, False)>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Overrides Property Metadados As String
        Get
            Return _Metadados
        End Get
        Set(value As String)
            _Metadados = value
        End Set
    End Property

    Public Overridable Property SubProcessStart As Integer
        Get
            ' Not a column: the getter reads the key "SubProcessStart" through GetMetaValue,
            ' passing 1, and the setter writes the same key, so the two key strings must stay
            ' identical or a write would never be read back.
            Return GetMetaValue("SubProcessStart", 1)
        End Get
        Set(value As Integer)
            SetMetaValue("SubProcessStart", value)
        End Set
    End Property

    Public Overridable Property BaseSubProcess As Integer
        Get
            ' Same metadata pattern under the key "BaseSubProcess", with 0 passed to the getter.
            Return GetMetaValue("BaseSubProcess", 0)
        End Get
        Set(value As Integer)
            SetMetaValue("BaseSubProcess", value)
        End Set
    End Property

    Public Overridable Property LoopReturn As Boolean
        Get
            ' Same pattern under the key "LoopReturn", passing False to the getter.
            Return GetMetaValue("LoopReturn", False)
        End Get
        Set(value As Boolean)
            SetMetaValue("LoopReturn", value)
        End Set
    End Property

    Public Overridable ReadOnly Property IdCrypt As String
        Get
            ' Recomputed from Id through Library.Encryption.EncNumber on every read; nothing is
            ' cached or stored, so the result changes whenever Id does.
            Return Library.Encryption.EncNumber(Id)
        End Get
    End Property

    Public Overridable Property Creation As Date Implements IStepExecution.Creation
        Get
            ' Reads DataInicio.Value, which throws InvalidOperationException when DataInicio has
            ' no value, so set DataInicio or Creation before reading it.
            Return DataInicio.Value
        End Get
        Set(value As Date)
            ' Writing Creation always leaves DataInicio holding a value, because the Date is
            ' wrapped in a new Nullable.
            DataInicio = New Nullable(Of Date)(value)
        End Set
    End Property

    Public Overridable Property Identifier As String Implements IStepExecution.Identifier
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property RequestId As Integer Implements IStepExecution.RequestId
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Integer)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property FlowId As Integer Implements IStepExecution.FlowId
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Integer)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property SequenceId As Integer Implements IStepExecution.SequenceId
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Integer)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property IsUserFlagged As Boolean Implements IStepExecution.IsUserFlagged
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property IsStartStep As Boolean Implements IStepExecution.IsStartStep
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable Property AssigneeIds As IEnumerable(Of Integer) Implements IStepExecution.AssigneeIds
        Get
            Throw New NotImplementedException
        End Get
        Set(value As IEnumerable(Of Integer))
            Throw New NotImplementedException
        End Set
    End Property

    Public Overridable ReadOnly Property Status As ExecutionStatus Implements IStepExecution.Status
        Get
            Throw New NotImplementedException
        End Get
    End Property
End Class
