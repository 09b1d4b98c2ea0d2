Namespace MarkerList
    ''' <summary>
    ''' Lista dos diferentes tipos de gráfico possiveis.
    ''' </summary>
    Public Enum TipoGrafico As Short
        ''' <summary>
        ''' Nenhum is 0, so an unassigned TipoGrafico equals Nenhum.
        ''' </summary>
        Nenhum = 0
        Pizza = 1
        Coluna = 2
        Barra = 3

        ' Nomes usados pela interface dos marcadores (DrataVia.WFWorkflow.UI).
        None = Nenhum
        Pieset = Pizza
        Column = Coluna
        Bar = Barra
    End Enum
End Namespace
