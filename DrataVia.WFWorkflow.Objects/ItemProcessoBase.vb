#Region "Imports"
Imports DrataVia.WFDomain.Interfaces
Imports DrataVia.WFDomain.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports Library = DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Interfaces

#End Region


''' <summary>
''' Classe que representa as informações de Item relacionadas a um processo
''' associado a um Workflow.
''' </summary>
<Serializable>
Public MustInherit Class ItemProcessoBase
    Inherits MetadataObject
    Implements IWItemProcesso
#Region "Propriedades"
    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna IPR_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("IPR_N_CODIGO")>
    Overridable Property Id As Integer Implements IWItemProcesso.Id

    ''' <summary>
    ''' Id do processo associado.
    ''' <para>Mapeado para a coluna IPR_N_PRO_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IPR_N_PRO_N_CODIGO")> _
    Overridable Property ProcessoId() As Integer Implements IWItemProcesso.ProcessoId
    ''' <summary>
    ''' CounterID (obsoleto).
    ''' <para>Mapeado para a coluna IPR_N_COUNTERID</para>
    ''' </summary>
    <DMPProperty("IPR_N_COUNTERID")> _
    Overridable Property CounterId() As Integer Implements IWItemProcesso.CounterId
    ''' <summary>
    ''' Prioridade do Processo.
    ''' <para>Mapeado para a coluna IPR_N_PRIORIDADE</para>
    ''' </summary>
    <DMPProperty("IPR_N_PRIORIDADE")> _
    Overridable Property Prioridade() As Integer Implements IWItemProcesso.Prioridade
    ''' <summary>
    ''' Localidade do Processo.
    ''' <para>Mapeado para a coluna IPR_N_LOCALIDADE</para>
    ''' </summary>
    <DMPProperty("IPR_N_LOCALIDADE")> _
    Overridable Property Localidade() As Integer Implements IWItemProcesso.Localidade
    ''' <summary>
    ''' Data de inicio do processo.
    ''' <para>Mapeado para a coluna IPR_D_DATAINICIO</para>
    ''' </summary>
    <DMPProperty("IPR_D_DATAINICIO")> _
    Overridable Property DataInicio() As Nullable(Of DateTime) Implements IWItemProcesso.DataInicio
    ''' <summary>
    ''' Status de cor do processo.
    ''' <para>Mapeado para a coluna IPR_C_STATUSCOLOR</para>
    ''' </summary>
    <DMPProperty("IPR_C_STATUSCOLOR", 8)> _
    Overridable Property StatusColor() As String Implements IWItemProcesso.StatusColor
    ''' <summary>
    ''' Lista de acesso do Processo.
    ''' <para>Mapeado para a coluna IPR_C_LISTAACESSO</para>
    ''' </summary>
    <DMPProperty("IPR_C_LISTAACESSO", 100)> _
    Overridable Property ListaAcesso() As String Implements IWItemProcesso.ListaAcesso
    ''' <summary>
    ''' Se o processo está finalizado.
    ''' <para>Mapeado para a coluna IPR_N_FINALIZADO</para>
    ''' </summary>
    <DMPProperty("IPR_N_FINALIZADO")> _
    Overridable Property Finalizado() As Boolean Implements IWItemProcesso.Finalizado
    ''' <summary>
    ''' Identificação da Etapa com o SLA Atrasado.
    ''' <para>Mapeado para a coluna IPR_N_CURRENTSLA</para>
    ''' </summary>
    <DMPProperty("IPR_N_CURRENTSLA")> _
    Overridable Property SLAAtual() As Integer Implements IWItemProcesso.SLAAtual
    ''' <summary>
    ''' Data Limite da Etapa com o SLA Atrasado.
    ''' <para>Mapeado para a coluna IPR_D_SLAFINAL</para>
    ''' </summary>
    <DMPProperty("IPR_D_SLAFINAL")> _
    Overridable Property DataLimite() As Nullable(Of DateTime) Implements IWItemProcesso.DataLimite
    ''' <summary>
    ''' Metadados do item.
    ''' </summary>
    Public Overrides Property Metadados As String

    ''' <summary>
    ''' Faz referência para o ItemWorkflow associado.
    ''' </summary>
    Public MustOverride Property Item As IWItemWorkflow Implements IWItemProcesso.Item

    ''' <summary>
    ''' Coleção dos acessos, das restrições e dos leitores do processo.
    ''' </summary>
    Public MustOverride Property Acessos As IEnumerable(Of ItemAcesso)
    Public MustOverride Property Restricoes As IEnumerable(Of ItemRestricao)
    Public MustOverride Property Readers As IEnumerable(Of IWItemReaders)

    ''' <summary>
    ''' This is derived from Id on every read, has no setter and no column, so it always follows
    ''' the current Id.
    ''' </summary>
    <Ignore>
    Public Overridable ReadOnly Property IdCrypt() As String Implements IWItemProcesso.IdCrypt
        Get
            Return Library.Encryption.EncNumber(Me.Id)
        End Get
    End Property

    ''' <summary>
    ''' Nome do nó Xml que vai ser usado para serialização
    ''' </summary>
    Public Overrides ReadOnly Property XMLRootName() As String
        Get
            Return "IPRMETAINFO"
        End Get
    End Property

    ''' <summary>
    ''' Configuração de compartilhamento de anexos  
    ''' </summary>
    Public Overridable Property CompartilharAnexos() As String Implements IWItemProcesso.CompartilharAnexos
        Get
            ' The value is kept inside the metadata XML under the key compartilharanexos, not
            ' in a column of its own.
            Return GetMetaValue("compartilharanexos", "")
        End Get
        Set(value As String)
            SetMetaValue("compartilharanexos", value)
        End Set
    End Property

    ''' <summary>
    ''' Data Fim do processo
    ''' </summary>
    Public Overridable Property DataFim() As Nullable(Of Date) Implements IWItemProcesso.DataFim
        Get
            Dim stringDate As String = GetMetaValue("datafim", "")

            ' Nothing and blank text both mean there is no end date. The setter writes an
            ' empty string for Nothing, so that value reads back as Nothing.
            If String.IsNullOrWhiteSpace(stringDate) Then
                Return Nothing
            End If

            Dim parsedDate As Date

            ' The current culture is tried first, then pt-BR, then en-US. Text written by the
            ' setter is ISO 8601 and parses in any culture, so the fallbacks matter only for
            ' culture-specific text. For example, day/month text with a day above 12 fails
            ' when the current culture is en-US and is then read by pt-BR. If both day and
            ' month are 12 or less, the first culture that accepts the text decides which is
            ' which, so reordering these calls changes the result.
            If DateTime.TryParse(stringDate, Threading.Thread.CurrentThread.CurrentCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            ElseIf DateTime.TryParse(stringDate, New Globalization.CultureInfo("pt-BR"), Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            ElseIf DateTime.TryParse(stringDate, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            End If

            ' Text that no culture can parse yields Nothing rather than an exception, so a
            ' malformed value reads the same as an unset one.
            Return Nothing

        End Get

        Set(value As Nullable(Of Date))

            If Not value.HasValue Then
                SetMetaValue("datafim", String.Empty)
                Return
            End If

            ' The "o" format keeps full precision and the offset or Z marker.
            ' DateTimeStyles.None converts a stored offset to local time on read, so a value
            ' written with Kind Utc comes back as local time.
            SetMetaValue("datafim", value.Value.ToString("o"))

        End Set

    End Property

    ''' <summary>
    ''' Data Fim de Execucao
    ''' </summary>
    Public Overridable Property DataFimExec() As Nullable(Of Date)
        Get

            ' This uses the same storage, parsing and culture order as DataFim, under the key
            ' datafimexec. This property is not part of IWItemProcesso.
            Dim stringDate As String = GetMetaValue("datafimexec", "")

            If String.IsNullOrWhiteSpace(stringDate) Then
                Return Nothing
            End If

            Dim parsedDate As Date

            If DateTime.TryParse(stringDate, Threading.Thread.CurrentThread.CurrentCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            ElseIf DateTime.TryParse(stringDate, New Globalization.CultureInfo("pt-BR"), Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            ElseIf DateTime.TryParse(stringDate, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            End If

            Return Nothing

        End Get
        Set(value As Nullable(Of Date))

            If Not value.HasValue Then
                SetMetaValue("datafimexec", String.Empty)
                Return
            End If

            SetMetaValue("datafimexec", value.Value.ToString("o"))

        End Set
    End Property

    ''' <summary>
    ''' Copia os valores mapeados de outro item (usado pelas variantes Min).
    ''' </summary>
    Protected Sub CopyFrom(source As ItemProcessoBase)
        Me.Id = source.Id
        Me.ProcessoId = source.ProcessoId
        Me.CounterId = source.CounterId
        Me.Prioridade = source.Prioridade
        Me.Localidade = source.Localidade
        Me.DataInicio = source.DataInicio
        Me.StatusColor = source.StatusColor
        Me.ListaAcesso = source.ListaAcesso
        Me.Finalizado = source.Finalizado
        Me.SLAAtual = source.SLAAtual
        Me.DataLimite = source.DataLimite
        Me.Metadados = source.Metadados
        Me.Item = source.Item
    End Sub

#End Region
#Region "Sobrescrita de Funçôes Herdadas"
    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemProcesso são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The cast is to IWItemProcesso, not to this class, so any implementation of the
        ' interface with the same Id counts as equal. Passing Nothing, or an object that
        ' does not implement the interface, returns False.
        If TypeOf obj Is IWItemProcesso AndAlso Me.Id = DirectCast(obj, IWItemProcesso).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Id is Overridable, so a subclass that changes how Id is read changes both equality
        ' and hashing.
        Return Me.Id
    End Function
#End Region
End Class
