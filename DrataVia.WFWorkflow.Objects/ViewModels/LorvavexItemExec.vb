' Holds the parameters for starting execution of a workflow item: integer and string identifiers,
' a start type, attachment settings and a sequence of ParamDetail values. The constructor only
' gives AttachmentProvider its default, and every other property is a plain field wrapper with no
' checks.
Namespace ViewModels
<Serializable()>   _
Public Class LorvavexItemExec
    Public Sub New()
        ' Every new instance starts with "FORMS" as provider. Any later assignment to
        ' AttachmentProvider replaces it, including Nothing.
        AttachmentProvider = "FORMS"
    End Sub
    Private _ItemWorkflowId As Integer
    Public Property ItemWorkflowId() As Integer
        Get
            Return _ItemWorkflowId
        End Get
        Set(value As Integer)
            _ItemWorkflowId = value
        End Set
    End Property

    Private _EntryPointIdentifier As String
    Public Property EntryPointIdentifier() As String
        Get
            Return _EntryPointIdentifier
        End Get
        Set(value As String)
            _EntryPointIdentifier = value
        End Set
    End Property

    ''' <summary>
    ''' StartType takes any Integer without a range check and reads 0 until assigned.
    ''' </summary>
    Private _StartType As Integer
    Public Property StartType() As Integer
        Get
            Return _StartType
        End Get
        Set(value As Integer)
            _StartType = value
        End Set
    End Property

    Private _ProcessIdentifier As String
    Public Property ProcessIdentifier() As String
        Get
            Return _ProcessIdentifier
        End Get
        Set(value As String)
            _ProcessIdentifier = value
        End Set
    End Property

    Private _AttachmentProvider As String
    Public Property AttachmentProvider() As String
        Get
            Return _AttachmentProvider
        End Get
        Set(value As String)
            _AttachmentProvider = value
        End Set
    End Property


    Private _AttachmentAlias As String
    Public Property AttachmentAlias() As String
        Get
            Return _AttachmentAlias
        End Get
        Set(value As String)
            _AttachmentAlias = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's sequence reference, so a deferred query assigned here is
    ''' re-evaluated each time ParamData is enumerated. It stays Nothing until set.
    ''' </summary>
    Private _ParamData As IEnumerable(Of ParamDetail)
    Public Property ParamData() As IEnumerable(Of ParamDetail)
        Get
            Return _ParamData
        End Get
        Set(value As IEnumerable(Of ParamDetail))
            _ParamData = value
        End Set
    End Property
End Class
End Namespace
