Namespace Global.DrataVia.SeldaNia.Structs

    ''' <summary>
    ''' A report definition (RREP_REPORTS), keyed by the portal content id (MoiNCodigo). Tipo is
    ''' "F" for a report on a form and "P" for a report on a stored procedure.
    ''' </summary>
    <Serializable()>
    Public Class confReports
        Public Property MoiNCodigo As Integer
        Public Property ForNCodigo As Integer
        Public Property Titulo As String
        Public Property Pagecount As Integer
        Public Property Tipo As String
        Public Property Parametros As String
        Public Property Procedure As String
        Public Property Connection As String
        Public Property Listaedicao As String
        Public Property ListaExclusao As String
        Public Property TituloGrafico As String
        Public Property VisualizacaoGrafico As Integer
        Public Property LarguraGrafico As Integer
        Public Property AlturaGrafico As Integer
        Public Property MostraValoresGrafico As Boolean
        Public Property CampoNomeGrafico As String
        Public Property CampoValorGrafico As String
        Public Property PosicaoLegendaGrafico As Integer
        Public Property FuncaoAgrupamentoGrafico As Integer
        Public Property CampoAgrupamento As String
        Public Property ExibeGrafico As Boolean
    End Class

    ''' <summary>
    ''' A column of a report (RCAM_CAMPOS). The search and visibility flags are Int16, as the
    ''' procedures declare them.
    ''' </summary>
    <Serializable()>
    Public Class confCampos
        Public Property Id As Integer
        Public Property RepNCodigo As Integer
        Public Property cAlias As String
        Public Property Acesso As String
        Public Property Posicao As Integer
        Public Property Width As Integer
        Public Property Apelido As String
        Public Property SearchRange As Int16
        Public Property SearchBusca As Int16
        Public Property SearchFiltro As Int16
        Public Property Visible As Int16
        Public Property Ordem As Integer
    End Class

    ''' <summary>
    ''' A fixed filter of a form report (RFIL_FILTROS).
    ''' </summary>
    <Serializable()>
    Public Class confFiltros
        Public Property RepNCodigo As Integer
        Public Property CampoAlias As String
        Public Property Operacao As String
        Public Property ValorComparacao As String
        Public Property TipoComparacao As String
    End Class

    ''' <summary>
    ''' A saved parameter of a procedure report (RFIP_FILTROSPROCEDURE); Id is the report's
    ''' content id.
    ''' </summary>
    <Serializable()>
    Public Class ConfFiltrosProcedure
        Public Property Id As Integer
        Public Property Parametro As String
        Public Property ParametroValor As String
        Public Property ParametroTipo As String
        Public Property Titulo As String
        Public Property Filtro As Boolean
        Public Property ParametroNulo As Boolean
    End Class

    ''' <summary>
    ''' A parameter of a stored procedure as the database catalog gives it, with its default
    ''' value as written in the procedure's source.
    ''' </summary>
    <Serializable()>
    Public Class ConfFiltrosProcedureParametros
        Public Property Parametro As String
        Public Property TipoParametro As String
        Public Property ParametroDefault As String
    End Class

    ''' <summary>
    ''' The "sumtype" setting of the report module: no totals, a total row per column, or a
    ''' total column per row.
    ''' </summary>
    Public Enum SumType
        sumnone = 0
        SumColumn = 1
        SumRow = 2
    End Enum

End Namespace
