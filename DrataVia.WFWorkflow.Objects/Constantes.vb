Imports DrataVia.Library

''' <summary>
''' Classe com valores constantes
''' </summary>
Public Module Constantes

#Region "SUB-Classes com Constantes"

    Public Enum TipoEtapa As Short '(short (int16)
        NaoConfigurada = 0 '0
        Normal = 1 '1
        VinculadaExecutor = 2
        VinculadaGerador = 3
        OriginadorAcao = 4

        ' Outros nomes usados pelo motor para os mesmos tipos.
        Etapa = Normal
        PontoDeSaida = Normal
        Executor = VinculadaExecutor
        Dono = VinculadaGerador
        Historico = OriginadorAcao
        PontoEntrada = 5

        ' Nomes usados pela interface (DrataVia.WFWorkflow.UI).
        Vinculada = VinculadaExecutor
        Vinculada_Usuario = VinculadaExecutor
        ' Um tipo próprio: a janela do item executa a etapa em vez de mostrar suas decisões.
        AutomaticExecution = 6
    End Enum

    Public Enum TipoInclusao As Short '(short (int16)
        NaoConfigurado = -1
        ViaFluxo = 0
        Qualquer = 1
    End Enum

    Public Enum TipoDistribuicao As Short '(short (int16)
        Distribuidor = 0
        Condensador = 1
    End Enum

    Public Enum TipoSaida As Short '(short (int16)
        SemSaida = 0
        SaidaUnica = 1
        ''' <summary>
        ''' No member has value 2, so code that walks the range 0 to 4 will meet an unnamed value.
        ''' </summary>
        SaidasConfiguradas = 3
        SaidasIlimitadas = 4

        ' Nomes usados na criação de atividades (Domain.Node): módulos que recebem a saída padrão.
        Anexos = SaidaUnica
        Registros = SaidasIlimitadas
    End Enum

    Public Enum TipoEntrada As Short '(short (int16)
        SemEntrada = 0
        EntradaUnica = 1
        EntradasIlimitadas = 2

        ' Nomes usados na instalação dos módulos (Lorvavex.Workflow ModuleInstall).
        nenhum = SemEntrada
        ouComQuantidadeMinimaParaProxima = EntradasIlimitadas
    End Enum


    'ESTADO DE PROCESSAMENTO DO ITEM:
    Public Enum StatusProcessamento As Short
        EmProcessamento = 0
        AguardandoProcessamento = 1
        AguardandoLote = 2
        Cancelado = 3
        FinalizadoOK = 4
        FinalizadoErro = 5
        ErroInterface = 6
        IniciarEncadeamento = 7

        ' Nomes usados pelo gerenciador de execução (Services.Manager, MobileManager) para os mesmos estados.
        Ocioso = AguardandoProcessamento
        Pendente = AguardandoProcessamento
        EmLote = AguardandoLote
        Finalizado = FinalizadoOK
        Concluido = FinalizadoOK
        Sucesso = FinalizadoOK
        Erro = FinalizadoErro
        [Interface] = ErroInterface
        RedirectChain = IniciarEncadeamento
        Chained = IniciarEncadeamento
    End Enum

    'STATUS DE EXECUÇÃO DE UMA AÇÃO:
    Public Enum StatusAcao As Short
        PendenteExecucao = 0
        EmExecucao = 1
        FinalizadaErro = 2
        ''' <summary>
        ''' Falhou e volta a ser executada (AcaoItem.ListReexecute / GetNextReexecution).
        ''' </summary>
        FalhaTentarNovamente = 3

        ' Outros nomes usados pelo motor (Domain.AcaoItem, Engine.Acao) para os mesmos estados.
        Nova = PendenteExecucao
        Pendente = PendenteExecucao
        Selecionada = EmExecucao
        Erro = FinalizadaErro
    End Enum

    Public Enum ApresentacaoControle As Short
        Mostrar = 0
        Esconder = 1
        MostrarSimplificado = 2
    End Enum

    'TIPOS DE FILTROS:
    Public Enum FilterType As Short
        NotDefined = 0
        ''' <summary>
        ''' Members without an explicit value count up from the previous one, so Attached is 1 and
        ''' Late is 8. Inserting a member shifts every later value.
        ''' </summary>
        Attached
        NotAttached
        Today
        Week
        Month
        Owned
        Pending
        Late

        ' Nomes usados pela interface (DrataVia.WFWorkflow.UI); Closed (itens encerrados) não tem correspondente acima.
        ' Na área de trabalho (WFAreaTrabalho.GetFilterParams) NoShow/STAFF são os itens vinculados ao
        ' usuário e Unknow/TEAM os não vinculados, Overdue vence hoje, LateStart já venceu, MyFiles são os
        ' itens do usuário e MyFilesToday os pendentes há mais de uma semana.
        Closed = 9
        Historic = Closed
        AllCases = NotDefined
        NoShow = Attached
        None = NotDefined
        Unknow = NotAttached
        DueToday = Today
        ENestaData = Month
        Hoje = Today
        DueThisWeek = Week
        EstaSemana = Week
        LastWeek = Pending
        WeekToComplete = Week
        DueThisMonth = Month
        MonthToComplete = Month
        LateStart = Late
        Overdue = Today
        Vencidas = Late
        MinhasMyRequests = Owned
        MyItens = Owned
        MyFiles = Owned
        MyFilesToday = Pending
        Pendentes = Pending
        STAFF = Attached
        TEAM = NotAttached
    End Enum

    'TIPOS DE LISTAS:
    Public Enum ListType As Short
        NotDefined = 0
        ''' <summary>
        ''' The implicit values run from Inbox = 1 to Creation = 5.
        ''' </summary>
        Inbox
        MyItems
        Observers
        ControlPanel
        Creation

        ' Outros nomes usados pelas listagens para os mesmos tipos.
        caixadeentrada = Inbox
        ListMyItems = MyItems
        Observer = Observers
        GESTOR = ControlPanel
        SUPERVISOR = Observers
        PendingProcess = MyItems
        ItensObservando = Observers

        ' Nomes usados pela interface (DrataVia.WFWorkflow.UI).
        PROCESS = Inbox
        Tasks = Inbox
        OUTLOOK = Inbox
        Batch = Inbox
        Mine = MyItems
        MyProcess = MyItems
        Requests = MyItems
        Processos_Abertos = MyItems
        Manager = ControlPanel
        Panel = ControlPanel
        CreateOnly = Creation
        Todas = NotDefined
        All = NotDefined
        ' Both é uma escolha própria (WFAreaTrabalho.LoadItemConfig), não a lista padrão (NotDefined).
        Both = 6
        ListAll = NotDefined
        Lista_Vazia = NotDefined
        None = NotDefined
    End Enum

    Public Enum InterfaceType As Integer
        ''' <summary>
        ''' Mobile is 2 and Service is 3. No member is 0, which is the value of an unassigned
        ''' InterfaceType.
        ''' </summary>
        Browser = 1
        Mobile
        Service

        ' Sem interface (serviços de console), e execuções pedidas por outros sistemas, que não carregam controles.
        [Nothing] = 0
        API = 4
        ConnectedService = API
        Workflow = API
        EmailApproval = API
        Externo = Mobile

        ' Outros nomes dados pelos módulos e pela interface.
        Alvitix = Mobile
        Desktop = Browser
        Web_Mobile = Mobile
        Item = Browser
        PORTALWF = Browser
        Scheduler = Service
        WEBSERVICE = API
    End Enum

    'Tipos de Analytics
    Public Enum AnalyticsType As Short
        NotDefined = 0
        ''' <summary>
        ''' The implicit values are Processes 1, Groups 2 and Users 3.
        ''' </summary>
        Processes
        Groups
        Users

        ' Nomes usados pela interface (DrataVia.WFWorkflow.UI).
        None = NotDefined
        Process = Processes
        ' Listas pedidas por link (WFAnalytics.LoadItemConfig), cada uma com o seu ramo.
        Item = 6
        Product = 5
        SLA = 4
        Role = Groups
        User = Users
    End Enum

    'TIPO DE COMPONENTE DA MODELAGEM
    Public Enum ComponenteProcesso As Short
        ''' <summary>
        ''' Importacao.TipoMapeamento repeats values 0 to 18 under the same names, so change both
        ''' together. Values 14 and 19 are unused, and 20 to 22 have no TipoMapeamento counterpart.
        ''' </summary>
        Qualquer = 0
        Decisao = 1
        Etapa = 2
        Atividade = 3
        Observador = 4
        Filtro = 5
        Distribuidor = 6
        Inicio = 7
        PontoSemVolta = 8
        Fim = 9
        PontoEntrada = 10
        Condensador = 11
        AtividadeSaida = 12
        Atalho = 13
        CancelaItem = 15
        AssinaDecisao = 16
        PontodeParada = 17
        DelegaItem = 18
        SaidaEtapa = 22

        ' O início de um subprocesso que o motor executa (SubProcess, SubProcessStart de DrataVia.WFWorkflow.UI) é uma atividade:
        ' Engine.Execucao.ProcessaComponentes a executa e segue as suas saídas como as de uma atividade.
        SubProcesso = Atividade

        ' Componentes sem correspondente nos valores acima.
        MacroAtividade = 20
        TemplateBloco = 21
        SLA = Importacao.TipoMapeamento.SLA

        ' Outros nomes dados pelo motor, pelas listagens e pela verificação de processos aos mesmos
        ' componentes (ProcessVerify liga cada ClassId a um destes nomes).
        Nenhum = Qualquer
        Undefined = Qualquer
        DDP = Decisao
        Decision = Decisao
        ConditionalGate = AssinaDecisao
        DecisionLibrary = AssinaDecisao
        RoteamentoDecisao = AssinaDecisao
        MergeGateway = AssinaDecisao
        Process = Etapa
        Fork = Etapa
        Item = Etapa
        Task = Atividade
        Cenario = Atividade
        TaskLibrary = AtividadeSaida
        CampoUpdate = AtividadeSaida
        [Event] = Observador
        FiltroOrigem = Filtro
        Gateway = Filtro
        EventoTimer = Distribuidor
        DelimitadorInicioPM = Inicio
        Escalonamento = Inicio
        EscalonamentoEtapa = Inicio
        PortalClass = Inicio
        Evento = PontoSemVolta
        Wait = PontoSemVolta
        SemRetorno = PontoSemVolta
        FimProcesso = Fim
        Finalizacao = Fim
        FinalizeWorkflow = Fim
        EndEvent = Fim
        Mensagem = Fim
        PontoDeEntrada = PontoEntrada
        EntryPoint = PontoEntrada
        StartPoint = PontoEntrada
        SaidaDados = PontoEntrada
        DocumentoModelo = PontoEntrada
        CondensadorC = Condensador
        Condenser = Condensador
        ServicoAbstrato = Condensador
        CPS = Atalho
        Cancelar = CancelaItem
        IntermediateCancel = CancelaItem
        Digitacao = CancelaItem
        PontoParada = PontodeParada
        Servico = PontodeParada
        FimEtapa = SaidaEtapa
        empItemSubprocesso = SubProcesso
        SubprocessoLibrary = SubProcesso
        ' Ação agendada que move o item para uma etapa (Engine.Acao.DesviaItem): executada como etapa.
        Acao = MacroAtividade

        ' Nomes usados pelos serviços (Manager, DocumentationGen, marcadores).
        View = Etapa
        Execucao = Atividade
        Liberacao = Decisao
        EtapaProc = Etapa
        Processo = Process
        InicioProcesso = Inicio
        ProcessoInicio = PontoEntrada
        Ligacao = SaidaEtapa
        Retorno = PontoSemVolta
        ZeraExecCancel = 23
        FimSubprocesso = 24
        SECAO = Atividade

        ' Nomes usados pela interface (DrataVia.WFWorkflow.UI) e pelos módulos (DrataVia): origens de execução, tipos de histórico e elementos dos marcadores (ConfigMarker).
        NaoIdentificado = Qualquer
        NONE = Qualquer
        Subprocess = SubProcesso
        DesvioCaminho = Etapa
        FinalizaItem = Fim
        PainelControle = Fim
        WEBSERVICE = Fim
        ModuloExterno = Atividade
        ExceptionEvent = 25
        Arquivar = 26
        Atribuicao = 27
        ItemEtapa = 28
        ItemDetails = 29
        elBlocoProcesso = Etapa
        elCaixaSaida = Decisao
        elAtividadeProcesso = Observador
        elConector = Filtro
        elEtapaProcesso = PontoSemVolta
        elNota = PontoEntrada
        elNotificacao = Fim
        elOLAP = Atalho
        elRegraNegocio = Condensador
        elTarefa = Distribuidor
        elWebService = CancelaItem
        elWorkflow = PontodeParada
        elArea = Atividade

        ' O anexo como origem de uma entrada de histórico (DrataVia.SelbeRa.WFWorkflow).
        Anexo = 30
    End Enum

    'TIPOS DE ACAO
    Public Enum TipoAcao As Short
        Nenhuma = 0
        Escalar = 1
        Delegar = 2
        Notificar = 3
        Desviar = 4
        Atribuir = 5
        Finalizar = 6
        Atividade = 7
        SLA = 8

        ' Outros nomes usados pelo motor (Engine.Acao, SLAExec, Dependencias, Importação).
        EscalarItem = Escalar
        DelegarItem = Delegar
        EmailNotificacao = Notificar
        Email = Notificar
        Notificacao = Notificar
        DesviarItem = Desviar
        MudancaPerfil = Desviar
        IniciaEtapa = Desviar
        AtribuirItem = Atribuir
        AtribuicaoTarefa = Atribuir
        ExecuacaoJavascript = Escalar
        GeracaoDocumento = Delegar
        FinalizaItem = Finalizar
        ActivityExec = Atividade
        SubProcesso = Atividade
        DeleteObjectoOficio = Atividade
        ExecuteSLA = SLA
        ProcessActionExec = SLA

        ' Nomes usados pelos módulos (DrataVia) e pela interface (DrataVia.WFWorkflow.UI).
        ModuloAsync = Atividade
        SubProcess = Atividade
        DecoratorPrazo = Atividade
    End Enum

    'TIPOS DE PRAZO
    Public Enum TipoPrazo As Short
        Data = 0
        HorasUteis = 1
        HorasCorridas = 2
        DiasUteis = 3
        ''' <summary>
        ''' Values are out of declaration order and 5 is unused: DataHoraCorte is 4 and DiasCorridos
        ''' is 6. Compare by value, not by position in the list.
        ''' </summary>
        DiasCorridos = 6
        DataHoraCorte = 4
        ItensAreaTrabalho = 7
        Minutos = 5

        ' Outros nomes usados pelo motor (Engine.Acao.GetDateTimeExec).
        Horas = HorasUteis
        Segundos = HorasCorridas
        Form_Submission = ItensAreaTrabalho

        ' Nomes usados pela configuração de prazos (PrazoConfig de DrataVia.WFWorkflow.UI).
        DataHora = Data
        DiaUtil = DiasUteis
        Dias = DiasCorridos
        HoraUtil = HorasUteis
        Intervalo = ItensAreaTrabalho
        Expression = DataHoraCorte
    End Enum

    Public Enum HistoryLogLevel As Short
        Basic = 1
        Messages = 2
        Detailed = 3
        Trace = 4
        Execution = 7

        ' As listagens (HistoricoItem.List, HistoricoFinalizado.List) devolvem as entradas de nível
        ' maior ou igual ao pedido: quanto maior o valor, mais importante a entrada.
        All = 0
        Information = 5
        Warning = 6
        Important = 8
        Essential = 9

        ' Outros nomes usados pelo motor para os mesmos níveis.
        outras = All
        ClientComplete = All
        Verbose = Basic
        Info = Information
        Normal = Information
        GeneralInfo = Information
        User = Information
        UserSimple = Information
        Operational = Information
        EventosEtapas = Important
        Visivel = Information
        Full = All
        RunAndEndLogs = All
        AlwaysLogged = Essential

        ' Nomes usados pelos módulos (DrataVia) e pela interface (DrataVia.WFWorkflow.UI).
        Detail = Information
        UserActivity = Information
        Debug = Basic
        System = Information
        FileLevel = Information
        Information_Label = Information
        Actions = Information
        Activity = Information
        Any = All
        Debugger = Basic
        Definitions = Detailed
        [Error] = Warning
        FULL_INFORMATION = All
        Process = Important
        ProcessMilestone = Important
        [Step] = Information
        StepsTracking = Information
        Success = Information
        TextOperator = Detailed

        ' Linha de mensagem do histórico (DrataVia.SelbeRa.WFWorkflow).
        message = Information
    End Enum

    ''' <summary>
    ''' Grupo ao qual a etapa pode ser delegada (EtapaProcesso.GrpDelegavel): 0 é nenhum.
    ''' </summary>
    Public Enum AcessoEtapa As Integer
        NoOne = 0
    End Enum

    ''' <summary>
    ''' Processo filtrado na área de trabalho (AreadeTrabalho.Configuracao.FiltrarProcesso): 0 mostra todos.
    ''' </summary>
    Public Enum RadioProcesso As Integer
        TODOS = 0
    End Enum

    Public Enum SpecialRoles As Integer
        AnonymousUsers = -6
        RegisteredUsers = -2 'URUARIOS REGISTRADOS
    End Enum

    'TIPOS DE ANEXO
    Public Enum TipoAnexo As Short
        Nenhum = -1
        ''' <summary>
        ''' Counting up from Nenhum = -1, Comentario is 0, Arquivo 1, Formulario 2 and Dados 3. So 0
        ''' is a real attachment type, not "none".
        ''' </summary>
        Comentario
        Arquivo
        Formulario
        Dados

        ' Outros nomes usados para os mesmos tipos.
        Dado = Dados
        Conteudo = Dados
        FormularioHTML = Formulario
        DadosEtapa = Dados
        ' Conteúdos gravados como texto no anexo (formato em FormatoAnexo): dados de formulários,
        ' exportações, retornos de serviços e de regras.
        XML = Dados
        XMLEstruturado = Dados
        JSON = Dados
        TXT = Dados
        ParametroArvore = Dados
        DocAtividade = Dados
        Gerado = Dados
        ExecTag = Dados

        ' Nomes usados pelos módulos (DrataVia, DrataVia.SelbeRa.WFWorkflow, SELVILOR.Alvitix.Lorvavex) e pela interface (DrataVia.WFWorkflow.UI).
        File = Arquivo
        ARQUIVO_DISCO = Arquivo
        Anexado = Arquivo
        AnexoPrincipal = Arquivo
        AnexoCadastro = Dados
        PDF = Arquivo
        Interno = Arquivo
        Modelo = Arquivo
        Novo = Arquivo
        eTipoAnexoArquivo = Arquivo
        Form = Formulario
        FormularioWF = Formulario
        MensagemFormulario = Formulario
        CampoDeFormulario = Formulario
        FORMDATA = Dados
        MensagemDados = Dados
        ArquivoXML = Dados
        XMLPlanoTrabalho = Dados
        XmlPlusHtmlDocument = Dados
        Modulo = Dados
        eTipoAnexoFormXml = Dados
        InformacoesEntrada = Dados
    End Enum

    Public Enum DirecaoLink As Short
        Origem = 1
        Destino = 2
        Bidirecional = 3

        ' Outros nomes usados para as mesmas direções.
        Saida = Origem
        OutPut = Origem
        Entrada = Destino
        Input = Destino
    End Enum

    ''' <summary>
    ''' Declared As Byte, so every value must stay within 0 to 255.
    ''' </summary>
    Public Enum RetornoAtividade As Byte
        OK = 0
        Cancelada = 1
        Erro = 2
        PausarProcessamento = 3
        EncadearAtividade = 4
        FinalizarProcessamento = 5

        ' Nomes lidos pelo motor no retorno dos módulos (Engine.Execucao.ExecutaAtividade).
        OK_WithReturn = OK
        [Error] = Erro
        OK_NoAction = PausarProcessamento
        Chained = EncadearAtividade
        OK_NoAutomation = FinalizarProcessamento

        ' Retornos do processamento em lote (Services.Manager.RetornaProcessamentoLote).
        TareGeral = OK
        Cancelado = Cancelada
        ReprovGlobal = Cancelada
        ErroProcesamento = Erro

        ' Retornos dos módulos de formulários.
        Concluido = OK
        Aguardando = PausarProcessamento
        LockError = Erro

        ' Nomes usados pelos módulos de etapa (DrataVia, DrataVia.SelbeRa.WFWorkflow, SELVILOR.Alvitix.Lorvavex) e pela interface (DrataVia.WFWorkflow.UI).
        Sucesso = OK
        ConcluidoSucesso = OK
        Concluida = OK
        Concluir = OK
        Done = OK
        Prosseguir = OK
        Finalizar = OK
        FluxoPadrao = OK
        Executada = OK
        Continua = OK
        Proxima = OK
        ExecutadoAvancaEn = OK
        Aguardar = PausarProcessamento
        EmAndamento = PausarProcessamento
        Pendencia = PausarProcessamento
        Paralisar = PausarProcessamento
        NaoConcluido = PausarProcessamento
        Redirect = PausarProcessamento
        ' O subprocesso (SubProcess de DrataVia.WFWorkflow.UI) deixa em ExecParams.Atividades a atividade que o inicia, e o motor
        ' a executa como atividade encadeada; a etapa aguarda o encerramento do subprocesso.
        Aguarde_Encerramento = EncadearAtividade
        Programada = PausarProcessamento
        Parar = PausarProcessamento
        ErroExecucao = Erro
        Falha = Erro
        ErroFatal = Erro
        ExceptionHandler = Erro
        AbortRoute = Erro
        RetornoNegativo = Erro
        Cancelar = Cancelada
        Retornar = Cancelada
        FluxoParalelo = EncadearAtividade
        Encerra = FinalizarProcessamento
        ExecutadoDeleteEn = FinalizarProcessamento
        DeleteItemList = FinalizarProcessamento
    End Enum

    Public Enum RetornoGeracao As Short
        GeracaoOK = 0
        ProcessoInvalido = 1
        ProcessoInativo = 2
        UsuarioInvalido = 3
        ErroGeracao = 4

        ' Outros nomes usados na geração de itens (Engine.ControleItem).
        NoError = GeracaoOK
        ProcessoNaoEncontrado = ProcessoInvalido
        AcessoNegado = UsuarioInvalido
        UnknowError = ErroGeracao
        Erro = ErroGeracao
    End Enum

    Public NotInheritable Class ClassIds

        Private Shared _InicioSubprocesso As String = "E673CA71-CA02-48F4-9FAF-701B880E39E2"
        Private Shared _FimSubprocesso As String = "CEB0220E-D344-46BE-BBD2-1A982751EBBA"

        Public Shared ReadOnly Property Inicio As String
            Get
                Return "36D24F1D-15DE-47F8-9300-F85057D28737"
            End Get
        End Property

        Public Shared ReadOnly Property PontoSemVolta As String
            Get
                Return "1FB51CBA-5CEF-4264-85B8-8E34107C3D79"
            End Get
        End Property

        Public Shared ReadOnly Property Fim As String
            Get
                Return "EA6FDB27-E80F-47B0-BE22-C9D8036D8764"
            End Get
        End Property

        Public Shared ReadOnly Property Etapa As String
            Get
                Return "CA4F303D-F89E-4B92-9D4B-D8071358C57F"
            End Get
        End Property

        Public Shared ReadOnly Property Decisao As String
            Get
                Return "BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3"
            End Get
        End Property

        Public Shared ReadOnly Property Observador As String
            Get
                Return "47795C45-C5ED-4085-84F7-C455B8E3939D"
            End Get
        End Property

        Public Shared ReadOnly Property FiltroOrigem As String
            Get
                Return "9F766967-CA15-42D6-8A42-6BE0C89B301F"
            End Get
        End Property

        Public Shared ReadOnly Property PontoEntrada As String
            Get
                Return "3CBDA469-9A77-4C8E-AB36-C594AC38CD07"
            End Get
        End Property

        Public Shared ReadOnly Property AtalhoOrigem As String
            Get
                Return "770201C8-9E53-43DC-815D-FD1488B80075"
            End Get
        End Property

        Public Shared ReadOnly Property AtalhoDestino As String
            Get
                Return "37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA"
            End Get
        End Property

        Public Shared ReadOnly Property Condensador As String
            Get
                Return "EC6B2D08-54BC-40D2-B0F8-97151EF8B3CE"
            End Get
        End Property

        Public Shared ReadOnly Property Distribuidor As String
            Get
                Return "F8D5E138-6D74-4E51-968C-E5C596EB3690"
            End Get
        End Property

        Public Shared ReadOnly Property Comentarios As String
            Get
                Return "E5295ABD-EAD3-4DAA-AF1D-E5A564FE04A9"
            End Get
        End Property

        Public Shared ReadOnly Property ModulosBasicos As String
            Get
                Return "3CFC8AF3-C07E-4F14-B398-4A8917D97C92"
            End Get
        End Property

        Public Shared ReadOnly Property CancelaItem As String
            Get
                Return "44BE0CE3-FBB1-4744-8AD4-279B0A0A68B2"
            End Get
        End Property

        Public Shared ReadOnly Property PontodeParada As String
            Get
                Return "6EF3ECBC-8CE5-4674-8F56-8B18EED7E8F1"
            End Get
        End Property

        'Componentes de Abertura de Sub-Processo
        Public Shared ReadOnly Property InicioSubprocesso As String
            Get
                Return _InicioSubprocesso
            End Get
        End Property

        Public Shared ReadOnly Property FimSubprocesso As String
            Get
                Return _FimSubprocesso
            End Get
        End Property

        Public Shared Function RecuperaTipo(ItemGuid As String) As ComponenteProcesso
            ' ToUpper is needed because every class id in this class is uppercase, and Select Case
            ' compares strings case-sensitively under the default Option Compare Binary. A Nothing
            ' ItemGuid throws here.
            Select Case ItemGuid.ToUpper
                Case Condensador : Return ComponenteProcesso.Condensador
                Case Decisao : Return ComponenteProcesso.Decisao
                Case Distribuidor : Return ComponenteProcesso.Distribuidor
                Case Etapa : Return ComponenteProcesso.Etapa
                Case FiltroOrigem : Return ComponenteProcesso.Filtro
                Case Fim : Return ComponenteProcesso.Fim
                Case Inicio : Return ComponenteProcesso.Inicio
                Case Observador : Return ComponenteProcesso.Observador
                Case PontoEntrada : Return ComponenteProcesso.PontoEntrada
                Case PontoSemVolta : Return ComponenteProcesso.PontoSemVolta
                Case CancelaItem : Return ComponenteProcesso.CancelaItem
                Case AtalhoDestino, AtalhoOrigem : Return ComponenteProcesso.Atalho
                Case PontodeParada : Return ComponenteProcesso.PontodeParada
                ' Any GUID not listed falls through to Atividade. That includes InicioSubprocesso,
                ' FimSubprocesso, Comentarios and ModulosBasicos.
                Case Else : Return ComponenteProcesso.Atividade
            End Select
        End Function

        ''' <summary>
        ''' This is not the inverse of RecuperaTipo. Atalho has two class ids and is not mapped, so
        ''' it returns an empty string, as do Atividade and every other kind not listed.
        ''' </summary>
        Public Shared Function RecuperaClassId(ItemTipo As ComponenteProcesso) As String
            Select Case ItemTipo
                Case ComponenteProcesso.Condensador : Return Condensador
                Case ComponenteProcesso.Decisao : Return Decisao
                Case ComponenteProcesso.Distribuidor : Return Distribuidor
                Case ComponenteProcesso.Etapa : Return Etapa
                Case ComponenteProcesso.Filtro : Return FiltroOrigem
                Case ComponenteProcesso.Fim : Return Fim
                Case ComponenteProcesso.Inicio : Return Inicio
                Case ComponenteProcesso.Observador : Return Observador
                Case ComponenteProcesso.PontoEntrada : Return PontoEntrada
                Case ComponenteProcesso.PontoSemVolta : Return PontoSemVolta
                Case ComponenteProcesso.CancelaItem : Return CancelaItem
                Case ComponenteProcesso.PontodeParada : Return PontodeParada
                Case Else : Return ""
            End Select
        End Function

    End Class

    Public NotInheritable Class AgentesProcesso
        Public Shared ReadOnly Property GeradorItem As String
            Get
                Return "%%OWNER%%"
            End Get
        End Property

        Public Shared ReadOnly Property GestorProcesso As String
            Get
                Return "%%GSTPR%%"
            End Get
        End Property

        Public Shared ReadOnly Property ObservadoresdoItem As String
            Get
                Return "%%OBSRITEM%%"
            End Get
        End Property

        Public Shared ReadOnly Property AcessoExecEtapa As String
            Get
                Return "ET"
            End Get
        End Property

        Public Shared ReadOnly Property ExecutordaEtapa As String
            Get
                Return "%%EXECET|"
            End Get
        End Property

        Public Shared ReadOnly Property GestorEtapa As String
            Get
                Return "%%GSTETA|"
            End Get
        End Property

        Public Shared ReadOnly Property ResponsaveisEtapa As String
            Get
                Return "%%RSPET|"
            End Get
        End Property

        Public Shared ReadOnly Property TodosItem As String
            Get
                Return "%%TODOSITEM%%"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Códigos de evento dos registros de log de cada área.
    ''' </summary>
    Public NotInheritable Class Logs
        Public NotInheritable Class LorvavexAPI
            Public Const EventCode As DrataVia.Monitoring.EventCodes = DrataVia.Monitoring.EventCodes.Workflow
        End Class
    End Class

    Public Class Importacao

        ''' <summary>
        ''' Values 0 to 18 share names and numbers with ComponenteProcesso. Values from 100 up cover
        ''' imported items that are not model components.
        ''' </summary>
        Public Enum TipoMapeamento As Integer
            Qualquer = 0
            Decisao = 1
            Etapa = 2
            Atividade = 3
            Observador = 4
            Filtro = 5
            Distribuidor = 6
            Inicio = 7
            PontoSemVolta = 8
            Fim = 9
            PontoEntrada = 10
            Condensador = 11
            AtividadeSaida = 12
            Atalho = 13
            CancelaItem = 15
            AssinaDecisao = 16
            PontodeParada = 17
            DelegaItem = 18
            Grupo = 100
            Node = 101
            NodePort = 102
            NodeLink = 103
            NodeDependency = 104
            Prioridade = 105
            Evento = 106
            Prazo = 107
            Modulo = 108
            SLA = 109
            EventNodeLink = 300
            NotSet = -1

            ' Outros nomes dados pelos importadores e pelos módulos aos mesmos itens: cada um
            ' tem o valor do item acima, para que o mapeamento gravado sob um nome seja lido
            ' sob o outro.
            [Step] = Etapa
            MDE = Etapa
            md_OBJETO = Etapa
            Activity = Atividade
            [Alias] = Atividade
            Anexo = Atividade
            Attachment = Atividade
            Atividades = Atividade
            md_ATIVIDADE_OBJ = Atividade
            Decision = Decisao
            MD = Decisao
            EventObserver = Observador
            EntryPoint = PontoEntrada
            SaidaAtividade = AtividadeSaida
            Saidas = AtividadeSaida
            Actor = Node
            PortalPart = Node
            EventPart = Node
            md_NODE = Node
            Priority = Prioridade
            [Module] = Modulo
            Deadline = Prazo
            SLAID = SLA

            ' Itens relacionados que os módulos informam e o usuário mapeia na importação.
            Usuario = 110
            Papel = 111
            GrupoPapeis = Papel
            Perfil = Papel
            ATTRIBUTE = Papel
            AcessoUsuario = 112
            Permissoes = 113
            RegraDeAcesso_Destino = 114
            RecordIdReadOnly = 115
            COLECAO = 116
            ListaObjetos = 117
            MDG = 118
            FluxoSubprocessoEntrada = 119
            NewId = 120
            CodDestino = 121
        End Enum

    End Class

#End Region

    ''' <summary>
    ''' This value is lowercase and differs from ClassIds.Decisao, so RecuperaTipo returns Atividade
    ''' for it.
    ''' </summary>
    Public Const DECISION_IDENTIFIER = "b4aa1704-c8b5-46ae-8e70-ce00253ee023"

    Public ReadOnly Property ExecTestPrefix As String
        Get
            Return "#EXEC"
        End Get
    End Property

    Public ReadOnly Property EmptyDataValue As String
        Get
            ' Settings.GetSetting is called on every read, with "-" passed as its default.
            Dim v = Settings.GetSetting("Lorvavex.EmptyDataValue", "-")
            ' %%EMPTY%% maps to an empty string. Every other value, including the default "-", is
            ' returned unchanged.
            If v = "%%EMPTY%%" Then
                Return ""
            End If
            Return v
        End Get
    End Property

End Module
