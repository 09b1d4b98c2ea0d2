' Represents one row of a work-area list. The data mapper fills each property from the query
' column named in its DMPProperty attribute, and the row is exposed through IWWorkAreaList.
' Sub-process values are read from the Metadados string with the inherited GetMetaValue, under the
' XML root name this class supplies. ItemId chooses between the counter id and the workflow id
' according to UseCounter. Equality and hashing rest only on ItemProcessoId and EtapaItemId, so
' duplicate rows for the same item and step collapse in sets and dictionary keys.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

<Serializable()> Public Class WorkAreaListFactory
    Inherits MetadataObject
    Implements IWWorkAreaList

    ''' <summary>
    ''' Each attribute names the result column that the mapper copies into the property. Renaming a
    ''' property leaves the mapping intact, but changing the attribute text breaks it.
    ''' </summary>
    <DMPProperty("COUNTERID")> Public Property CounterId As Integer Implements IWWorkAreaList.CounterId
    <DMPProperty("ETAPAID")> Public Property EtapaId As Integer Implements IWWorkAreaList.EtapaId
    <DMPProperty("OWNERID")> Public Property GeradorId As Integer Implements IWWorkAreaList.GeradorId
    <DMPProperty("GESTORESETAPA")> Public Property GestoresEtapa As String Implements IWWorkAreaList.GestoresEtapa
    <DMPProperty("GESTORESPROCESSO")> Public Property GestoresProcesso As String Implements IWWorkAreaList.GestoresProcesso
    <DMPProperty("PROCESSOID")> Public Property IdProcesso As Integer Implements IWWorkAreaList.IdProcesso
    <DMPProperty("STATUSCOLOR")> Public Property ItemColor As String Implements IWWorkAreaList.ItemColor
    <DMPProperty("ITEMORIGEM")> Public Property ItemOrigem As Integer Implements IWWorkAreaList.ItemOrigem
    <DMPProperty("STATUS")> Public Property ItemStatus As String Implements IWWorkAreaList.ItemStatus
    <DMPProperty("ITEMWORKFLOWID")> Public Property ItemWorkflowId As Integer Implements IWWorkAreaList.ItemWorkflowId
    <DMPProperty("NOMEETAPA")> Public Property NomeEtapa As String Implements IWWorkAreaList.NomeEtapa
    <DMPProperty("NOMEITEM")> Public Property NomeItem As String Implements IWWorkAreaList.NomeItem
    <DMPProperty("NOMEPROCESSO")> Public Property NomeProcesso As String Implements IWWorkAreaList.NomeProcesso
    <DMPProperty("PARAM1")> Public Property Param1 As String Implements IWWorkAreaList.Param1
    <DMPProperty("PARAM2")> Public Property Param2 As String Implements IWWorkAreaList.Param2
    <DMPProperty("PARAM3")> Public Property Param3 As String Implements IWWorkAreaList.Param3
    <DMPProperty("PARAM4")> Public Property Param4 As String Implements IWWorkAreaList.Param4
    <DMPProperty("PARAM5")> Public Property Param5 As String Implements IWWorkAreaList.Param5
    <DMPProperty("PARAM6")> Public Property Param6 As String Implements IWWorkAreaList.Param6
    <DMPProperty("PARAM7")> Public Property Param7 As String Implements IWWorkAreaList.Param7
    <DMPProperty("PARAM8")> Public Property Param8 As String Implements IWWorkAreaList.Param8
    <DMPProperty("PARAM9")> Public Property Param9 As String Implements IWWorkAreaList.Param9
    <DMPProperty("PARAM10")> Public Property Param10 As String Implements IWWorkAreaList.Param10
    <DMPProperty("PRIORIDADE")> Public Property PrioridadeInt As Integer Implements IWWorkAreaList.PrioridadeInt
    ''' <summary>
    ''' The brackets are needed because ReadOnly is a Visual Basic keyword. The column behind it is
    ''' READONLYFLAG.
    ''' </summary>
    <DMPProperty("READONLYFLAG")> Public Property [ReadOnly] As Boolean Implements IWWorkAreaList.[ReadOnly]
    <DMPProperty("RESPONSAVELID")> Public Property ResponsavelId As Integer Implements IWWorkAreaList.ResponsavelId
    <DMPProperty("INICIOITEM")> Public Property StartDate As Date Implements IWWorkAreaList.StartDate
    ''' <summary>
    ''' Step start and both deadlines are nullable so that rows without those dates still map.
    ''' StartDate is not nullable.
    ''' </summary>
    <DMPProperty("INICIOETAPA")> Public Property StepStart As Date? Implements IWWorkAreaList.StepStart
    <DMPProperty("USECOUNTER")> Public Property UseCounter As Boolean Implements IWWorkAreaList.UseCounter
    <DMPProperty("USERID")> Public Property UserId As Integer Implements IWWorkAreaList.UserId
    <DMPProperty("USERPRIORITY")> Public Property UserPriority As Integer Implements IWWorkAreaList.UserPriority
    <DMPProperty("SLAIDETAPA")> Public Property SLAIdEtapa As Integer Implements IWWorkAreaList.SLAIdEtapa
    <DMPProperty("DEADLINEETAPA")> Public Property DeadlineEtapa As Date? Implements IWWorkAreaList.DeadlineEtapa
    <DMPProperty("SLAIDPROC")> Public Property SLAIdProcesso As Integer Implements IWWorkAreaList.SLAIdProcesso
    <DMPProperty("DEADLINEPROC")> Public Property DeadlineProcesso As Date? Implements IWWorkAreaList.DeadlineProcesso
    <DMPProperty("MACROETAPA")> Public Property MacroEtapa As String Implements IWWorkAreaList.MacroEtapa
    <DMPProperty("SUBPROCESSID")> Public Property SubProcessId As Integer Implements IWWorkAreaList.SubProcessId
    <DMPProperty("SUBTITULO")> Public Property SubProcessTitle As String Implements IWWorkAreaList.SubProcessTitle

    ''' <summary>
    ''' Holds the raw metadata text that the SubProcess properties below read through GetMetaValue.
    ''' </summary>
    Public Overrides Property Metadados As String

    ''' <summary>
    ''' Each SubProcess property passes String.Empty as the default value. It returns the value
    ''' stored under its key, such as ItemName or Param1, converted with ToString.
    ''' </summary>
    Public ReadOnly Property SubProcessItemName As String Implements IWWorkAreaList.SubProcessItemName
        Get
            Return GetMetaValue("ItemName", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessItemStatus As String Implements IWWorkAreaList.SubProcessItemStatus
        Get
            Return GetMetaValue("ItemStatus", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam1 As String Implements IWWorkAreaList.SubProcessParam1
        Get
            Return GetMetaValue("Param1", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam2 As String Implements IWWorkAreaList.SubProcessParam2
        Get
            Return GetMetaValue("Param2", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam3 As String Implements IWWorkAreaList.SubProcessParam3
        Get
            Return GetMetaValue("Param3", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam4 As String Implements IWWorkAreaList.SubProcessParam4
        Get
            Return GetMetaValue("Param4", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam5 As String Implements IWWorkAreaList.SubProcessParam5
        Get
            Return GetMetaValue("Param5", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam6 As String Implements IWWorkAreaList.SubProcessParam6
        Get
            Return GetMetaValue("Param6", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam7 As String Implements IWWorkAreaList.SubProcessParam7
        Get
            Return GetMetaValue("Param7", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam8 As String Implements IWWorkAreaList.SubProcessParam8
        Get
            Return GetMetaValue("Param8", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam9 As String Implements IWWorkAreaList.SubProcessParam9
        Get
            Return GetMetaValue("Param9", String.Empty).ToString()
        End Get
    End Property

    Public ReadOnly Property SubProcessParam10 As String Implements IWWorkAreaList.SubProcessParam10
        Get
            Return GetMetaValue("Param10", String.Empty).ToString()
        End Get
    End Property

    ''' <summary>
    ''' Example: with UseCounter True, CounterId 7 and ItemWorkflowId 42, ItemId is 7. With
    ''' UseCounter False, it is 42.
    ''' </summary>
    Public ReadOnly Property ItemId As Integer Implements IWWorkAreaList.ItemId
        Get
            If Me.UseCounter Then
                Return Me.CounterId
            Else
                Return Me.ItemWorkflowId
            End If
        End Get
    End Property

    ''' <summary>
    ''' ListaAcesso and the three properties at the end carry no DMPProperty attribute, so the
    ''' mapper does not fill them from this row's columns.
    ''' </summary>
    Public Overridable Property ListaAcesso As String Implements IWWorkAreaList.ListaAcesso

    ''' <summary>
    ''' Always Inbox here. Because the property is Overridable, other list kinds can return their
    ''' own type.
    ''' </summary>
    Public Overridable ReadOnly Property ListType As Constantes.ListType Implements IWWorkAreaList.ListType
        Get
            Return Constantes.ListType.Inbox
        End Get
    End Property

    ''' <summary>
    ''' Supplies the root element name that the MetadataObject base class requires for the metadata
    ''' XML.
    ''' </summary>
    Public Overrides ReadOnly Property XMLRootName As String
        Get
            Return "SPMETAINFO"
        End Get
    End Property

    ''' <summary>
    ''' EtapaItemId is a String, unlike the Integer EtapaId above. Visual Basic's = on strings
    ''' treats Nothing and "" as equal, so Equals treats them as the same step.
    ''' </summary>
    Public Overridable Property EtapaItemId As String Implements IWWorkAreaList.EtapaItemId
    Public Overridable Property ItemProcessoId As Integer Implements IWWorkAreaList.ItemProcessoId
    Public Overridable Property Finalizado As Boolean Implements IWWorkAreaList.Finalizado

    ''' <summary>
    ''' Two rows are equal when ItemProcessoId and EtapaItemId both match, whatever their other
    ''' columns hold. The argument is cast with DirectCast once it is known to be a
    ''' WorkAreaListFactory; Nothing or any other type is not equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is WorkAreaListFactory Then Return False
        If Me.ItemProcessoId = DirectCast(obj, WorkAreaListFactory).ItemProcessoId AndAlso
           Me.EtapaItemId = DirectCast(obj, WorkAreaListFactory).EtapaItemId Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hashes the same two fields that Equals compares, so equal rows get equal hashes. For
    ''' example, ItemProcessoId 5 and EtapaItemId "12" hash the text "5_12". A Nothing EtapaItemId
    ''' interpolates as empty and gives "5_", the same as "".
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return $"{ItemProcessoId}_{EtapaItemId}".GetHashCode()
    End Function
End Class
