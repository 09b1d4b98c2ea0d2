' Defines the rows behind a workflow listing panel and its per-step SLA summary, with each
' DMPProperty attribute tying a property to a column name for the DrataVia data mapper.
' PainelListagem flattens item, process, step, subprocess and SLA columns into one object. Its
' read-only properties ItemName, ItemStatus, Param1 to Param10 and Prioridade first ask the
' inherited metadata, through Metadados and GetMetaValue, and fall back to the mapped columns when
' that is blank. ItemId picks between CounterId and ItemWorkflowId according to UseCounter.
' PainelSLAEtapa is a separate table-mapped row keyed by Identifier, and both types base equality
' and hashing on one key.
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes
Imports Newtonsoft.Json.Linq
Namespace Listagem
    <Serializable()>
    Public Class PainelListagem
        Inherits MetadataObject

        ''' <summary>
        ''' Sole key compared by Equals and hashed by GetHashCode. It has no DMPProperty attribute,
        ''' so no column name is attached to it here, unlike the column-backed properties below.
        ''' </summary>
        Private _PainelId As Integer
        Public Overridable Property PainelId As Integer
            Get
                Return _PainelId
            End Get
            Set(value As Integer)
                _PainelId = value
            End Set
        End Property

        ''' <summary>
        ''' Overridable, like PainelId and ItemProcessId, so a derived type may replace its storage
        ''' or logic. It has no column attribute.
        ''' </summary>
        Private _EtapaItemId As Integer
        Public Overridable Property EtapaItemId As Integer
            Get
                Return _EtapaItemId
            End Get
            Set(value As Integer)
                _EtapaItemId = value
            End Set

        End Property

        Private _ItemProcessId As Integer
        Public Overridable Property ItemProcessId As Integer
            Get
                Return _ItemProcessId
            End Get
            Set(value As Integer)
                _ItemProcessId = value
            End Set
        End Property

        ''' <summary>
        ''' Number that ItemId returns when UseCounter is False.
        ''' </summary>
        Private _ItemWorkflowId As Integer
        <DMPProperty("IWF_N_CODIGO")>
        Public Property ItemWorkflowId As Integer
            Get
                Return _ItemWorkflowId
            End Get
            Set(value As Integer)
                _ItemWorkflowId = value
            End Set
        End Property

        ''' <summary>
        ''' Raw column value that ItemName returns whenever the metadata is blank or holds no
        ''' non-blank ItemName entry.
        ''' </summary>
        Private _WFItemName As String
        <DMPProperty("IWF_C_NOME")>
        Public Property WFItemName As String
            Get
                Return _WFItemName
            End Get
            Set(value As String)
                _WFItemName = value
            End Set
        End Property

        ''' <summary>
        ''' Numeric owner id from IWF_N_USU_OWNER. The matching display text is kept separately in
        ''' UserOwnerName, which has no column attribute.
        ''' </summary>
        Private _UserOwner As Integer
        <DMPProperty("IWF_N_USU_OWNER")>
        Public Property UserOwner As Integer
            Get
                Return _UserOwner
            End Get
            Set(value As Integer)
                _UserOwner = value
            End Set
        End Property

        ''' <summary>
        ''' Raw status column. ItemStatus falls back to it in the same way ItemName falls back to
        ''' WFItemName.
        ''' </summary>
        Private _WFItemStatus As String
        <DMPProperty("IWF_C_STATUS")>
        Public Property WFItemStatus As String
            Get
                Return _WFItemStatus
            End Get
            Set(value As String)
                _WFItemStatus = value
            End Set
        End Property

        ''' <summary>
        ''' WFParam1 to WFParam10 hold the raw IWF_C_PARAM1 to IWF_C_PARAM10 columns. Code that
        ''' wants the metadata-aware value should read Param1 to Param10 instead, which only return
        ''' these when the metadata has nothing for the matching key.
        ''' </summary>
        Private _WFParam1 As String
        <DMPProperty("IWF_C_PARAM1")>
        Public Property WFParam1 As String
            Get
                Return _WFParam1
            End Get
            Set(value As String)
                _WFParam1 = value
            End Set
        End Property

        Private _WFParam2 As String
        <DMPProperty("IWF_C_PARAM2")>
        Public Property WFParam2 As String
            Get
                Return _WFParam2
            End Get
            Set(value As String)
                _WFParam2 = value
            End Set
        End Property

        Private _WFParam3 As String
        <DMPProperty("IWF_C_PARAM3")>
        Public Property WFParam3 As String
            Get
                Return _WFParam3
            End Get
            Set(value As String)
                _WFParam3 = value
            End Set
        End Property

        Private _WFParam4 As String
        <DMPProperty("IWF_C_PARAM4")>
        Public Property WFParam4 As String
            Get
                Return _WFParam4
            End Get
            Set(value As String)
                _WFParam4 = value
            End Set
        End Property

        Private _WFParam5 As String
        <DMPProperty("IWF_C_PARAM5")>
        Public Property WFParam5 As String
            Get
                Return _WFParam5
            End Get
            Set(value As String)
                _WFParam5 = value
            End Set
        End Property

        Private _WFParam6 As String
        <DMPProperty("IWF_C_PARAM6")>
        Public Property WFParam6 As String
            Get
                Return _WFParam6
            End Get
            Set(value As String)
                _WFParam6 = value
            End Set
        End Property

        Private _WFParam7 As String
        <DMPProperty("IWF_C_PARAM7")>
        Public Property WFParam7 As String
            Get
                Return _WFParam7
            End Get
            Set(value As String)
                _WFParam7 = value
            End Set
        End Property

        Private _WFParam8 As String
        <DMPProperty("IWF_C_PARAM8")>
        Public Property WFParam8 As String
            Get
                Return _WFParam8
            End Get
            Set(value As String)
                _WFParam8 = value
            End Set
        End Property

        Private _WFParam9 As String
        <DMPProperty("IWF_C_PARAM9")>
        Public Property WFParam9 As String
            Get
                Return _WFParam9
            End Get
            Set(value As String)
                _WFParam9 = value
            End Set
        End Property

        Private _WFParam10 As String
        <DMPProperty("IWF_C_PARAM10")>
        Public Property WFParam10 As String
            Get
                Return _WFParam10
            End Get
            Set(value As String)
                _WFParam10 = value
            End Set
        End Property

        ''' <summary>
        ''' The brackets escape the VB keyword ReadOnly so that it can serve as a property name; it
        ''' is a Boolean mapped from the IWF_N_READONLY column.
        ''' </summary>
        Private _ReadOnly As Boolean
        <DMPProperty("IWF_N_READONLY")>
        Public Property [ReadOnly] As Boolean
            Get
                Return _ReadOnly
            End Get
            Set(value As Boolean)
                _ReadOnly = value
            End Set
        End Property


        ''' <summary>
        ''' Number that ItemId returns instead of ItemWorkflowId when UseCounter is True.
        ''' </summary>
        Private _CounterId As Integer
        <DMPProperty("IPR_N_COUNTERID")>
        Public Property CounterId As Integer
            Get
                Return _CounterId
            End Get
            Set(value As Integer)
                _CounterId = value
            End Set
        End Property

        ''' <summary>
        ''' Non-nullable, unlike StepStartDate and DeadlineItem, so an unset value reads as
        ''' DateTime.MinValue rather than Nothing.
        ''' </summary>
        Private _StartDate As DateTime
        <DMPProperty("IPR_D_DATAINICIO")>
        Public Property StartDate As DateTime
            Get
                Return _StartDate
            End Get
            Set(value As DateTime)
                _StartDate = value
            End Set
        End Property

        Private _ProcessId As Integer
        <DMPProperty("PRO_N_CODIGO")>
        Public Property ProcessId As Integer
            Get
                Return _ProcessId
            End Get
            Set(value As Integer)
                _ProcessId = value
            End Set
        End Property

        Private _ProcessName As String
        <DMPProperty("PRO_C_NOME")>
        Public Property ProcessName As String
            Get
                Return _ProcessName
            End Get
            Set(value As String)
                _ProcessName = value
            End Set
        End Property

        Private _ProcessManagers As String
        <DMPProperty("PRO_C_GESTORES")>
        Public Property ProcessManagers As String
            Get
                Return _ProcessManagers
            End Get
            Set(value As String)
                _ProcessManagers = value
            End Set
        End Property

        ''' <summary>
        ''' Switch read only by ItemId to choose which of CounterId and ItemWorkflowId identifies
        ''' the item.
        ''' </summary>
        Private _UseCounter As Boolean
        <DMPProperty("PRO_N_USECOUNTER")>
        Public Property UseCounter As Boolean
            Get
                Return _UseCounter
            End Get
            Set(value As Boolean)
                _UseCounter = value
            End Set
        End Property


        Private _StepId As Integer
        <DMPProperty("ETA_N_CODIGO")>
        Public Property StepId As Integer
            Get
                Return _StepId
            End Get
            Set(value As Integer)
                _StepId = value
            End Set
        End Property

        Private _StepName As String
        <DMPProperty("ETA_C_NOME")>
        Public Property StepName As String
            Get
                Return _StepName
            End Get
            Set(value As String)
                _StepName = value
            End Set
        End Property

        Private _StepManagers As String
        <DMPProperty("ETA_C_GESTORES")>
        Public Property StepManagers As String
            Get
                Return _StepManagers
            End Get
            Set(value As String)
                _StepManagers = value
            End Set
        End Property


        ''' <summary>
        ''' Step-level SLA id, name and colour come from ETSETI, ETSETINOME and ETSETICOR;
        ''' PainelSLAEtapa maps the same three column names to its own properties.
        ''' </summary>
        Private _EtapaItemSLAId As Integer
        <DMPProperty("ETSETI")>
        Public Property EtapaItemSLAId As Integer
            Get
                Return _EtapaItemSLAId
            End Get
            Set(value As Integer)
                _EtapaItemSLAId = value
            End Set
        End Property

        Private _EtapaItemSLAName As String
        <DMPProperty("ETSETINOME")>
        Public Property EtapaItemSLAName As String
            Get
                Return _EtapaItemSLAName
            End Get
            Set(value As String)
                _EtapaItemSLAName = value
            End Set
        End Property

        Private _EtapaItemSLAColor As String
        <DMPProperty("ETSETICOR")>
        Public Property EtapaItemSLAColor As String
            Get
                Return _EtapaItemSLAColor
            End Get
            Set(value As String)
                _EtapaItemSLAColor = value
            End Set
        End Property


        ''' <summary>
        ''' Item-level SLA id, name and colour come from ETSIPR, ETSIPRNOME and ETSIPRCOR, the
        ''' counterpart of the step-level trio above, and are also shared with PainelSLAEtapa.
        ''' </summary>
        Private _ItemSLAId As Integer
        <DMPProperty("ETSIPR")>
        Public Property ItemSLAId As Integer
            Get
                Return _ItemSLAId
            End Get
            Set(value As Integer)
                _ItemSLAId = value
            End Set
        End Property

        Private _ItemSLAName As String
        <DMPProperty("ETSIPRNOME")>
        Public Property ItemSLAName As String
            Get
                Return _ItemSLAName
            End Get
            Set(value As String)
                _ItemSLAName = value
            End Set
        End Property


        Private _ItemSLAColor As String
        <DMPProperty("ETSIPRCOR")>
        Public Property ItemSLAColor As String
            Get
                Return _ItemSLAColor
            End Get
            Set(value As String)
                _ItemSLAColor = value
            End Set
        End Property


        ''' <summary>
        ''' Declaring the field as _DeadlineItem? As DateTime gives the same Nullable(Of DateTime)
        ''' as the property's DateTime?, so a missing deadline is Nothing. Callers must check
        ''' HasValue before reading Value.
        ''' </summary>
        Private _DeadlineItem? As DateTime
        <DMPProperty("IPRDEADLINE")>
        Public Property DeadlineItem() As DateTime?
            Get
                Return _DeadlineItem
            End Get
            Set(value As DateTime?)
                _DeadlineItem = value
            End Set
        End Property

        ''' <summary>
        ''' Subprocess title mapped from ISP_C_TITLE; it comes from the same ISP_ column prefix as
        ''' the metadata text below.
        ''' </summary>
        Private _SubProcessTitle As String
        <DMPProperty("ISP_C_TITLE")>
        Public Property SubProcessTitle As String
            Get
                Return _SubProcessTitle
            End Get
            Set(value As String)
                _SubProcessTitle = value
            End Set
        End Property

        ''' <summary>
        ''' Overrides the base property so the metadata text is filled from ISP_C_METADATA. Each
        ''' metadata-aware getter below tests this for blank first and, through OrElse, skips
        ''' GetMetaValue entirely when it is blank.
        ''' </summary>
        Private _Metadados As String
        <DMPProperty("ISP_C_METADATA")>
        Public Overrides Property Metadados As String
            Get
                Return _Metadados
            End Get
            Set(value As String)
                _Metadados = value
            End Set
        End Property

        ''' <summary>
        ''' Numeric priority column. Prioridade returns it as text when no PRIORIDADE metadata value
        ''' is found.
        ''' </summary>
        Private _IntPrioridade As Integer
        <DMPProperty("IPR_N_PRIORIDADE")>
        Public Property IntPrioridade() As Integer
            Get
                Return _IntPrioridade
            End Get
            Set(value As Integer)
                _IntPrioridade = value
            End Set
        End Property

        ''' <summary>
        ''' Constant root name supplied to MetadataObject through this override; it is the same for
        ''' every instance, whatever data the instance holds.
        ''' </summary>
        Public Overrides ReadOnly Property XMLRootName As String
            Get
                Return "SPMETAINFO"
            End Get
        End Property

        ''' <summary>
        ''' Prefers the metadata ItemName over the column. For example, if GetMetaValue("ItemName",
        ''' String.Empty) yields "Pedido 7", that is returned; if it yields "  " or Metadados is
        ''' empty, WFItemName is returned.
        ''' </summary>
        Public ReadOnly Property ItemName As String
            Get
                ' OrElse stops before GetMetaValue when Metadados is blank. When a non-blank value
                ' is found, GetMetaValue runs twice, once in this test and again in the Else
                ' branch, and both results are turned to text with ToString.
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("ItemName", String.Empty).ToString()) Then
                    Return Me.WFItemName
                Else
                    Return Me.GetMetaValue("ItemName", String.Empty).ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same metadata-first rule as ItemName, using the key ItemStatus and falling back to
        ''' WFItemStatus.
        ''' </summary>
        Public ReadOnly Property ItemStatus As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("ItemStatus", String.Empty).ToString()) Then
                    Return Me.WFItemStatus
                Else
                    Return Me.GetMetaValue("ItemStatus", String.Empty).ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Param1 to Param10 repeat one pattern: a non-blank metadata value under the key ParamN
        ''' wins, otherwise the raw WFParamN column is returned. With Metadados set but no Param1
        ''' entry, the String.Empty default makes the test true and WFParam1 comes back.
        ''' </summary>
        Public ReadOnly Property Param1 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param1", String.Empty).ToString()) Then
                    Return Me.WFParam1
                Else
                    Return Me.GetMetaValue("Param1", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param2 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param2", String.Empty).ToString()) Then
                    Return Me.WFParam2
                Else
                    Return Me.GetMetaValue("Param2", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param3 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param3", String.Empty).ToString()) Then
                    Return Me.WFParam3
                Else
                    Return Me.GetMetaValue("Param3", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param4 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param4", String.Empty).ToString()) Then
                    Return Me.WFParam4
                Else
                    Return Me.GetMetaValue("Param4", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param5 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param5", String.Empty).ToString()) Then
                    Return Me.WFParam5
                Else
                    Return Me.GetMetaValue("Param5", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param6 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param6", String.Empty).ToString()) Then
                    Return Me.WFParam6
                Else
                    Return Me.GetMetaValue("Param6", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param7 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param7", String.Empty).ToString()) Then
                    Return Me.WFParam7
                Else
                    Return Me.GetMetaValue("Param7", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param8 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param8", String.Empty).ToString()) Then
                    Return Me.WFParam8
                Else
                    Return Me.GetMetaValue("Param8", String.Empty).ToString()
                End If
            End Get
        End Property

        Public ReadOnly Property Param9 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param9", String.Empty).ToString()) Then
                    Return Me.WFParam9
                Else
                    Return Me.GetMetaValue("Param9", String.Empty).ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Last of the ten parameter getters. A new ParamN would need both a WFParamN column
        ''' property and a getter like this one, with the key spelled the same as the property.
        ''' </summary>
        Public ReadOnly Property Param10 As String
            Get
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("Param10", String.Empty).ToString()) Then
                    Return Me.WFParam10
                Else
                    Return Me.GetMetaValue("Param10", String.Empty).ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text form of the priority. With no PRIORIDADE metadata and IntPrioridade = 3, it returns
        ''' "3"; with a metadata value "Alta", it returns "Alta" even though IntPrioridade is a
        ''' number.
        ''' </summary>
        Public ReadOnly Property Prioridade As String
            Get
                ' The key is written PRIORIDADE in capitals, unlike the mixed-case keys used by
                ' the other getters, so metadata must use that spelling for this lookup.
                If String.IsNullOrWhiteSpace(Me.Metadados) OrElse String.IsNullOrWhiteSpace(Me.GetMetaValue("PRIORIDADE", String.Empty).ToString()) Then
                    Return Me.IntPrioridade.ToString()
                Else
                    Return Me.GetMetaValue("PRIORIDADE", String.Empty).ToString()
                End If
            End Get
        End Property

        ''' <summary>
        ''' UserId has no column attribute; it is filled by whatever code sets it.
        ''' </summary>
        Private _UserId As Integer
        Public Overridable Property UserId As Integer
            Get
                Return _UserId
            End Get
            Set(value As Integer)
                _UserId = value
            End Set
        End Property

        ''' <summary>
        ''' AttachedUserId and AttachedUserName form an id-and-name pair with no column attributes,
        ''' mirroring UserOwner and UserOwnerName.
        ''' </summary>
        Private _AttachedUserId As Integer
        Public Overridable Property AttachedUserId As Integer
            Get
                Return _AttachedUserId
            End Get
            Set(value As Integer)
                _AttachedUserId = value
            End Set

        End Property

        ''' <summary>
        ''' Free text with no column attribute; nothing in this class reads it.
        ''' </summary>
        Private _MacroStep As String
        Public Overridable Property MacroStep As String
            Get
                Return _MacroStep
            End Get
            Set(value As String)
                _MacroStep = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable so that a step with no recorded start can stay Nothing, unlike StartDate.
        ''' </summary>
        Private _StepStartDate As DateTime?
        Public Overridable Property StepStartDate As DateTime?
            Get
                Return _StepStartDate
            End Get
            Set(value As DateTime?)
                _StepStartDate = value
            End Set
        End Property

        ''' <summary>
        ''' Step-level deadline with no column attribute, kept apart from DeadlineItem, which is
        ''' mapped from IPRDEADLINE.
        ''' </summary>
        Private _DeadlineEtapaItem As DateTime?
        Public Overridable Property DeadlineEtapaItem As DateTime?
            Get
                Return _DeadlineEtapaItem
            End Get
            Set(value As DateTime?)
                _DeadlineEtapaItem = value
            End Set
        End Property

        Private _AttachedUserName As String
        Public Property AttachedUserName As String
            Get
                Return _AttachedUserName
            End Get
            Set(value As String)
                _AttachedUserName = value
            End Set
        End Property

        Private _UserOwnerName As String
        Public Property UserOwnerName As String
            Get
                Return _UserOwnerName
            End Get
            Set(value As String)
                _UserOwnerName = value
            End Set
        End Property

        ''' <summary>
        ''' The visible item number. For example, with UseCounter True, CounterId 57 and
        ''' ItemWorkflowId 1203, it returns 57; with UseCounter False, it returns 1203.
        ''' </summary>
        Public ReadOnly Property ItemId As Integer
            Get
                If Me.UseCounter Then
                    Return Me.CounterId
                Else
                    Return Me.ItemWorkflowId
                End If
            End Get

        End Property

        ''' <summary>
        ''' Two rows are equal when their PainelId matches, whatever their other fields hold. This
        ''' lets collections and Distinct treat repeated rows for one PainelId as a single entry.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim i As PainelListagem = CType(obj, PainelListagem)
            Return Me.PainelId = i.PainelId
        End Function

        ''' <summary>
        ''' Hashes the same single key that Equals compares, so equal rows land in the same hash
        ''' bucket in HashSet and Dictionary.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return PainelId.GetHashCode()
        End Function
    End Class

    ''' <summary>
    ''' Summary row mapped through DMPTableClass with the arguments WFWorkflow and PainelSLAEtapa.
    ''' It does not inherit MetadataObject, so none of its values go through a metadata fallback.
    ''' </summary>
    <Serializable()>
    <DMPTableClass("WFWorkflow", "PainelSLAEtapa")>
    Public Class PainelSLAEtapa
        Private _Identifier As String

        ''' <summary>
        ''' Marked with DMPIdProperty, which makes it the mapper's id column, IDENTIFIER. It is also
        ''' the only value used by Equals and GetHashCode.
        ''' </summary>
        <DMPIdProperty("IDENTIFIER", 0, False)>
        Public Property Identifier As String
            Get
                Return _Identifier
            End Get
            Set(value As String)
                _Identifier = value
            End Set
        End Property


        ''' <summary>
        ''' Uses the same column names as PainelListagem, PRO_N_CODIGO, PRO_C_GESTORES,
        ''' ETA_N_CODIGO, ETA_C_NOME and ETA_C_GESTORES, under the property names ProcessoId,
        ''' GestoresProcesso, EtapaId, NomeEtapa and GestoresEtapa.
        ''' </summary>
        Private _ProcessoId As Integer
        <DMPProperty("PRO_N_CODIGO")>
        Public Property ProcessoId As Integer
            Get
                Return _ProcessoId
            End Get
            Set(value As Integer)
                _ProcessoId = value
            End Set
        End Property

        Private _GestoresProcesso As String
        <DMPProperty("PRO_C_GESTORES")>
        Public Property GestoresProcesso As String
            Get
                Return _GestoresProcesso
            End Get
            Set(value As String)
                _GestoresProcesso = value
            End Set
        End Property

        Private _EtapaId As Integer
        <DMPProperty("ETA_N_CODIGO")>
        Public Property EtapaId As Integer
            Get
                Return _EtapaId
            End Get
            Set(value As Integer)
                _EtapaId = value
            End Set
        End Property

        Private _NomeEtapa As String
        <DMPProperty("ETA_C_NOME")>
        Public Property NomeEtapa As String
            Get
                Return _NomeEtapa
            End Get
            Set(value As String)
                _NomeEtapa = value
            End Set
        End Property

        Private _GestoresEtapa As String
        <DMPProperty("ETA_C_GESTORES")>
        Public Property GestoresEtapa As String
            Get
                Return _GestoresEtapa
            End Get
            Set(value As String)
                _GestoresEtapa = value
            End Set
        End Property

        ''' <summary>
        ''' The same ETSETI, ETSETINOME and ETSETICOR columns as PainelListagem's step-level SLA
        ''' trio.
        ''' </summary>
        Private _EtapaItemSLAId As Integer
        <DMPProperty("ETSETI")>
        Public Property EtapaItemSLAId() As Integer
            Get
                Return _EtapaItemSLAId
            End Get
            Set(value As Integer)
                _EtapaItemSLAId = value
            End Set
        End Property

        Private _EtapaItemSLAName As String
        <DMPProperty("ETSETINOME")>
        Public Property EtapaItemSLAName() As String
            Get
                Return _EtapaItemSLAName
            End Get
            Set(value As String)
                _EtapaItemSLAName = value
            End Set
        End Property

        Private _EtapaItemSLAColor As String
        <DMPProperty("ETSETICOR")>
        Public Property EtapaItemSLAColor() As String
            Get
                Return _EtapaItemSLAColor
            End Get
            Set(value As String)
                _EtapaItemSLAColor = value
            End Set
        End Property

        ''' <summary>
        ''' The same ETSIPR, ETSIPRNOME and ETSIPRCOR columns as PainelListagem's item-level SLA
        ''' trio.
        ''' </summary>
        Private _ItemSLAId As Integer
        <DMPProperty("ETSIPR")>
        Public Property ItemSLAId As Integer
            Get
                Return _ItemSLAId
            End Get
            Set(value As Integer)
                _ItemSLAId = value
            End Set
        End Property

        Private _ItemSLAName As String
        <DMPProperty("ETSIPRNOME")>
        Public Property ItemSLAName() As String
            Get
                Return _ItemSLAName
            End Get
            Set(value As String)
                _ItemSLAName = value
            End Set
        End Property

        Private _ItemSLAColor As String
        <DMPProperty("ETSIPRCOR")>
        Public Property ItemSLAColor() As String
            Get
                Return _ItemSLAColor
            End Get
            Set(value As String)
                _ItemSLAColor = value
            End Set
        End Property

        ''' <summary>
        ''' Count mapped from the ITENS column; it exists only on this summary type, not on
        ''' PainelListagem.
        ''' </summary>
        Private _ItemCount As Integer
        <DMPProperty("ITENS")>
        Public Property ItemCount() As Integer
            Get
                Return _ItemCount
            End Get
            Set(value As Integer)
                _ItemCount = value
            End Set
        End Property

        ''' <summary>
        ''' Compares Identifier with the VB string = operator, so whether case matters depends on
        ''' the Option Compare setting in effect for this file.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim i As PainelSLAEtapa = CType(obj, PainelSLAEtapa)
            Return Me.Identifier = i.Identifier
        End Function

        ''' <summary>
        ''' Uses String.GetHashCode on the same Identifier that Equals compares, so keyed
        ''' collections group rows by Identifier alone.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Identifier.GetHashCode()
        End Function
    End Class
End Namespace
