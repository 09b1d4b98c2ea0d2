' Serializable settings bag for one marker listing, identified only by ContentId. It holds the
' process ids, filters and fields to use, along with chart, table, grouping, sorting, paging and
' export switches. The constructor sets display defaults, but Processos, Filtros and Campos stay
' Nothing until a caller assigns lists.
Namespace MarkerList
<System.Serializable()> _
Public Class Configuracao

    Public ContentId As Integer
    Public Processos As List(Of Int32)
    Public Property Filtros As List(Of FiltroListagem)
    Public Property Campos As List(Of CampoListagem)
    Public Grafico As TipoGrafico
    Public LarguraGrafico As Integer
    Public AlturaGrafico As Integer
    Public TituloGrafico As Boolean
    Public BindOnLoad As Boolean
    Public MostrarTabela As Boolean
    Public TabelaTotais As Boolean
    Public AddPct As Boolean
    Public CarregarAgrupamento As Boolean
    Public ExibicaoAgrupamento As String
    Public TipoListagem As String
    Public BindListOnLoad As Boolean
    Public AllowExport As Boolean
    Public AllowSort As Boolean
    Public IncludeFinished As Boolean
    Public SortField As String
    Public SortAscending As Boolean
    Public PageSize As Integer
    Public PopUpType As Integer
    'Exclusivo para MultiPush
    Public ExibirHistoricoItem As Boolean

    ''' <summary>
    ''' Field initializers run before the constructor body, so these members keep their declared
    ''' values unless they are set later.
    ''' </summary>
    Public FormatarAPI As Boolean = False
    Public Key As String = String.Empty

    Public UserId As Integer

    Public UseTitleAsPropertyName As Boolean = False

    ''' <summary>
    ''' LarguraGrafico, AlturaGrafico and PageSize start at 0 and PopUpType at 3. The two text
    ''' settings start as the literal codes "NONE" and "ALLOWDETAILS", which other code must match
    ''' exactly.
    ''' </summary>
    Sub New()

        Grafico = TipoGrafico.Nenhum
        LarguraGrafico = 0
        AlturaGrafico = 0
        TituloGrafico = True
        BindOnLoad = True
        MostrarTabela = False
        TabelaTotais = False
        IncludeFinished = False
        AddPct = False
        CarregarAgrupamento = False
        ExibicaoAgrupamento = "NONE"
        TipoListagem = "ALLOWDETAILS"
        BindListOnLoad = False
        AllowExport = False
        AllowSort = False
        PageSize = 0
        PopUpType = 3
        ExibirHistoricoItem = False

    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Two configurations are equal whenever their ContentId matches, whatever their other
        ' settings. The argument must be a Configuracao, because the DirectCast rejects other
        ' types.
        If Me.ContentId = DirectCast(obj, Configuracao).ContentId Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' ContentId itself serves as the hash, which keeps it consistent with Equals.
        Return Me.ContentId
    End Function
End Class
End Namespace
