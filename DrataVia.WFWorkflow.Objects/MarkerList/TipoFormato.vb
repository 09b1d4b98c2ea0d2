Namespace MarkerList
    ''' <summary>
    ''' Lista dos diferentes formatos de campo possiveis.
    ''' </summary>
    Public Enum TipoFormato As Short
        ''' <summary>
        ''' Nenhum is 0, so an unassigned TipoFormato equals Nenhum.
        ''' </summary>
        Nenhum = 0
        Inteiro = 1
        [Decimal] = 2
        Data = 3
        DataHora = 4
        Financeiro = 5
        Link = 6
        Replaceþ = 7
        UserName = 8
        Numero = 9

        ' Outros nomes usados na formatação dos marcadores (Markers.MarkerListTools, ItemCache).
        [String] = Nenhum
        [Integer] = Inteiro
        Date1 = Data
        DataCurta = Data
        Date2 = DataHora
        Currency = Financeiro
        Monetario = Financeiro
        Textarea = Replaceþ
        User = UserName
        Number = Numero
        Numerico = Numero
        Porcentual = Numero

        ' Nomes usados pela interface dos marcadores (DrataVia.WFWorkflow.UI).
        None = Nenhum
        Texto = Nenhum
        Int32 = Inteiro
        [Date] = Data
        DateTime = DataHora
        LinkItem = Link
        Moeda = Financeiro
        ReplaceCharacters = Replaceþ
    End Enum
End Namespace
