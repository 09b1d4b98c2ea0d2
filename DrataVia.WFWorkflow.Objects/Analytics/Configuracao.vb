Imports System.Collections.Generic

Namespace Analytics

    ''' <summary>
    ''' Configuração do conteúdo de Analytics, gravada como XML (tipo "ANALYTICS") pelo domínio.
    ''' </summary>
    <Serializable>
    Public Class Configuracao

        Public ContentId As Integer

        'Ao entrar
        Public MostraProcessos As Boolean
        Public MostraGrupos As Boolean
        Public MostraUsuarios As Boolean
        Public AcaoInicial As TipoAcaoInicial

        'Busca
        Public PermitirBuscaSimples As Boolean
        Public PermitirBuscaAvancada As Boolean

        'Lista
        Public PermitirExportacao As Boolean
        Public PermitirExclusao As Boolean
        Public PermitirGestao As Boolean
        Public PermitirGestaoAvancada As Boolean
        Public TamanhodaPagina As Integer

    End Class

    ''' <summary>
    ''' Configuração do painel (dashboard) de Analytics, gravada como JSON (tipo "ANALYTICS.DASHBOARD").
    ''' </summary>
    <Serializable>
    Public Class DashboardConfig

        Public Property ContentId As Integer

    End Class

End Namespace
