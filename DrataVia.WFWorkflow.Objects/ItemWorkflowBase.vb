' Describes a workflow item for the data mapper. ItemWorkflowBase holds the name, status, dates,
' owner, origin references, ten free-text parameters and serialized metadata, each mapped to an
' IWF_ column, and it satisfies IWItemWorkflow. The base leaves Id without a column mapping and
' Processos abstract, so a concrete subclass supplies both. ItemWorkflowFinalizado maps Id to
' IWF_N_CODIGO and declares a one-to-many link to ItemProcessoFinalizado rows. Equality and
' hashing both use Id only.
Imports DrataVia.DataMapper
Imports System.Web
Imports System.Web.Script.Serialization
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports WFLibrary = DrataVia.Library

<Serializable()>
Public MustInherit Class ItemWorkflowBase
    Inherits MetadataObject

    Implements IWItemWorkflow

    ''' <summary>
    ''' Carries no mapping attribute here; subclasses override it to attach their own id column.
    ''' </summary>
    Public Overridable Property Id As Integer Implements IWItemWorkflow.Id

    ''' <summary>
    ''' Processos associados ao item.
    ''' </summary>
    Public MustOverride Property Processos As IEnumerable(Of IWItemProcesso) Implements IWItemWorkflow.Processos

    <DMPAttributes.DMPProperty("IWF_C_NOME")>
    Public Overridable Property Nome As String Implements IWItemWorkflow.Nome

    <DMPAttributes.DMPProperty("IWF_C_STATUS")>
    Public Overridable Property Status As String Implements IWItemWorkflow.Status

    <DMPAttributes.DMPProperty("IWF_D_DATAINICIO")>
    Public Overridable Property DataInicio As Date? Implements IWItemWorkflow.DataInicio

    <DMPAttributes.DMPProperty("IWF_D_DATAFIM")>
    Public Overridable Property DataFim As Date? Implements IWItemWorkflow.DataFim

    <DMPAttributes.DMPProperty("IWF_N_READONLY")>
    Public Overridable Property [ReadOnly] As Boolean Implements IWItemWorkflow.ReadOnly

    <DMPAttributes.DMPProperty("IWF_N_USU_OWNER")>
    Public Overridable Property UsuOwner As Integer Implements IWItemWorkflow.UsuOwner

    <DMPAttributes.DMPProperty("IWF_N_ARE_ORIGEM")>
    Public Overridable Property AreaOrigem As Integer Implements IWItemWorkflow.AreaOrigem

    <DMPAttributes.DMPProperty("IWF_N_ITE_ORIGEM")>
    Public Overridable Property ItemOrigem As Integer Implements IWItemWorkflow.ItemOrigem

    <DMPAttributes.DMPProperty("IWF_N_PRO_ORIGEM")>
    Public Overridable Property ProcessoOrigem As Integer Implements IWItemWorkflow.ProcessoOrigem

    <DMPAttributes.DMPProperty("IWF_C_PARAM1")>
    Public Overridable Property Param1 As String Implements IWItemWorkflow.Param1

    <DMPAttributes.DMPProperty("IWF_C_PARAM2")>
    Public Overridable Property Param2 As String Implements IWItemWorkflow.Param2

    <DMPAttributes.DMPProperty("IWF_C_PARAM3")>
    Public Overridable Property Param3 As String Implements IWItemWorkflow.Param3

    <DMPAttributes.DMPProperty("IWF_C_PARAM4")>
    Public Overridable Property Param4 As String Implements IWItemWorkflow.Param4

    <DMPAttributes.DMPProperty("IWF_C_PARAM5")>
    Public Overridable Property Param5 As String Implements IWItemWorkflow.Param5

    <DMPAttributes.DMPProperty("IWF_C_PARAM6")>
    Public Overridable Property Param6 As String Implements IWItemWorkflow.Param6

    <DMPAttributes.DMPProperty("IWF_C_PARAM7")>
    Public Overridable Property Param7 As String Implements IWItemWorkflow.Param7

    <DMPAttributes.DMPProperty("IWF_C_PARAM8")>
    Public Overridable Property Param8 As String Implements IWItemWorkflow.Param8

    <DMPAttributes.DMPProperty("IWF_C_PARAM9")>
    Public Overridable Property Param9 As String Implements IWItemWorkflow.Param9

    <DMPAttributes.DMPProperty("IWF_C_PARAM10")>
    Public Overridable Property Param10 As String Implements IWItemWorkflow.Param10

    ''' <summary>
    ''' Overrides MetadataObject's metadata property to attach the IWF_C_METADATA column mapping.
    ''' </summary>
    <DMPAttributes.DMPProperty("IWF_C_METADATA")>
    Public Overrides Property Metadados As String

    ''' <summary>
    ''' Fixed root name supplied to MetadataObject; every read returns the same constant.
    ''' </summary>
    Public Overrides ReadOnly Property XMLRootName As String
        Get
            Return "IWFMETAINFO"
        End Get
    End Property

    ''' <summary>
    ''' Computed on every read from the current Id through EncNumber. It has no setter and no column
    ''' attribute, so nothing is cached on the object.
    ''' </summary>
    Public Overridable ReadOnly Property IdCrypt As String Implements IWItemWorkflow.IdCrypt
        Get
            Return WFLibrary.Encryption.EncNumber(Id)
        End Get
    End Property

    ''' <summary>
    ''' The argument must be a non-null ItemWorkflowBase, or DirectCast raises InvalidCastException.
    ''' Two items with the same Id are equal, including two unsaved items with Id 0.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim outcome As Boolean

        If Me.Id = DirectCast(obj, ItemWorkflowBase).Id Then
            outcome = True
        Else
            outcome = False
        End If

        Return outcome
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The Id value itself is the hash, which keeps it consistent with Equals; for example, Id
        ' 42 hashes to 42.
        Return Id
    End Function
End Class

''' <summary>
''' Re-lists Implements IWItemWorkflow, which the base already implements; the interface members
''' resolve through the base declarations and the overrides below.
''' </summary>
<Serializable()>
<DMPAttributes.DMPTableClass("WFWorkflow","WIWF_ITEM_WORKFLOW_FINALIZADO")>
Public Class ItemWorkflowFinalizado
    Inherits ItemWorkflowBase
    Implements IWItemWorkflow

    ''' <summary>
    ''' Overrides Id with its own auto-property backing, mapped to IWF_N_CODIGO.
    ''' </summary>
    <DMPAttributes.DMPIdProperty("IWF_N_CODIGO")>
    Public Overrides Property Id As Integer

    ''' <summary>
    ''' The item's finished processes, read through their IPR_N_IWF_N_CODIGO.
    ''' </summary>
    <DMPAttributes.DMPOneToMany(GetType(ItemProcessoFinalizado), "IPR_N_IWF_N_CODIGO", DMPAttributes.DMPCascade.None, True, True)>
    Public Overrides Property Processos As IEnumerable(Of IWItemProcesso)
End Class
