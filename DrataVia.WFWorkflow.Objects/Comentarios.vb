' Defines data-mapper entities for workflow messages and per-user reader records, each bound to a
' table in the WFWorkflow schema through DMPAttributes on the class and its properties. Mensagens
' and MensagemLeitores are the active records. MensagensFinalizadas and MensagemLeitoresFinalizado
' map the same columns to separate finished tables and add copy constructors that build a finished
' record from an active one. MensagemLeitores pairs a UserId and a MessageId with four Boolean
' flags. All four classes compare and hash on Id alone, and Id is virtual, so equality and hashing
' follow whichever Id override the runtime type declares.
Imports DrataVia.DataMapper

''' <summary>
''' A plain property bag: each property reads and writes its own private field with no validation,
''' and its DMPProperty or DMPIdProperty attribute names the column it maps to.
''' </summary>
<DMPAttributes.DMPTableClass("WFWorkflow","WIMG_ITEM_MESSAGE")>
<Serializable()>
Public Class Mensagens

#Region "Member Variables"
    Private _Id As Integer
    ''' <summary>
    ''' Nullable, so a message can hold no item process; the plain Integer fields read 0 when never
    ''' assigned.
    ''' </summary>
    Private _ItemProcessId As Integer?
    Private _Subject As String
    Private _Message As String
    Private _SenderId As Integer
    Private _SenderStep As String
    Private _Recipient As String
    Private _CarbonCopy As String
    Private _DateCreated As DateTime
    Private _ParentId As Integer
    Private _ProcessId As Integer
#End Region
#Region "Properties"

    ''' <summary>
    ''' Overridable so the finished subclass can replace it with a mapping on the same column whose
    ''' third attribute argument is True instead of False.
    ''' </summary>
    <DMPAttributes.DMPIdProperty("IMG_N_ID", 0, False)>
    Public Overridable Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_IPR_N_CODIGO")>
    Public Overridable Property ItemProcessId As Integer?
        Get
            Return _ItemProcessId
        End Get
        Set(value As Integer?)
            _ItemProcessId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_C_SUBJECT")>
    Public Overridable Property Subject As String
        Get
            Return _Subject
        End Get
        Set(value As String)
            _Subject = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_C_MESSAGE")>
    Public Overridable Property [Message] As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_N_SENDER")>
    Public Overridable Property SenderId As Integer
        Get
            Return _SenderId
        End Get
        Set(value As Integer)
            _SenderId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_C_SENDERSTEP")>
    Public Overridable Property SenderStep As String
        Get
            Return _SenderStep
        End Get
        Set(value As String)
            _SenderStep = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_C_RECIPIENT")>
    Public Overridable Property Recipient As String
        Get
            Return _Recipient
        End Get
        Set(value As String)
            _Recipient = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_C_CARBONCOPY")>
    Public Overridable Property CarbonCopy As String
        Get
            Return _CarbonCopy
        End Get
        Set(value As String)
            _CarbonCopy = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_D_DATECREATED")>
    Public Overridable Property DateCreated As DateTime
        Get
            Return _DateCreated
        End Get
        Set(value As DateTime)
            _DateCreated = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_IMG_N_ID")>
    Public Overridable Property ParentId As Integer
        Get
            Return _ParentId
        End Get
        Set(value As Integer)
            _ParentId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMG_PRO_N_CODIGO")>
    Public Overridable Property ProcessId As Integer
        Get
            Return _ProcessId
        End Get
        Set(value As Integer)
            _ProcessId = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Equality depends only on Id, so two new instances that both still have Id 0 compare equal
    ''' even if every other field differs. The argument must be a non-null Mensagens or subclass;
    ''' DirectCast raises InvalidCastException for other types.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim DefaultEquals As Boolean = Me.Id = DirectCast(obj, Mensagens).Id

        Return DefaultEquals
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Matches Equals because both read Id, and Me.Id dispatches to a subclass override, so a
        ' MensagensFinalizadas hashes on its own Id field.
        Return Id.GetHashCode()
    End Function

End Class

<DMPAttributes.DMPTableClass("WFWorkflow","WIMG_ITEM_MESSAGE_FINALIZADO")>
<Serializable()>
Public Class MensagensFinalizadas
    Inherits Mensagens


#Region "Member Variables"
    ''' <summary>
    ''' Separate from the base class's _Id; because Id is overridden below, reads and writes of Id
    ''' reach this field and no longer reach the inherited one.
    ''' </summary>
    Private _Id As Integer
#End Region

#Region "Contructors"
    ''' <summary>
    ''' Kept alongside the copy constructor because declaring any constructor removes the implicit
    ''' parameterless one.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies all eleven mapped properties from an active message, so the finished row keeps the
    ''' same Id. Id goes into this class's own field, while the other ten land in the inherited
    ''' fields.
    ''' </summary>
    Public Sub New(ByVal activeMessage As Mensagens)
        Id = activeMessage.Id
        CarbonCopy = activeMessage.CarbonCopy
        DateCreated = activeMessage.DateCreated
        ItemProcessId = activeMessage.ItemProcessId
        Message = activeMessage.Message
        ParentId = activeMessage.ParentId
        Recipient = activeMessage.Recipient
        SenderId = activeMessage.SenderId
        SenderStep = activeMessage.SenderStep
        Subject = activeMessage.Subject
        ProcessId = activeMessage.ProcessId
    End Sub
#End Region


#Region "Properties"
    <DMPAttributes.DMPIdProperty("IMG_N_ID", 0, True)>
    Public Overrides Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Casts to MensagensFinalizadas, so a plain Mensagens argument raises InvalidCastException,
    ''' even though the base Equals accepts a MensagensFinalizadas argument. Hashing is inherited
    ''' and still keyed on the overridden Id.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim DefaultEquals As Boolean = Me.Id = DirectCast(obj, MensagensFinalizadas).Id

        Return DefaultEquals
    End Function
End Class

<DMPAttributes.DMPTableClass("WFWorkflow","WIMR_ITEM_MESSAGE_READERS")>
<Serializable()>
Public Class MensagemLeitores

#Region "MemberVariables"
    Private _Id As Integer
    Private _UserId As Integer
    Private _MessageId As Integer
    ''' <summary>
    ''' [Boolean] is the escaped keyword and is the same type as Boolean; all four flags read False
    ''' until assigned.
    ''' </summary>
    Private _IsRecipient As Boolean
    Private _Read As Boolean
    Private _Liked As Boolean
    Private _Flagged As Boolean
#End Region

    <DMPAttributes.DMPIdProperty("IMR_N_ID", 0, False)>
    Public Overridable Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_USR_N_ID")>
    Public Overridable Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(value As Integer)
            _UserId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_IMG_N_ID")>
    Public Overridable Property MessageId As Integer
        Get
            Return _MessageId
        End Get
        Set(value As Integer)
            _MessageId = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_B_ISRECIPIENT")>
    Public Overridable Property IsRecipient As [Boolean]
        Get
            Return _IsRecipient
        End Get
        Set(value As [Boolean])
            _IsRecipient = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_B_READ")>
    Public Overridable Property [Read] As [Boolean]
        Get
            Return _Read
        End Get
        Set(value As [Boolean])
            _Read = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_B_LIKED")>
    Public Overridable Property Liked As [Boolean]
        Get
            Return _Liked
        End Get
        Set(value As [Boolean])
            _Liked = value
        End Set
    End Property

    <DMPAttributes.DMPProperty("IMR_B_FLAGGED")>
    Public Overridable Property Flagged As [Boolean]
        Get
            Return _Flagged
        End Get
        Set(value As [Boolean])
            _Flagged = value
        End Set
    End Property

    ''' <summary>
    ''' Same Id-only equality as Mensagens: the argument must be a non-null MensagemLeitores or
    ''' subclass, and two unsaved rows with Id 0 are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim DefaultEquals As Boolean = Me.Id = DirectCast(obj, MensagemLeitores).Id

        Return DefaultEquals
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id.GetHashCode()
    End Function

End Class

<DMPAttributes.DMPTableClass("WFWorkflow","WIMR_ITEM_MSG_RDRS_FIM")>
<Serializable()>
Public Class MensagemLeitoresFinalizado
    Inherits MensagemLeitores

#Region "Member Variables"
    ''' <summary>
    ''' Own backing field for the overridden Id, distinct from the inherited _Id.
    ''' </summary>
    Private _Id As Integer
#End Region

    ''' <summary>
    ''' Same column as the base Id, with the third attribute argument set to True, as on
    ''' MensagensFinalizadas.
    ''' </summary>
    <DMPAttributes.DMPIdProperty("IMR_N_ID", 0, True)>
    Public Overrides Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

#Region "Constructors"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies all seven properties, Id included, so the finished reader row keeps the active row's
    ''' identity, its user and message references, and its flags.
    ''' </summary>
    Public Sub New(ByVal activeMessageReader As MensagemLeitores)
        Id = activeMessageReader.Id
        IsRecipient = activeMessageReader.IsRecipient
        MessageId = activeMessageReader.MessageId
        Read = activeMessageReader.Read
        UserId = activeMessageReader.UserId
        Liked = activeMessageReader.Liked
        Flagged = activeMessageReader.Flagged
    End Sub
#End Region

    ''' <summary>
    ''' Requires a MensagemLeitoresFinalizado argument; comparing against a plain MensagemLeitores
    ''' raises InvalidCastException.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim DefaultEquals As Boolean = Me.Id = DirectCast(obj, MensagemLeitoresFinalizado).Id

        Return DefaultEquals
    End Function
End Class
