' Maps a row of NOFC_OFFLINE_FORM_CONFIG, keyed by ActivityId, holding a form's GUID and id for
' one activity. Only ActivityId, FormGuid, FormId and MetaData are columns. Every other property
' goes through the inherited ReadConfiguration and WriteConfiguration under a key equal to its own
' name, with a fallback of an empty string, zero, False or a new empty list. Equality and hashing
' use ActivityId alone.
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.DataMapper.DMPAttributes

Namespace Objects
<Serializable(), DMPTableClass("AlvitixMobile", "NOFC_OFFLINE_FORM_CONFIG")>
Public Class OfflineFormConfig
    Inherits MetaDataFactory
    <DMPIdProperty("OFC_ATV_N_ID", True)>
    Public Overridable Property ActivityId As Integer

    <DMPProperty("OFC_FOR_C_IDENTIFIER")>
    Public Overridable Property FormGuid As String

    <DMPProperty("OFC_FOR_N_ID")>
    Public Overridable Property FormId As Integer

    <DMPProperty("OFC_C_METADATA")>
    Protected Overrides Property MetaData As String

    Public Overridable Property FormTitle As String
        Get
            ' ReadConfiguration gets no type argument anywhere in this class, so each getter's
            ' type comes from its fallback: 0 gives Integer, "" gives String and False gives
            ' Boolean.
            Return ReadConfiguration("FormTitle", "")
        End Get
        Set(value As String)
            WriteConfiguration("FormTitle", value)
        End Set
    End Property

    Public Overridable Property EntryPointId As Integer
        Get
            Return ReadConfiguration("EntryPointId", 0)
        End Get
        Set(value As Integer)
            WriteConfiguration("EntryPointId", value)
        End Set
    End Property

    Public Overridable Property AccessList As String
        Get
            Return ReadConfiguration("AccessList", "")
        End Get
        Set(value As String)
            WriteConfiguration("AccessList", value)
        End Set
    End Property
    Public Overridable Property UsersList As String
        Get
            Return ReadConfiguration("UsersList", "")
        End Get
        Set(value As String)
            WriteConfiguration("UsersList", value)
        End Set
    End Property

    ''' <summary>
    ''' In OfflineForm, FormAlias maps to a column of its own, but here the alias is only a
    ''' configuration entry.
    ''' </summary>
    Public Overridable Property FormAlias As String
        Get
            Return ReadConfiguration("FormAlias", "")
        End Get
        Set(value As String)
            WriteConfiguration("FormAlias", value)
        End Set
    End Property
    Public Overridable Property Predecessor As Integer
        Get
            Return ReadConfiguration("Predecessor", 0)
        End Get
        Set(value As Integer)
            WriteConfiguration("Predecessor", value)
        End Set
    End Property
    Public Overridable Property MappedDataSources As List(Of DataSourceInfo)
        Get
            Return ReadConfiguration("MappedDataSources", New List(Of DataSourceInfo))
        End Get
        Set(value As List(Of DataSourceInfo))
            WriteConfiguration("MappedDataSources", value)
        End Set
    End Property

    Public Overridable Property DeleteOfflineForm As Boolean
        Get
            Return ReadConfiguration("DeleteOfflineForm", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("DeleteOfflineForm", value)
        End Set
    End Property

#Region " Equals and GetHashCode (uses ActivityId)"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact type must match, so an instance of a derived class never equals one of these.
        ' When ActivityId matches, say 12, any other differences are ignored.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(OfflineFormConfig) Then
            Return False
        End If
        If ActivityId = CType(obj, OfflineFormConfig).ActivityId Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Returning ActivityId keeps the hash consistent with Equals, so two configs with
        ' ActivityId 12 both hash to 12.
        Return ActivityId
    End Function
#End Region


End Class
End Namespace
