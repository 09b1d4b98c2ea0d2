Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Processamento
Imports System.Web.HttpContext
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization


''' <summary>
''' Classe com os stereotypes de dependencias de processos
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "WPDP_PROCESSO_DEPENDENCIAS")> _
Public Class ProcessoDependencias

    ''' <summary>
    ''' Tipo dependecia
    ''' </summary>
    Dim _tipoDependente As Integer
    ''' <summary>
    ''' Id dependecia
    ''' </summary>
    <DMPIdProperty("PDP_N_CODIGO", 0, False)> _
    Public Property Id As Integer

    ''' <summary>
    ''' Id processo
    ''' </summary>
    <DMPProperty("PDP_N_PROCESSO_N_ID", 0, Nothing, False, False)> _
    Public Property ProcessoId As Integer

    ''' <summary>
    ''' Id dependecia
    ''' </summary>
    <DMPProperty("PDP_N_ID_DEPENDENTE", 0, Nothing, False, False)> _
    Public Property DependenteId As Integer

    ''' <summary>
    ''' Tipo dependecia
    ''' </summary>
    <DMPProperty("PDP_N_TIPO_DEPENDENTE", 0, Nothing, False, False)> _
    Friend Property DependenteTipoInt As Integer
        Get
            ' Only this integer view carries the column mapping. DependenteTipo is the typed
            ' view of the same field, so a value set through either one is read back through
            ' the other.
            Return _tipoDependente
        End Get
        Set(ByVal value As Integer)
            ' Any integer is accepted here as read from the column. No check is made against
            ' the members of Constantes.ComponenteProcesso.
            _tipoDependente = value
        End Set
    End Property

    ''' <summary>
    ''' Tipo dependecia
    ''' </summary>
    Public Property DependenteTipo As Constantes.ComponenteProcesso
        Get
            ' The column holds a plain integer, so a value with no matching member of
            ' Constantes.ComponenteProcesso still comes back, as an unnamed enum value.
            Return CType(_tipoDependente, Constantes.ComponenteProcesso)
        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            ' The enum is stored as its underlying integer, which is what DependenteTipoInt
            ' later hands to the mapper.
            _tipoDependente = value
        End Set
    End Property

    ''' <summary>
    ''' Alias de Atividade
    ''' </summary>
    <DMPProperty("PDP_C_ALIAS", 50, Nothing, False, False)> _
    Public Property AliasAtividade As String

    ''' <summary>
    ''' Id Etapa
    ''' </summary>
    <DMPProperty("PDP_C_ID_ETAPA", 0, Nothing, False, False)> _
    Public Property EtapaId As Integer

    ''' <summary>
    ''' Id Atividade
    ''' </summary>
    <DMPProperty("PDP_C_ID_ATIVIDADE", 0, Nothing, False, False)> _
    Public Property AtividadeId As Integer

    ''' <summary>
    ''' Two dependencies are equal when their Id matches. Process, dependent, type, alias, step
    ''' and activity are not compared.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        ' The argument is converted with CType before Id is read. An obj that is not a
        ' ProcessoDependencias is never equal.
        If TypeOf obj Is ProcessoDependencias AndAlso Id = CType(obj, ProcessoDependencias).Id Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The hash is the Id itself, so it matches Equals. Changing Id while the object sits in a
    ''' hash set or is a dictionary key leaves it in the wrong bucket, and it can no longer be
    ''' found.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class

''' <summary>
''' Mensagem de notificação para o aplicativo móvel
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "WPHM_PUSH_MESSAGE")> _
Public Class PushNotificationMessage

    ''' <summary>
    ''' Id
    ''' </summary>
    <DMPIdProperty("PHM_N_ID", 0, False)> _
    Public Overridable Property Id As Integer
    ''' <summary>
    ''' Item da etapa
    ''' </summary>
    <DMPManyToOne(GetType(EtapaItem), "PHM_ETI_N_ID", 0, False, False)> _
    Public Overridable Property StepItem As EtapaItem

    ''' <summary>
    ''' Dispositivo do usuário
    ''' </summary>
    <DMPManyToOne(GetType(DrataVia.Objects.UserDeviceInfo), "PHM_USD_N_ID", 0, False, False)> _
    Public Overridable Property UserDevice As DrataVia.Objects.UserDeviceInfo

    ''' <summary>
    ''' Data de Envio
    ''' </summary>
    <DMPProperty("PHM_D_DATE_SEND", 0, Nothing, False, False)> _
    Public Overridable Property SendDate As Nullable(Of DateTime)

    ''' <summary>
    ''' Numero de tentativas
    ''' </summary>
    <DMPProperty("PHM_N_COUNT_RETRY", 0, Nothing, False, False)> _
    Public Overridable Property CountRetry As Integer

    ''' <summary>
    ''' Mensagem
    ''' </summary>
    <DMPProperty("PHM_C_MESSAGE", 0, Nothing, False, False)> _
    Public Overridable Property Message As String


    Public Overrides Function Equals(obj As Object) As Boolean

        ' GetType compares exact runtime types. An instance of a class derived from
        ' PushNotificationMessage therefore never equals one, even with the same Id.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(PushNotificationMessage) Then
            Return False
        End If

        ' Once the type matches, only Id decides equality. Send date, retry count, device and
        ' message text are not compared.
        If Id = CType(obj, PushNotificationMessage).Id Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The hash is the Id itself, so it must not change while the message is used as a key in a
    ''' hash-based collection.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class

''' <summary>
''' Subprocesso iniciado por uma atividade
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "MWSUB_SUBPROCESS")> _
Public Class SubProcess

    ''' <summary>
    ''' Á identificação da atividade que da inicio ao subprocesso
    ''' </summary>
    <DMPIdProperty("SUB_N_ATV_N_CODIGO", 0, True)> _
    Public Property AtividadeId As Integer

    ''' <summary>
    ''' Cód. Diagrama
    ''' </summary>
    <DMPProperty("SUB_N_PRO_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ProcessoId As Integer

    ''' <summary>
    ''' Titulo
    ''' </summary>
    <DMPProperty("SUB_C_TITULO", 0, Nothing)> _
    Public Property Titulo As String

    ''' <summary>
    '''  Id da atividade que ira ser chamada no sub fluxo 
    ''' </summary>
    <DMPProperty("SUB_N_CALL_ATIVIDADE", 0, Nothing, False, False)> _
    Public Property CallAtividade As Integer

    ''' <summary>
    '''  Identifica quais os parametros que ira ser mapeado
    ''' </summary>
    <DMPProperty("SUB_C_PARAMS", 0, Nothing, False, False)> _
    Public Property Parameters As String

    ''' <summary>
    '''  Identifica quais system itens CF da atividade principal ira ser anexado 
    ''' </summary>
    <DMPProperty("SUB_C_ATTACHMENT", 0, Nothing, False, False)> _
    Public Property Attachment As String

    ''' <summary>
    '''  Indica se o subfluxo é processado em paralelo 
    ''' </summary>
    <DMPProperty("SUB_N_PARALLEL", 0, Nothing, False, False)> _
    Public Property Parallel As Boolean

    ''' <summary>
    ''' A subprocess is identified by the activity that starts it, which is its mapped id
    ''' column. Title, target process, parameters and parallel flag play no part in equality.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If TypeOf obj Is SubProcess AndAlso AtividadeId = CType(obj, SubProcess).AtividadeId Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The hash is the activity id, matching Equals. Keep AtividadeId fixed while the object is
    ''' held in a hash-based collection.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function

    ''' <summary>
    ''' Exordio para quando for identificar que um Alias duplicata
    ''' </summary>
    Public Class DuplicateAlias
        Inherits Exception
    End Class

End Class


''' <summary>
''' Classe com os dados minimos para a checagem dos objetos
''' </summary>
<Serializable> _
Public Class VerifyResult

    ''' <summary>
    ''' Identificador do objeto
    ''' </summary>
    Public Id As Integer

    ''' <summary>
    ''' Tipo
    ''' </summary>
    Public Type As String

    ''' <summary>
    ''' Nome
    ''' </summary>
    Public Name As String

    ''' <summary>
    ''' Ação para ser realizada em objeto
    ''' </summary>
    Public Action As String

    ''' <summary>
    ''' Descrição
    ''' </summary>
    Public Description As String

End Class

''' <summary>
''' Classe com os horarios de trabalho para cada tipo de usuario
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "WWKD_WORKDAYS")> _
Public Class Workdays

    ''' <summary>
    ''' Identificador do objeto
    ''' </summary>
    <DMPIdProperty("WKD_N_CODIGO", 0, False)> _
    Public Property Id As Integer

    ''' <summary>
    ''' Processo ao qual o horario pertence
    ''' </summary>
    <DMPProperty("WKD_N_PRO_N_CODIGO", 0, Nothing, False, False)> _
    Public Property ProcessoId As Integer


    ''' <summary>
    ''' Etapa a qual o horario pertence
    ''' </summary>
    <DMPProperty("WKD_N_ETA_N_CODIGO", 0, Nothing, False, False)>
    Public Property EtapaId As Integer

    ''' <summary>
    ''' Segunda a sexta - euqipe inicio -> usado tambem para a etapa depois usado para o inicio da etapa
    ''' </summary>
    <DMPProperty("WKD_C_SEG_SEX_INI", 5, Nothing, False, False)> _
    Public Property SegSexIni As String

    ''' <summary>
    ''' Segunda a sexta - euqipe fim -> usado tambem para a etapa depois usado para o fim da etapa
    ''' </summary>
    <DMPProperty("WKD_C_SEG_SEX_FIM", 5, Nothing, False, False)> _
    Public Property SegSexFim As String

    ''' <summary>
    ''' Sabado - euqipe inicio -> usado tambem para a etapa depois usado para o inicio da etapa
    ''' </summary>
    <DMPProperty("WKD_C_SABADO_INI", 5, Nothing, False, False)> _
    Public Property SabadoIni As String

    ''' <summary>
    ''' Sabado - euqipe fim -> usado tambem para a etapa depois usado para o fim da etapa
    ''' </summary>
    <DMPProperty("WKD_C_SABADO_FIM", 5, Nothing, False, False)> _
    Public Property SabadoFim As String

    ''' <summary>
    ''' Domingo- euqipe inicio -> usado tambem para a etapa depois usado para o inicio da etapa
    ''' </summary>
    <DMPProperty("WKD_C_DOMINGO_INI", 5, Nothing, False, False)> _
    Public Property DomingoIni As String

    ''' <summary>
    ''' Domingo - euqipe fim -> usado tambem para a etapa depois usado para o fim da etapa
    ''' </summary>
    <DMPProperty("WKD_C_DOMINGO_FIM", 5, Nothing, False, False)> _
    Public Property DomingoFim As String


    ''' <summary>
    ''' A working-hours row is identified by its Id alone. Process, step and the six start and
    ''' end times are not compared.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        ' The argument is converted with CType to Workdays before Id is read. An obj that is
        ' not a Workdays is never equal.
        If TypeOf obj Is Workdays AndAlso Id = CType(obj, Workdays).Id Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The hash is the Id itself, matching Equals. Changing Id while the object is a key in a
    ''' hash-based collection makes it unreachable.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class

Namespace Processamento

    ''' <summary>
    ''' Classe com os itens para processamento, rastreamento
    ''' </summary>
    <Serializable> _
    Public Class ItemProcessamento

        ''' <summary>
        ''' Identificador do objeto
        ''' </summary>
        Private _Guid As String

        ''' <summary>
        ''' Status
        ''' </summary>
        Private _ItemStatus As Constantes.StatusProcessamento

        ''' <summary>
        ''' Parametros de execução
        ''' </summary>
        Private _ExecParams As ExecParametros

        ''' <summary>
        ''' Inicializa o objeto ao criar uma instância
        ''' </summary>
        Public Sub New()
            ' Each new item gets a fresh GUID in string form. ProcessingId has no setter, so this
            ' value is the item's identity for its whole life. It is also the value
            ' LoadedControl.ProcessingId refers to.
            _Guid = System.Guid.NewGuid.ToString
        End Sub

        ''' <summary>
        ''' Identificador do objeto
        ''' </summary>
        Public ReadOnly Property ProcessingId() As String
            Get
                ' This is read-only because equality and the hash both depend on this value.
                ' Status and execution parameters can change without affecting identity.
                Return _Guid
            End Get
        End Property

        ''' <summary>
        ''' Status
        ''' </summary>
        Public Property ItemStatus() As Constantes.StatusProcessamento
            Get
                Return _ItemStatus
            End Get
            Set(ByVal value As Constantes.StatusProcessamento)
                ' The status can change freely, because identity comes only from ProcessingId.
                _ItemStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Parametros de execução
        ''' </summary>
        Public Property ExecParams() As ExecParametros
            Get
                Return _ExecParams
            End Get
            Set(ByVal value As ExecParametros)
                ' The parameters are held by reference. Changes made through the object passed in
                ' remain visible through this property.
                _ExecParams = value
            End Set
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Items are the same when their GUID strings match, whatever their status or execution
            ' parameters. The string comparison follows the file's Option Compare setting.
            If TypeOf obj Is ItemProcessamento AndAlso _Guid = CType(obj, ItemProcessamento).ProcessingId Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The hash is taken from the same GUID string that Equals compares. Because that
            ' string is fixed in the constructor, the hash never changes for an item.
            Return _Guid.GetHashCode
        End Function

    End Class

    ''' <summary>
    ''' Classe que representa o controle carregado em tela para um certo item de processamento
    ''' </summary>
    <Serializable> _
    Public Class LoadedControl

        ''' <summary>
        ''' Nome do controle ascx a ser carregado
        ''' </summary>
        Private _ControlName As String

        ''' <summary>
        ''' Identificação numérica do parametro ao qual este controle representa em tela
        ''' </summary>
        Private _ParamId As Integer

        ''' <summary>
        ''' Identificação única do item de processamento
        ''' </summary>
        Private _ProcessingId As String

        ''' <summary>
        ''' processa em lote
        ''' </summary>
        Private _ProcessarLote As Boolean

        ''' <summary>
        ''' Nome do controle ascx a ser carregado
        ''' </summary>
        Public Property ControlName As String
            Get
                Return _ControlName
            End Get
            Set(ByVal value As String)
                _ControlName = value
            End Set
        End Property

        ''' <summary>
        ''' Identificação numérica do parametro ao qual este controle representa em tela
        ''' </summary>
        Public Property ParamId As Integer
            Get
                Return _ParamId
            End Get
            Set(ByVal value As Integer)
                _ParamId = value
            End Set
        End Property

        ''' <summary>
        ''' Identificação única do item de processamento
        ''' </summary>
        Public Property ProcessingId As String
            Get
                Return _ProcessingId
            End Get
            Set(ByVal value As String)
                ' This is a plain string with no link enforced to an existing ItemProcessamento.
                ' It is expected to hold the value of ItemProcessamento.ProcessingId for the item
                ' this control shows.
                _ProcessingId = value
            End Set
        End Property

        ''' <summary>
        ''' processa em lote
        ''' </summary>
        Public Property ProcessarLote As Boolean
            Get
                Return _ProcessarLote
            End Get
            Set(ByVal value As Boolean)
                ' This flag only records whether the control belongs to batch processing. It
                ' changes nothing in this class.
                _ProcessarLote = value
            End Set
        End Property

        ''' <summary>
        ''' Inicializa o controle
        ''' </summary>
        ''' <param name="controlName">Nome do controle ascx a ser carregado</param>
        ''' <param name="idParametro">Identificação numérica do parametro ao qual este controle representa em tela</param>
        ''' <param name="processingId">Identificação única do item de processamento</param>
        ''' <param name="processaLote">Processa em lote</param>
        Public Sub New(ByVal controlName As String, ByVal idParametro As Integer, ByVal processingId As String, ByVal processaLote As Boolean)
            ' The values are assigned through the properties with no checks. An empty control name
            ' or processing id is accepted as given.
            Me.ControlName = controlName
            Me.ParamId = idParametro
            Me.ProcessingId = processingId
            Me.ProcessarLote = processaLote
        End Sub

    End Class

    ''' <summary>
    ''' Classe com o retorno do processamento de um lote
    ''' </summary>
    <Serializable> _
    Public Class RetornoLote

        ''' <summary>
        ''' Item de parametro usado para processar o lote
        ''' </summary>
        Public Item As Execucao.ItemParametro

        ''' <summary>
        ''' Lista de saida dos itens
        ''' </summary>
        Public Saidas As New List(Of Integer)

        ''' <summary>
        ''' Retorno gerado para a finalização do lote
        ''' </summary>
        Public Retorno As Constantes.RetornoAtividade

        ''' <summary>
        ''' Construtor para finalização da lote
        ''' </summary>
        ''' <param name="ItemInfo">Item de parametro que representa o lote geral</param>
        ''' <param name="Status">Status de saida gerado pelo processamento do lote</param>
        Public Sub New(ByVal ItemInfo As Execucao.ItemParametro, ByVal Status As Constantes.RetornoAtividade)
            ' Saidas is already an empty list here, because field initializers run before this
            ' constructor body. Callers add output ids to it rather than replacing it. A batch
            ' with no outputs still has a non-null, empty list.
            Me.Item = ItemInfo
            ' Item and Retorno are stored as given. The return status describes the whole batch,
            ' not each output in Saidas.
            Me.Retorno = Status
        End Sub

    End Class

End Namespace

Namespace Published

    ''' <summary>
    ''' Classe que representa um formulário
    ''' </summary>
    <Serializable>
    <DMPTableClass("WFWorkflow", "FFOR_FORMULARIO")>
    Public Class Form

        ''' <summary>
        ''' Identificador do objeto
        ''' </summary>
        <DMPIdProperty("FOR_N_CODIGO", 0)>
        Public Property Id As Integer

        ''' <summary>
        ''' Portal do objeto
        ''' </summary>
        <DMPProperty("FOR_N_POR_N_CODIGO", 0)>
        Public Property PortalId As Integer

        ''' <summary>
        ''' Área a qual o formulario está
        ''' </summary>
        <DMPProperty("FOR_N_ARE_N_CODIGO", 0)>
        Public Property AreaId As Integer

        ''' <summary>
        ''' Titulo
        ''' </summary>
        <DMPProperty("FOR_C_TITULO", 0)>
        Public Property Titulo As String

        ''' <summary>
        ''' Alias
        ''' </summary>
        <DMPProperty("FOR_C_APELIDO", 0)>
        Public Property Apelido As String

        ''' <summary>
        ''' Formulario de sistema
        ''' </summary>
        <DMPProperty("FOR_B_SYSTEMFORM", 0)>
        Public Property SystemForm As Boolean

        ''' <summary>
        ''' Data de publicação
        ''' </summary>
        <DMPProperty("FOR_D_PUBLICACAO", 0)>
        Public Property DataPublicacao As Nullable(Of DateTime)

        ''' <summary>
        ''' Id do Publicador
        ''' </summary>
        <DMPProperty("FOR_N_USU_PUBLICADOR", 0)>
        Public Property Publicador As Nullable(Of Integer)

        ''' <summary>
        ''' Id do edidtor
        ''' </summary>
        <DMPProperty("FOR_N_USU_EDITOR", 0)>
        Public Property Editor As Nullable(Of Integer)

        ''' <summary>
        ''' Data da ultima alteração
        ''' </summary>
        <DMPProperty("FOR_D_EDICAO", 0)>
        Public Property DataEdicao As Nullable(Of DateTime)

        ''' <summary>
        ''' Código do Layout para o objeto 
        ''' </summary>
        <DMPProperty("FOR_C_LAYOUT", 0)>
        Public Property FormLayout As String

        ''' <summary>
        ''' Fontes de dados para processamento
        ''' </summary>
        <DMPProperty("FOR_C_DATASOURCES", 0)>
        Public Property DataSources As String

        ''' <summary>
        ''' Configuração do Formulário
        ''' </summary>
        <DMPProperty("FOR_C_CONFIGURATION", 0)>
        Public Property Configuration As String

        ''' <summary>
        ''' Configuraçào execução do Formulário
        ''' </summary>
        <DMPProperty("FOR_C_EXECCONFIG", 0)>
        Public Property ExecConfig As String

        ''' <summary>
        ''' Representa que esse formulário foi desenvolvido e é usado em processos de workflow
        ''' </summary>
        <DMPProperty("FOR_B_USEWORKFLOW")>
        Public Property IsWorkflowForm As Boolean

    End Class

End Namespace
