' Holds the fields shared by ItemSubprocess and ItemSubprocessFinished, each of which adds only
' its own table and Id mapping. Column-backed properties read and write private fields. ItemName,
' ItemColor, ItemStatus, Param1 to Param10 and Antecessors have no fields of their own: they go
' through the inherited GetMetaValue and SetMetaValue under fixed string keys. Identifier and
' Title fall back on each other when blank. Equality and hashing use only the abstract Id.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
Public MustInherit Class ItemSubprocessBase
    Inherits MetadataObject
    Implements Interfaces.IWSubprocess

    Private _ItemProcessId As Integer
    Private _ParentSubprocessId As Integer
    Private _ActivityId As Integer
    Private _Identifier As String
    Private _Title As String
    Private _IsLoopItem As Boolean
    Private _MetaDados As String
    Private _Scope As String

    ''' <summary>
    ''' Left abstract so each subclass can put its own identity-column attribute on it. GetHashCode
    ''' and Equals below depend on it.
    ''' </summary>
    Public MustOverride Property Id As Integer Implements Interfaces.IWSubprocess.Id

    <DMPProperty("ISP_N_IPR_N_CODIGO")>
    Public Property ItemProcessId As Integer Implements Interfaces.IWSubprocess.ItemProcessId
        Get
            Return _ItemProcessId
        End Get
        Set(value As Integer)
            _ItemProcessId = value
        End Set
    End Property

    <DMPProperty("ISP_N_PARENTISP_ID")>
    Public Property ParentSubprocessId As Integer Implements Interfaces.IWSubprocess.ParentSubprocessId
        Get
            Return _ParentSubprocessId
        End Get
        Set(value As Integer)
            _ParentSubprocessId = value
        End Set
    End Property

    <DMPProperty("ISP_ATV_N_CODIGO")>
    Public Property ActivityId As Integer Implements Interfaces.IWSubprocess.ActivityId
        Get
            Return _ActivityId
        End Get
        Set(value As Integer)
            _ActivityId = value
        End Set
    End Property

    <DMPProperty("ISP_C_IDENTIFIER")>
    Public Property Identifier As String Implements Interfaces.IWSubprocess.Identifier
        Get
            ' Falls back to the title when the stored identifier is Nothing, empty or whitespace.
            ' For example, _Identifier "  " and _Title "Review" returns "Review". If both are
            ' blank, the raw _Title comes back, possibly Nothing.
            If String.IsNullOrWhiteSpace(_Identifier) Then
                Return _Title
            End If
            Return _Identifier
        End Get
        Set(value As String)
            ' Stores the raw value. A blank identifier set here still reads back as the title.
            _Identifier = value
        End Set
    End Property

    <DMPProperty("ISP_C_TITLE")>
    Public Property Title As String Implements Interfaces.IWSubprocess.Title
        Get
            ' Mirrors Identifier: a blank title reads as the identifier. For example, _Title
            ' Nothing with _Identifier "SP1" gives "SP1". Each getter reads the other's field, not
            ' its property, so the two never recurse.
            If String.IsNullOrWhiteSpace(_Title) Then
                Return _Identifier
            End If
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    <DMPProperty("ISP_N_LOOPITEM")>
    Public Property IsLoopItem As Boolean Implements Interfaces.IWSubprocess.IsLoopItem
        Get
            Return _IsLoopItem
        End Get
        Set(value As Boolean)
            _IsLoopItem = value
        End Set
    End Property

    <DMPProperty("ISP_C_METADATA")>
    Public Overrides Property Metadados As String
        Get
            Return _MetaDados
        End Get
        Set(value As String)
            _MetaDados = value
        End Set
    End Property

    <DMPProperty("ISP_NOD_C_SCOPE")>
    Public Property Scope As String Implements Interfaces.IWSubprocess.Scope
        Get
            Return _Scope
        End Get
        Set(value As String)
            _Scope = value
        End Set
    End Property

    ''' <summary>
    ''' Title already falls back to the identifier, so Identifier is reached only when both fields
    ''' are blank. Identifier then returns the raw _Title. For example, _Title "" with _Identifier
    ''' Nothing makes Title return Nothing, and then Identifier returns "".
    ''' </summary>
    Public Function GetTitle() As String Implements Interfaces.IWSubprocess.GetTitle
        If (String.IsNullOrWhiteSpace(Title)) Then
            Return Identifier
        End If
        Return Title
    End Function

    Public ReadOnly Property Antecessors As String
        Get
            ' Read-only. It passes String.Empty as the fallback to GetMetaValue and calls ToString
            ' on whatever comes back.
            Return GetMetaValue("Antecessors", String.Empty).ToString()
        End Get
    End Property

    ''' <summary>
    ''' Keeps no field. It reads and writes the metadata entry keyed "ItemName", passing
    ''' String.Empty as the read fallback. ItemColor, ItemStatus and Param1 to Param10 below follow
    ''' the same pattern, each keyed by its own name.
    ''' </summary>
    Public Property ItemName As String Implements Interfaces.IWSubprocess.ItemName
        Get
            Return GetMetaValue("ItemName", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("ItemName", value)
        End Set
    End Property

    Public Property ItemColor As String Implements Interfaces.IWSubprocess.ItemColor
        Get
            Return GetMetaValue("ItemColor", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("ItemColor", value)
        End Set
    End Property

    Public Property ItemStatus As String Implements Interfaces.IWSubprocess.ItemStatus
        Get
            Return GetMetaValue("ItemStatus", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("ItemStatus", value)
        End Set
    End Property

    ''' <summary>
    ''' Each ParamN property uses the metadata key of the same name. A key typed differently in the
    ''' getter and the setter would make reads miss values just written.
    ''' </summary>
    Public Property Param1 As String Implements Interfaces.IWSubprocess.Param1
        Get
            Return GetMetaValue("Param1", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param1", value)
        End Set
    End Property

    Public Property Param2 As String Implements Interfaces.IWSubprocess.Param2
        Get
            Return GetMetaValue("Param2", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param2", value)
        End Set
    End Property

    Public Property Param3 As String Implements Interfaces.IWSubprocess.Param3
        Get
            Return GetMetaValue("Param3", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param3", value)
        End Set
    End Property

    Public Property Param4 As String Implements Interfaces.IWSubprocess.Param4
        Get
            Return GetMetaValue("Param4", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param4", value)
        End Set
    End Property

    Public Property Param5 As String Implements Interfaces.IWSubprocess.Param5
        Get
            Return GetMetaValue("Param5", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param5", value)
        End Set
    End Property

    Public Property Param6 As String Implements Interfaces.IWSubprocess.Param6
        Get
            Return GetMetaValue("Param6", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param6", value)
        End Set
    End Property

    Public Property Param7 As String Implements Interfaces.IWSubprocess.Param7
        Get
            Return GetMetaValue("Param7", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param7", value)
        End Set
    End Property

    Public Property Param8 As String Implements Interfaces.IWSubprocess.Param8
        Get
            Return GetMetaValue("Param8", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param8", value)
        End Set
    End Property

    Public Property Param9 As String Implements Interfaces.IWSubprocess.Param9
        Get
            Return GetMetaValue("Param9", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param9", value)
        End Set
    End Property

    Public Property Param10 As String Implements Interfaces.IWSubprocess.Param10
        Get
            Return GetMetaValue("Param10", String.Empty).ToString()
        End Get
        Set(value As String)
            SetMetaValue("Param10", value)
        End Set
    End Property

    ''' <summary>
    ''' Overridden to return SPMETAINFO as the metadata root name.
    ''' </summary>
    Public Overrides ReadOnly Property XMLRootName As String
        Get
            Return "SPMETAINFO"
        End Get
    End Property

    ''' <summary>
    ''' Uses Id, so a subclass whose Id is still 0 shares the hash of every other unsaved instance.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' CType throws InvalidCastException for a type outside this hierarchy, and Nothing passes
        ' the cast but fails on .Id. Because the check sits in the base class, an ItemSubprocess
        ' and an ItemSubprocessFinished with the same Id compare equal.
        If Id = CType(obj, ItemSubprocessBase).Id Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
