' Maps a row of NFPC_FORM_PROCESS_CONFIG, keyed by ActivityId, through DrataVia DataMapper
' attributes. The form columns are plain properties. IsMultiple, AccessList and MappedDataSources
' have no column and pass through the inherited ReadConfiguration and WriteConfiguration under
' fixed keys, and each read names a fallback value. Equality and hashing use ActivityId alone.
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
<Serializable(), DMPTableClass("AlvitixMobile", "NFPC_FORM_PROCESS_CONFIG")>
Public Class FormProcessConfig
    Inherits MetaDataFactory

    <DMPIdProperty("FPC_ATV_N_ID", True)>
    Public Property ActivityId As Integer

    <DMPProperty("FPC_FOR_C_IDENTIFIER")>
    Public Overridable Property FormGuid As String

    <DMPProperty("FPC_FOR_N_ID")>
    Public Overridable Property FormId As Integer

    <DMPProperty("FPC_C_METADATA")>
    Protected Overrides Property MetaData As String

    Public Overridable Property IsMultiple As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("IsMultiple", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("IsMultiple", value)
        End Set
    End Property
    Public Overridable Property AccessList As String
        Get
            Return ReadConfiguration(Of String)("AccessList", "")
        End Get
        Set(value As String)
            WriteConfiguration("AccessList", value)
        End Set
    End Property

    Public Overridable Property MappedDataSources As List(Of DataSourceInfo)
        Get
            ' No type argument is given, so the type is inferred from the fallback, and that
            ' fallback list is built anew on each read.
            Return ReadConfiguration("MappedDataSources", New List(Of DataSourceInfo))
        End Get
        Set(value As List(Of DataSourceInfo))
            WriteConfiguration("MappedDataSources", value)
        End Set
    End Property

#Region " Equals and GetHashCode (uses ActivityId)"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact runtime type must match, so an instance of a derived class never equals one of
        ' these, whatever its ActivityId.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(FormProcessConfig) Then
            Return False
        End If
        If ActivityId = CType(obj, FormProcessConfig).ActivityId Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return ActivityId
    End Function
#End Region

End Class
End Namespace
