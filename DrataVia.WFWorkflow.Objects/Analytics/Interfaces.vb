Imports System.Web.UI.WebControls

Namespace Analytics

    ''' <summary>
    ''' Week is 4 and Year is 3, so the numeric order does not follow period length.
    ''' </summary>
    Public Enum DateFilterType

        None = 0     'sem filtro
        Day = 1     ' filtrar por dias de processo (step ok)
        Month = 2     ' mes de criação do item / começo do processo
        Year = 3     ' ano de criação do item / começo do processo
        Week = 4     ' semana de criação do item / começo do processo

    End Enum

    ''' <summary>
    ''' Starts at 1, so a default value of 0 matches no member; DashboardViewType below is the same.
    ''' </summary>
    Public Enum DashboardDataType
        StartedItems = 1     ' itens criados por mes
        ClosedItems = 2     ' itens finalizados por mes
        StepsTime = 3     ' tempo médio por etapas
        StepsReexec = 4     ' média de movimentação por etapas
        StepsExec = 5     ' estimativa de conclusão por etapas - valor absoluto
    End Enum

    Public Enum DashboardViewType

        Table = 1       ' tabela (pasta / controle)
        Bars = 2       ' graficos de barra
        Columns = 3       ' graficos de coluna
        Pie = 4       ' graficos de pizza
        Line = 5       ' graficos de linha

    End Enum

    Public Interface IProcessDashboard
        Property ProcessName As String
        Property ProcessId As Integer
        ReadOnly Property DateInfo As Date
        ReadOnly Property DateValue As String
        Property TotalItems As Integer
    End Interface

    Public Interface IAnalyticDetails
        Property StatId As Integer
        Property ItemWorkflowId As Integer
        Property ItemProcessId As Integer
        Property ProcessId As Integer
        Property StepId As Integer
        Property StepItemId As Integer
        Property StartDate As DateTimeOffset
        ''' <summary>
        ''' End dates are nullable while start dates are not. Readers must handle Nothing here and
        ''' in ProcessEndDate.
        ''' </summary>
        Property EndDate As DateTimeOffset?
        ''' <summary>
        ''' Seconds are Integer, which caps them at 2,147,483,647, roughly 68 years.
        ''' </summary>
        Property TotalSeconds As Integer
        Property WorkSeconds As Integer
        Property ExecutorId As Integer
        Property ExecutorName As String
        Property SLAValue As Integer

        Property ProcessStartDate As DateTimeOffset
        Property ProcessEndDate As DateTimeOffset?
        Property ProcessTotalSeconds As Integer
        Property ProcessWorkSeconds As Integer
        Property ProcessSLAValue As Integer

        Property ItemName As String
        Property ItemOwner As Integer

        Property ProcessName As String
        Property StepName As String
        Property Closed As Boolean

        Property AttachedUserId As Integer
        Property IsReadOnly As Boolean
        Property LocationId As Integer

        Property DueDate As DateTimeOffset?
        Property ProcessDueDate As DateTimeOffset?

        ReadOnly Property TotalTime As TimeSpan
        ReadOnly Property WorkTime As TimeSpan

        ReadOnly Property ProcessTotalTime As TimeSpan
        ReadOnly Property ProcessWorkTime As TimeSpan
    End Interface

    ''' <summary>
    ''' A second TipoAcaoInicial with different members exists in AreadeTrabalho. Importing both
    ''' namespaces makes the bare name ambiguous.
    ''' </summary>
    Public Enum TipoAcaoInicial As Short
        Nenhuma = 0
        MontarProcessos = 1
        MontarGrupos = 2
        MontarUsuarios = 3

        ' Nomes usados pela área de trabalho e pelo Analytics (DrataVia.WFWorkflow.UI); as listas de itens não montam nada aqui.
        ' Consultar (um filtro aberto por link) abre a lista de processos, onde o filtro se aplica.
        ExibirProcessos = MontarProcessos
        Processo = MontarProcessos
        Produto = MontarProcessos
        ProcessSelectMyProcess = MontarProcessos
        ExibirGrupos = MontarGrupos
        ProcessSelectMyGroup = MontarGrupos
        ExibirUsuarios = MontarUsuarios
        ProcessSelectMyTeam = MontarUsuarios
        Ambos = Nenhuma
        Consultar = MontarProcessos
        Historico = Nenhuma
        Itens = Nenhuma
        ListaCaixaEntrada = Nenhuma
        Tarefas = Nenhuma
        ListaItensUsuario = Nenhuma
        MeusItens = Nenhuma
        ListaObservadores = Nenhuma
        Observando = Nenhuma
    End Enum

    Public Enum RelationshipType
        Role = 0
        User = 1
    End Enum

End Namespace

Namespace AreadeTrabalho

    ''' <summary>
    ''' Shares its name with Analytics.TipoAcaoInicial, so qualify it when both namespaces are
    ''' imported.
    ''' </summary>
    Public Enum TipoAcaoInicial As Short
        Nenhuma = 0
        MontarCaixaEntrada = 1
        MontarMeusItens = 2
        MontarObservadores = 3

        ' Nomes usados pela área de trabalho e pelo Analytics (DrataVia.WFWorkflow.UI); as escolhas de processos, grupos e
        ' usuários não montam nenhuma lista aqui. Tarefas e Ambos abrem a caixa de entrada, Historico
        ' (itens encerrados, solicitações) os itens do usuário.
        ListaCaixaEntrada = MontarCaixaEntrada
        Tarefas = MontarCaixaEntrada
        ListaItensUsuario = MontarMeusItens
        MeusItens = MontarMeusItens
        Itens = MontarCaixaEntrada
        ListaObservadores = MontarObservadores
        Observando = MontarObservadores
        Ambos = MontarCaixaEntrada
        Consultar = Nenhuma
        Historico = MontarMeusItens
        ExibirProcessos = Nenhuma
        Processo = Nenhuma
        Produto = Nenhuma
        ProcessSelectMyProcess = Nenhuma
        ExibirGrupos = Nenhuma
        ProcessSelectMyGroup = Nenhuma
        ExibirUsuarios = Nenhuma
        ProcessSelectMyTeam = Nenhuma
    End Enum

End Namespace
