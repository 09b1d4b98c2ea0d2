' Represents one row of WMOD_MODULO in the WFWorkflow store, with each property bound to a column
' through the DataMapper attributes. The successor, predecessor, exit and entry kinds are stored
' in Friend integer properties that map to columns, and Public enum properties cast to and from
' them, so both views read the same stored value. CategoryKey drives both a fixed sort rank and a
' display name that is looked up in a resource set once and then cached. Two instances are equal,
' and hash alike, when their Id values match.
Imports DrataVia.DataMapper.DMPAttributes
<Serializable()> <DMPTableClass("WFWorkflow", "WMOD_MODULO")> Public Class Modulo
    <DMPIdProperty("MOD_N_CODIGO", 0S, False)> Public Property Id As Integer
    <DMPProperty("MOD_C_OWNERID", 0S, Nothing, False, False)> Public Property OwnerId As String
    <DMPProperty("MOD_C_ITEMID", 0S, Nothing, False, False)> Public Property Guid As String
    <DMPProperty("MOD_C_TITULO", 0S, Nothing, False, False)> Public Property Titulo As String
    <DMPProperty("MOD_C_ASCX", 0S, Nothing, False, False)> Public Property ASCXFile As String
    <DMPProperty("MOD_C_ASPXADM", 0S, Nothing, False, False)> Public Property ASPXAdm As String
    <DMPProperty("MOD_N_POPADM_HEIGHT", 0S, Nothing, False, False)> Public Property PopAdmHeight As Short
    <DMPProperty("MOD_N_POPADM_WIDTH", 0S, Nothing, False, False)> Public Property PopAdmWidth As Short
    <DMPProperty("MOD_N_ORDER", 0S, Nothing, False, False)> Friend Property Order As Short
    <DMPProperty("MOD_N_TIPOSUCESSOR", 0S, Nothing, False, False)> Friend Property TipoSucessorInt As Integer
    <DMPProperty("MOD_C_GUIDSUCESSOR", 0S, Nothing, False, False)> Public Property GuidSucessor As String
    <DMPProperty("MOD_N_TIPOANTECESSOR", 0S, Nothing, False, False)> Friend Property TipoAntecessorInt As Integer
    <DMPProperty("MOD_C_GUIDANTECESSOR", 0S, Nothing, False, False)> Public Property GuidAntecessor As String
    <DMPProperty("MOD_C_ICONE", 0S, Nothing, False, False)> Public Property Icone As String
    <DMPProperty("MOD_C_CATEGORIA", 0S, Nothing, False, False)> Friend Property CategoryKey As String
    <DMPProperty("MOD_N_TIPO_SAIDA", 0S, Nothing, False, False)> Friend Property TipoSaidaInt As Integer
    <DMPProperty("MOD_N_TIPO_ENTRADA", 0S, Nothing, False, False)> Friend Property TipoEntradaInt As Integer
    <DMPProperty("MOD_N_INTERATIVO", 0S, Nothing, False, False)> Public Property Interativo As Boolean
    <DMPProperty("MOD_C_ASSEMBLYINFO", 0S, Nothing, False, False)> Public Property AssemblyInfo As String
    <DMPProperty("MOD_N_USODESENHO", 0S, Nothing, False, False)> Public Property UsoDesenho As Boolean
    <DMPProperty("MOD_N_USOPRAZO", 0S, Nothing, False, False)> Public Property UsoPrazo As Boolean
    <DMPProperty("MOD_C_VIEWERID", 0S, Nothing, False, False)> Public Property ViewerIdentifier As String

    ''' <summary>
    ''' CType does not check that the stored number is a defined member, so a column value outside
    ''' the enum comes back as an unnamed enum value rather than raising an error; the same holds
    ''' for the three enum properties below.
    ''' </summary>
    Public Property TipoSucessor As Constantes.ComponenteProcesso
        Get
            Return CType(TipoSucessorInt, Constantes.ComponenteProcesso)
        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            TipoSucessorInt = value
        End Set
    End Property

    Public Property TipoAntecessor As Constantes.ComponenteProcesso
        Get
            Return CType(TipoAntecessorInt, Constantes.ComponenteProcesso)
        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            TipoAntecessorInt = value
        End Set
    End Property

    Public Property TipoSaida As Constantes.TipoSaida
        Get
            Return CType(TipoSaidaInt, Constantes.TipoSaida)
        End Get
        Set(ByVal value As Constantes.TipoSaida)
            TipoSaidaInt = value
        End Set
    End Property

    Public Property TipoEntrada As Constantes.TipoEntrada
        Get
            Return CType(TipoEntradaInt, Constantes.TipoEntrada)
        End Get
        Set(ByVal value As Constantes.TipoEntrada)
            TipoEntradaInt = value
        End Set
    End Property

    Friend ReadOnly Property CategoryOrder As Short
        Get
            ' Seven is the rank of any key not listed, including Nothing and empty, so unknown
            ' categories sort after the six known ones; the key is trimmed and lowercased first,
            ' so " Main " ranks 1.
            Dim tmpOrder As Short = 7
            Select Case (If(CategoryKey, String.Empty)).ToLowerInvariant.Trim
                Case "main"
                    tmpOrder = 1
                Case "detour"
                    tmpOrder = 2
                Case "content"
                    tmpOrder = 3
                Case "filter"
                    tmpOrder = 4
                Case "integration"
                    tmpOrder = 5
                Case "monitoring"
                    tmpOrder = 6
            End Select
            Return tmpOrder
        End Get
    End Property

    Private _categoryName As String
    Public ReadOnly Property Categoria As String
        Get
            ' The name is resolved only on the first read with a non-blank key and then cached, so
            ' a later change of CategoryKey does not change Categoria; a blank key returns
            ' Nothing.
            If String.IsNullOrWhiteSpace(_categoryName) AndAlso Not String.IsNullOrWhiteSpace(CategoryKey) Then
                Dim module_group_names As Resources.ResourceManager = New Resources.ResourceManager("DrataVia.WFWorkflow.Objects.ModuleGroupNames", GetType(Modulo).Assembly)
                ' GetString yields Nothing when the resource set has no entry for the key, and
                ' then the key itself is shown, so key "custom" with no entry gives "custom".
                _categoryName = If(module_group_names.GetString(CategoryKey), CategoryKey)
            End If
            Return _categoryName
        End Get
    End Property

    Public Property CanHaveMarker As Boolean
        Get
            Return Not Me.Guid.Equals("37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA", StringComparison.OrdinalIgnoreCase) AndAlso
                Not Me.Guid.Equals("770201C8-9E53-43DC-815D-FD1488B80075", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing or an object that is not a Modulo is never equal.
        Dim other As Modulo = TryCast(obj, Modulo)
        ' Only Id is compared, so two instances that both have Id 0 count as equal whatever their
        ' other fields hold.
        If other IsNot Nothing AndAlso Me.Id = other.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returning Id keeps hashing consistent with Equals, so hashed collections treat instances
        ' with the same Id as one key.
        Return Me.Id
    End Function
End Class
