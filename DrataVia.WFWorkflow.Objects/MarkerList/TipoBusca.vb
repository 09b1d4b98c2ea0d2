Namespace MarkerList
    ''' <summary>
    ''' Lista dos diferentes tipos de busca possiveis.
    ''' </summary>
    Public Enum TipoBusca As Short
        Nenhuma = 0
        Selecao
        Texto
        Valor
        RangeNumero
        RangeData
        SimNao
        ''' <summary>
        ''' Tile is fixed at 10; SimNao is 6, leaving 7 to 9 unused.
        ''' </summary>
        Tile = 10

        ' Buscas por seleção, obrigatória ou não (Markers.UpdateCheck.GetReportFilters).
        SelectOptional = Selecao
        SelectMandatory = Selecao

        ' Nomes usados pela interface dos marcadores (DrataVia.WFWorkflow.UI).
        None = Nenhuma
        [Select] = Selecao
        Text = Texto
        Value = Valor
        NumRange = RangeNumero
        DateRange = RangeData
        [Boolean] = SimNao
    End Enum
End Namespace
