Namespace MarkerList
    ''' <summary>
    ''' Lista dos diferentes tipos de agrupamento possiveis.
    ''' </summary>
    Public Enum TipoAgrupamento As Short
        ''' <summary>
        ''' Values are implicit from 0, so reordering members changes stored codes.
        ''' </summary>
        Nenhum
        Contador
        Soma
        Media

        ' Outros nomes usados para os mesmos tipos.
        AgrupamentoItens = Nenhum
        SEM_AGRUPAMENTO = Nenhum
        Conta = Contador

        ' Nomes usados pela interface dos marcadores (DrataVia.WFWorkflow.UI).
        None = Nenhum
        Count = Contador
        Sum = Soma
        Avg = Media
    End Enum
End Namespace
