' Declares mapped classes for workflow processes. Processo maps a WPRO_PROCESSO row. Through its
' MetadataObject base it also exposes settings that are not columns but keyed values, read and
' written with GetMetaValue and SetMetaValue. ProcessStatus maps the same table and key column but
' only the active flag, giving a narrower view of a Processo row. ProcessGPSView and Prioridade
' map their own tables and compare by numeric Id, whereas Processo compares by its Identifier
' string.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
Imports DrataVia.Objects
Imports System.ComponentModel.Composition
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Namespace Global.DrataVia.WFWorkflow.Objects

    ''' <summary>
    ''' Uses the same table and key column as Processo, but maps only PRO_N_ATIVO, so an instance
    ''' carries just the id and the active flag.
    ''' </summary>
    <Serializable>
    <DMPTableClass("ElvaNo", "WPRO_PROCESSO")>
    Public Class ProcessStatus

        ''' <summary>
        ''' The Processo.Id
        ''' </summary>
        <DMPIdProperty("PRO_N_CODIGO")> Public Property Id As Integer

        <DMPProperty("PRO_N_ATIVO")> Public Property Ativo As Boolean


    End Class

    ''' <summary>
    ''' Id is the mapper's key column, while Equals and GetHashCode use the Identifier string, which
    ''' the constructor sets to a new GUID.
    ''' </summary>
    <Serializable>
    <DMPTableClass("ElvaNo", "WPRO_PROCESSO")>
    Public Class Processo
        Inherits MetadataObject

        <DMPIdProperty("PRO_N_CODIGO")>
        Public Property Id As Integer

        <DMPProperty("PRO_C_NOME", 50)>
        Public Property Nome As String

        <DMPProperty("PRO_C_DESCRICAO")>
        Public Property Descricao As String

        Private _gestores As String

        <DMPProperty("PRO_C_GESTORES")>
        Public Property Gestores As String
            Get
                Return _gestores
            End Get
            Set(value As String)

                ' The raw value is stored first, so blank input (Nothing, empty or whitespace) is
                ' kept exactly as given; only other values are normalized below.
                _gestores = value

                If String.IsNullOrWhiteSpace(_gestores) Then
                Else
                    ' Lower-cases the value and ensures it ends in ';'. For example, "X;Y" becomes
                    ' "x;y;", while "x;" only loses nothing and "X;" becomes "x;".
                    _gestores = _gestores.ToLower
                    If Not _gestores.EndsWith(";") Then
                        _gestores &= ";"
                    End If
                End If
            End Set
        End Property

        <DMPProperty("PRO_N_ARE_N_CODIGO")>
        Public Property AreaId As Integer

        ''' <summary>
        ''' 3 - Caso uma alteração não esteja ativa, é considerada "Em construção"
        ''' </summary>
        <DMPProperty("PRO_N_ATIVO")>
        Public Property Ativo As Boolean

        ''' <summary>
        ''' 2 - Indica que o processo entrou em modo de edição (WARNING somente em Update!!!)
        ''' </summary>
        <DMPProperty("PRO_N_EDICAO")>
        Public Property Edicao As Boolean

        <DMPProperty("PRO_D_CRIACAO")>
        Public Property Criacao As Nullable(Of Date)

        <DMPProperty("PRO_N_USU_CRIADOR")>
        Public Property UsuCriador As Integer

        ''' <summary>
        ''' 1 - Todo processo possui apenas uma alteração ativa
        ''' </summary>
        ''' <remarks>Data de alteração de definição da Etapa Ativa do processo (também data de ativação do processo)</remarks>
        <DMPProperty("PRO_D_ALTERACAO")>
        Public Property Alteracao As Nullable(Of Date)

        <DMPProperty("PRO_N_USU_ALTERADOR")>
        Public Property UsuAlterador As Integer

        ''' <summary>
        ''' Preenchido com -1 em caso da coluna no banco ser NULA
        ''' </summary>
        <DMPProperty("PRO_N_ARQUIVAMENTO")>
        Public Property Arquivamento As Int16

        <DMPProperty("PRO_N_ETA_INICIAL")>
        Public Property EtaInicial As Integer

        <DMPProperty("PRO_C_TITULOITEM", 200)>
        Public Property TituloItem As String

        <DMPProperty("PRO_C_DESIGN")>
        Public Property Design As String


        ''' <summary>
        ''' Caso o processo possua um contador a ser utilizado
        ''' </summary>
        <DMPProperty("PRO_N_USECOUNTER")>
        Public Property UseCounter As Boolean

        ''' <summary>
        ''' Indica se o sistema deve (automaticamente) descartar entradas de potenciais itens duplicados durante a importação em lote
        ''' </summary>
        <DMPProperty("PRO_N_SKIPDUPLICATE")>
        Public Property SkipDuplicate As Boolean

        ''' <summary>
        ''' Determina o comportamento do sistema com relação ao DRAD.
        ''' Caso este campo possua false, nenhum arquivo será enviado para o DRAD, independente de como a etapa esteja configurada para envio.
        ''' </summary>
        <DMPProperty("PRO_N_ADDFILE")>
        Public Property AddFile As Nullable(Of Boolean)

        ''' <summary>
        ''' Determina o comportamento do sistema com relação a edição de comentários no DRAD.
        ''' Caso este campo possua false, não será possível adicionar (edit) comentário algum em um documento
        ''' </summary>
        <DMPProperty("PRO_N_ADDCOMMENT")>
        Public Property AddComment As Nullable(Of Boolean)

        ''' <summary>
        ''' The override binds the base class's Metadados text to column PRO_C_METADATA.
        ''' </summary>
        <DMPProperty("PRO_C_METADATA")>
        Public Overrides Property Metadados As String

        <DMPProperty("PRO_C_IDENTIFIER")>
        Public Property Identifier As String

        <DMPProperty("PRO_N_DELETED")>
        Public Property Deleted As Boolean

        Public ReadOnly Overrides Property XMLRootName As String
            Get
                Return "PROCESSMETAINFO"
            End Get
        End Property

        ''' <summary>
        ''' This and the following settings have no columns of their own. Each reads a key through
        ''' the inherited GetMetaValue, whose second argument is the getter's default (False or
        ''' empty string), and writes through SetMetaValue.
        ''' </summary>
        Public Property RemoverId As Boolean
            Get
                Return GetMetaValue("RemoverId", False)
            End Get
            Set(value As Boolean)
                SetMetaValue("RemoverId", value)
            End Set
        End Property

        Public Property KeepItem As Boolean
            Get
                Return GetMetaValue("KeepItem", False)
            End Get
            Set(value As Boolean)
                SetMetaValue("KeepItem", value)
            End Set
        End Property

        Public Property AgruparAnexos As Boolean
            Get
                Return GetMetaValue("AgruparAnexos", False)
            End Get
            Set(value As Boolean)
                SetMetaValue("AgruparAnexos", value)
            End Set
        End Property

        Public Property SemDetalhe As String
            Get
                Return GetMetaValue("SemDetalhe", "")
            End Get
            Set(value As String)
                SetMetaValue("SemDetalhe", value)
            End Set
        End Property

        Public Property ModeloEnvioMensagem As String
            Get
                Return GetMetaValue("ModeloEnvioMensagem", "")
            End Get
            Set(value As String)
                SetMetaValue("ModeloEnvioMensagem", value)
            End Set
        End Property

        Public Property ModeloRespostaMensagem As String
            Get
                Return GetMetaValue("ModeloRespostaMensagem", "")
            End Get
            Set(value As String)
                SetMetaValue("ModeloRespostaMensagem", value)
            End Set
        End Property

        Public Property SemGPS As String
            Get
                Return GetMetaValue("SemGPS", "")
            End Get
            Set(value As String)
                SetMetaValue("SemGPS", value)
            End Set
        End Property

        Public Property GPSSimplificado As String
            Get
                Return GetMetaValue("GPSSimplificado", "")
            End Get
            Set(value As String)
                SetMetaValue("GPSSimplificado", value)
            End Set
        End Property

        Public Property PrazoDinamico As String
            Get
                Return GetMetaValue("PrazoDinamico", "")
            End Get
            Set(value As String)
                SetMetaValue("PrazoDinamico", value)
            End Set
        End Property

        Public Property [Alias] As String
            Get
                Dim ret As String

                ret = GetMetaValue("Alias", "")

                ' Reading has a side effect. When the stored alias is blank, it is derived from
                ' Nome with Text.ClearString and written back. Later reads then return that stored
                ' value, even if Nome changes afterwards.
                If String.IsNullOrWhiteSpace(ret) Then

                    ret = Text.ClearString(Nome)
                    SetMetaValue("Alias", ret)

                End If

                Return ret

            End Get
            Set(value As String)
                SetMetaValue("Alias", value)
            End Set
        End Property

        ''' <summary>
        ''' Indicates if this process is available for inclusion in mobile environment
        ''' </summary>
        Public Property AllowMobile As Boolean
            Get
                ' Uses the typed getter and, unlike the other flags here, defaults to True, so a
                ' process without this key counts as available for mobile.
                Return GetMetaValueTyped(Of Boolean)("AllowMobile", True)
            End Get
            Set(value As Boolean)
                SetMetaValue("AllowMobile", value)
            End Set
        End Property

        Public Property Ativacao As Nullable(Of Date)
            Get

                Dim ret As Date

                ' Date is a value type, so Nothing here means Date's default value, and ret can
                ' never be null.
                ret = GetMetaValueTyped(Of Date)("Ativacao", Nothing)

                ' A read that yields the default date counts as unset. In that case an active
                ' process falls back to Alteracao, and anything else yields Nothing. For example,
                ' with no stored date, Ativo True and Alteracao set, the result is Alteracao; with
                ' Ativo False, the result is Nothing.
                If Not ret = Nothing Then
                    Return ret

                Else

                    If Ativo AndAlso Alteracao IsNot Nothing Then
                        Return Alteracao
                    Else
                        Return Nothing
                    End If

                End If


            End Get
            Set(value As Nullable(Of Date))
                SetMetaValue("Ativacao", value)
            End Set
        End Property

        Public Sub New()

            ' Every new instance starts with its own GUID, so two freshly constructed processes
            ' never compare equal until one's Identifier is replaced.
            Identifier = System.Guid.NewGuid.ToString

        End Sub

        ''' <summary>
        ''' Equality rests only on Identifier, so two objects with different Id values but the same
        ''' Identifier are equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim ret As Boolean = False

            If Identifier = DirectCast(obj, Processo).Identifier Then
                ret = True
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Hashes the same Identifier that Equals compares, keeping hashing consistent with
        ''' equality.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Identifier.GetHashCode()
        End Function

    End Class

    <Serializable>
    <DMPTableClass("ElvaNo", "WPVW_PROCESSGPSVIEW")>
    Public Class ProcessGPSView

        <DMPIdProperty("PVW_N_ID")>
        Public Property Id As Integer

        <DMPProperty("PVW_C_IDENTIFIER", 36)>
        Public Property Identifier As String

        <DMPProperty("PVW_PRO_N_CODIGO")>
        Public Property ProcessId As Integer

        <DMPProperty("PVW_C_NAME", 255)>
        Public Property Name As String

        <DMPProperty("PVW_C_ACCESSLIST", 100)>
        Public Property AccessList As String

        <DMPProperty("PVW_C_PROVIDER", 36)>
        Public Property ProviderIdentifier As String

        <DMPProperty("PVW_C_CONFIG")>
        Public Property Configuration As String

        <DMPProperty("PVW_N_PRIORITY")>
        Public Property Priority As Integer


        ''' <summary>
        ''' Requires the exact runtime type, so an instance of a derived class never equals a
        ''' ProcessGPSView; after that check, only Id is compared.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim ret As Boolean = False

            If Not obj.GetType Is GetType(ProcessGPSView) Then
                ret = False
            Else

                If Id = CType(obj, ProcessGPSView).Id Then
                    ret = True
                Else
                    ret = False
                End If

            End If

            Return ret

        End Function

        ''' <summary>
        ''' Returns Id itself, matching the Id-only equality. Instances whose Id was never set all
        ''' hold 0, so they compare equal and share a hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function

    End Class


    <Serializable>
    <DMPTableClass("ElvaNo", "WPRI_PRIORIDADE")>
    Public Class Prioridade

        <DMPIdProperty("PRI_N_CODIGO")>
        Public Property Id As Integer

        ''' <summary>
        ''' ScriptIgnore drops ProcessoId from JavaScriptSerializer output.
        ''' </summary>
        <ScriptIgnore()> <DMPProperty("PRI_N_PRO_N_CODIGO")>
        Public Property ProcessoId As Integer

        <DMPProperty("PRI_C_TITULO", 20)>
        Public Property Titulo As String

        <DMPProperty("PRI_N_VALOR")>
        Public Property Valor As Integer

        ''' <summary>
        ''' Compares Id alone, so two priorities with different Titulo or Valor but the same Id are
        ''' equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim ret As Boolean = False

            If Id = CType(obj, Prioridade).Id Then
                ret = True
            Else
                ret = False
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Uses Id as the hash code, consistent with the Id-only equality.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function

    End Class


End Namespace
