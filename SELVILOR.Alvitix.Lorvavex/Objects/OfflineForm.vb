' Maps a row of NOFF_OFFLINE_FORM, keyed by Id, with its activity, item workflow and form columns
' and a one-to-many list of OfflineFormUser rows. Title, Configuration, ProcessId and
' ItemProcessId have no column and go through the inherited ReadConfiguration and
' WriteConfiguration under fixed keys. Two forms are equal, and hash alike, only when their Ids
' match.
Imports System.Collections.Generic

Imports DrataVia.DataMapper.DMPAttributes
Imports SELVILOR.Alvitix.Objects
Namespace Objects
<Serializable(), DMPTableClass("AlvitixMobile", "NOFF_OFFLINE_FORM")>
Public Class OfflineForm
    Inherits MetaDataFactory


    <DMPIdProperty("OFF_N_ID", False)>
    Public Overridable Property Id As Integer

    <DMPProperty("OFF_OFC_ATV_N_ID")>
    Public Overridable Property ActivityId As Integer

    <DMPProperty("OFF_IWF_N_ID")>
    Public Overridable Property ItemWorkflowId As Integer

    <DMPProperty("OFF_N_FORM_ID")>
    Public Overridable Property FormId As Integer

    <DMPProperty("OFF_C_FORM_ALIAS")>
    Public Overridable Property FormAlias As String

    <DMPProperty("OFF_C_METADATA")>
    Protected Overrides Property MetaData As String

    ''' <summary>
    ''' Users are joined on OFU_OFF_N_ID, the column behind OfflineFormUser.OfflineFormId, so each
    ''' listed user holds this form's Id there.
    ''' </summary>
    <DMPOneToMany(GetType(OfflineFormUser), "OFU_OFF_N_ID")>
    Public Overridable Property Users As IEnumerable(Of OfflineFormUser)

    Public Overridable Property Title As String
        Get
            Return ReadConfiguration(Of String)("Title", "")
        End Get
        Set(value As String)
            WriteConfiguration("Title", value)
        End Set
    End Property
    Public Overridable Property Configuration As String
        Get
            Return ReadConfiguration(Of String)("Configuration", "")
        End Get
        Set(value As String)
            WriteConfiguration("Configuration", value)
        End Set
    End Property

    Public Overridable Property ProcessId As Integer
        Get
            ' Unlike Title and Configuration, no fallback is passed here or for ItemProcessId, so
            ' the single-argument overload decides what a missing key yields.
            Return ReadConfiguration(Of Integer)("ProcessId")
        End Get
        Set(value As Integer)
            WriteConfiguration("ProcessId", value)
        End Set
    End Property
    Public Overridable Property ItemProcessId As Integer
        Get
            Return ReadConfiguration(Of Integer)("ItemProcessId")
        End Get
        Set(value As Integer)
            WriteConfiguration("ItemProcessId", value)
        End Set
    End Property

#Region " Equals and GetHashCode (uses ID)"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact type must match. For example, two forms with Id 7 are equal even if their
        ' titles differ.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(OfflineForm) Then
            Return False
        End If
        If Id = CType(obj, OfflineForm).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
#End Region

End Class
End Namespace
