' Workflow step definition mapped to table WETA_ETAPA_PROCESSO. It combines column-backed
' properties with settings read and written through GetMetaValue and SetMetaValue, which it
' inherits from MetadataObject. The settings from AutoExec down carry no column attribute of their
' own; of the metadata members, only the Metadados override is mapped, to ETA_C_METADATA. Prazos
' and Decisoes are one-to-many collections keyed on their own tables by this step's code. Equality
' and hashing rest on Id alone.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WETA_ETAPA_PROCESSO")> _
Public Class EtapaProcesso
    Inherits MetadataObject
    ''' <summary>
    ''' Shared backing field for both TipoEtapaInt and TipoEtapa; only the integer view is mapped to
    ''' a column.
    ''' </summary>
    Private _tipoEtapa As Integer
    Private _Id As Integer
    Private _Identifier As String
    Private _PartId As Integer
    Private _ProcessoId As Integer
    Private _Nome As String
    Private _Acesso As String
    Private _Gestores As String
    Private _Atribuicao As Boolean
    Private _PerfilRestricao As Integer
    Private _GrpDelegavel As Integer
    Private _Prazos As IEnumerable(Of Prazo)
    Private _Decisoes As IEnumerable(Of Decisao)
    Private _Mensagem As String
    Private _MetaDados As String

    ''' <summary>
    ''' A new step starts with empty Nome and Acesso, Atribuicao False and a fresh GUID string as
    ''' Identifier, so every new instance gets a different Identifier until the mapper or a caller
    ''' overwrites it. Gestores and Mensagem stay Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Nome = String.Empty
        Acesso = String.Empty
        Atribuicao = False
        Identifier = System.Guid.NewGuid().ToString()
    End Sub


    <DMPIdProperty("ETA_N_CODIGO", 0)> _
    Public Overridable Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ETA_C_IDENTIFIER", 0)> _
    Public Overridable Property Identifier As String
        Get
            Return _Identifier
        End Get
        Set(ByVal value As String)
            _Identifier = value
        End Set
    End Property

    <DMPProperty("ETA_N_PART_ID", 0)> _
    Public Overridable Property PartId As Integer
        Get
            Return _PartId
        End Get
        Set(ByVal value As Integer)
            _PartId = value
        End Set
    End Property

    <DMPProperty("ETA_N_PRO_N_CODIGO", 0)> _
    Public Overridable Property ProcessoId As Integer
        Get
            Return _ProcessoId
        End Get
        Set(ByVal value As Integer)
            _ProcessoId = value
        End Set
    End Property

    <DMPProperty("ETA_C_NOME", 0)> _
    Public Overridable Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    <DMPProperty("ETA_C_GRUPOPERFIL", 0)> _
    Public Overridable Property Acesso As String
        Get
            Return _Acesso
        End Get
        Set(ByVal value As String)
            _Acesso = value
        End Set
    End Property

    <DMPProperty("ETA_C_GESTORES", 0)> _
    Public Overridable Property Gestores As String
        Get
            Return _Gestores
        End Get
        Set(ByVal value As String)
            _Gestores = value
        End Set
    End Property

    <DMPProperty("ETA_N_TIPOETAPA", 0)> _
    Public Overridable Property TipoEtapaInt As Integer
        Get
            Return _tipoEtapa
        End Get
        Set(ByVal value As Integer)
            _tipoEtapa = value
        End Set
    End Property

    ''' <summary>
    ''' Enum view over the same field as TipoEtapaInt. After TipoEtapaInt is set to 2, this getter
    ''' returns the TipoEtapa member whose value is 2, and setting an enum member stores its integer
    ''' value. It has no column attribute, so it is persisted through TipoEtapaInt.
    ''' </summary>
    Public Overridable Property TipoEtapa As Constantes.TipoEtapa
        Get
            Return CType(_tipoEtapa, Constantes.TipoEtapa)
        End Get
        Set(ByVal value As Constantes.TipoEtapa)
            _tipoEtapa = value
        End Set
    End Property

    <DMPProperty("ETA_N_ATRIBUICAO", 0)> _
    Public Overridable Property Atribuicao As Boolean
        Get
            Return _Atribuicao
        End Get
        Set(ByVal value As Boolean)
            _Atribuicao = value
        End Set
    End Property

    <DMPProperty("ETA_N_PERFILRESTRICAO", 0)> _
    Public Overridable Property PerfilRestricao As Integer
        Get
            Return _PerfilRestricao
        End Get
        Set(ByVal value As Integer)
            _PerfilRestricao = value
        End Set
    End Property

    <DMPProperty("ETA_N_GRPDELEGAVEL", 0)> _
    Public Overridable Property GrpDelegavel As Integer
        Get
            Return _GrpDelegavel
        End Get
        Set(ByVal value As Integer)
            _GrpDelegavel = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from Prazo rows whose PRZ_N_ETA_N_CODIGO refers to this step, with no cascade; the
    ''' field stays Nothing until it is assigned.
    ''' </summary>
    <DMPOneToMany(GetType(Prazo), "PRZ_N_ETA_N_CODIGO", DMPCascade.NoCascade, True, True)> _
    Public Overridable Property Prazos As IEnumerable(Of Prazo)
        Get
            Return _Prazos
        End Get
        Set(ByVal value As IEnumerable(Of Prazo))
            _Prazos = value
        End Set

    End Property

    ''' <summary>
    ''' Same mapping pattern as Prazos, applied to Decisao rows through DEC_N_ETA_N_CODIGO.
    ''' </summary>
    <DMPOneToMany(GetType(Decisao), "DEC_N_ETA_N_CODIGO", DMPCascade.NoCascade, True, True)> _
    Public Overridable Property Decisoes As IEnumerable(Of Decisao)
        Get
            Return _Decisoes
        End Get
        Set(ByVal value As IEnumerable(Of Decisao))
            _Decisoes = value
        End Set
    End Property


    <DMPProperty("ETA_C_MENSAGEM", 0)> _
    Public Overridable Property Mensagem As String
        Get
            Return _Mensagem
        End Get
        Set(ByVal value As String)
            _Mensagem = value
        End Set
    End Property


    <DMPProperty("ETA_C_METADATA", 0)> _
    Public Overrides Property Metadados As String
        Get
            Return _MetaDados
        End Get
        Set(ByVal value As String)
            _MetaDados = value
        End Set
    End Property

    ''' <summary>
    ''' Only Id is compared, so two unsaved steps that both still have Id 0 are equal; GetHashCode
    ''' returns the same Id so hashing agrees with this.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return obj IsNot Nothing _
        AndAlso TypeOf (obj) Is Objects.EtapaProcesso _
        AndAlso DirectCast(obj, Objects.EtapaProcesso).Id = Id

    End Function


    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function


    ''' <summary>
    ''' Fixed root name STEPMETAINFO, handed to the MetadataObject base through this override.
    ''' </summary>
    Public Overrides ReadOnly Property XMLRootName As String
        Get
            Return "STEPMETAINFO"
        End Get
    End Property

    ''' <summary>
    ''' The Boolean settings from here to AtribuicaoObrigatoria pass False as the default to
    ''' GetMetaValue and convert the result with CType, so a key that was never set reads as False.
    ''' </summary>
    Public Overridable Property AutoExec As Boolean
        Get
            Return CType(GetMetaValue("AutoExec", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("AutoExec", value)
        End Set
    End Property

    Public Overridable Property ContinuousExec As Boolean
        Get
            Return CType(GetMetaValue("ContinuousExec", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("ContinuousExec", value)
        End Set
    End Property

    Public Overridable Property AutoDetach As Boolean
        Get
            Return CType(GetMetaValue("AutoDetach", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("AutoDetach", value)
        End Set
    End Property

    Public Overridable Property DelStepAttachments As Boolean
        Get
            Return CType(GetMetaValue("DelStepAttachments", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("DelStepAttachments", value)
        End Set
    End Property

    Public Overridable Property DelStepHistory As Boolean
        Get
            Return CType(GetMetaValue("DelStepHistory", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("DelStepHistory", value)
        End Set
    End Property

    Public Overridable Property Hidden As Boolean
        Get
            Return CType(GetMetaValue("Hidden", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("Hidden", value)
        End Set
    End Property

    Public Overridable Property AtribuicaoObrigatoria As Boolean
        Get
            Return CType(GetMetaValue("AtribuicaoObrigatoria", False), Boolean)
        End Get
        Set(value As Boolean)
            SetMetaValue("AtribuicaoObrigatoria", value)
        End Set
    End Property


    ''' <summary>
    ''' The enum settings pass Mostrar as the default and are written as CInt(value), so the stored
    ''' entry is the integer value and the getter converts it back to ApresentacaoControle.
    ''' </summary>
    Public Overridable Property TipoHistorico As Constantes.ApresentacaoControle
        Get
            Return CType(GetMetaValue("TipoHistorico", Constantes.ApresentacaoControle.Mostrar), Constantes.ApresentacaoControle)
        End Get
        Set(value As Constantes.ApresentacaoControle)
            SetMetaValue("TipoHistorico", CInt(value))
        End Set
    End Property

    Public Overridable Property TipoAnexos As Constantes.ApresentacaoControle
        Get
            Return CType(GetMetaValue("TipoAnexos", Constantes.ApresentacaoControle.Mostrar), Constantes.ApresentacaoControle)
        End Get
        Set(value As Constantes.ApresentacaoControle)
            SetMetaValue("TipoAnexos", CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' The String settings default to String.Empty when their key is absent.
    ''' </summary>
    Public Overridable Property Extensoes As String
        Get
            Return CType(GetMetaValue("Extensoes", String.Empty), String)
        End Get
        Set(value As String)
            SetMetaValue("Extensoes", value)
        End Set
    End Property

    Public Overridable Property TipoGPS As Constantes.ApresentacaoControle
        Get
            Return CType(GetMetaValue("TipoGPS", Constantes.ApresentacaoControle.Mostrar), Constantes.ApresentacaoControle)
        End Get
        Set(value As Constantes.ApresentacaoControle)
            SetMetaValue("TipoGPS", CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' Reads DadoItem first and falls back to the TipoCampo key when DadoItem is empty or
    ''' whitespace: with DadoItem blank and TipoCampo "X", the getter returns "X". The setter writes
    ''' only DadoItem, so once DadoItem holds non-blank text, TipoCampo is no longer consulted.
    ''' </summary>
    Public Overridable Property DadoItem As String
        Get
            Dim strDado As String = CType(GetMetaValue("DadoItem", String.Empty), String)
            If String.IsNullOrWhiteSpace(strDado) Then
                strDado = CType(GetMetaValue("TipoCampo", String.Empty), String)
            End If
            Return strDado
        End Get
        Set(value As String)
            SetMetaValue("DadoItem", value)
        End Set
    End Property

    Public Overridable Property TituloDado As String
        Get
            Return CType(GetMetaValue("TituloDado", String.Empty), String)
        End Get
        Set(value As String)
            SetMetaValue("TituloDado", value)
        End Set
    End Property

    Public Overridable Property ApelidoEtapa As String
        Get
            Return CType(GetMetaValue("ApelidoEtapa", String.Empty), String)
        End Get
        Set(value As String)
            SetMetaValue("ApelidoEtapa", value)
        End Set
    End Property


    Public Overridable Property ModuloMensagem As String
        Get
            Return CType(GetMetaValue("ModuloMensagem", String.Empty), String)
        End Get
        Set(value As String)
            SetMetaValue("ModuloMensagem", value)
        End Set
    End Property

    ''' <summary>
    ''' Writes an arbitrary key through the same SetMetaValue the named settings use, so a
    ''' configName such as "Hidden" addresses the entry that the Hidden property reads.
    ''' </summary>
    Public Overridable Sub AddConfig(configName As String, configValue As String)
        SetMetaValue(configName, configValue)
    End Sub

    ''' <summary>
    ''' defaultValue is handed to GetMetaValue and the result comes back as Object, leaving any
    ''' conversion to the caller.
    ''' </summary>
    Public Overridable Function GetConfig(configname As String, defaultValue As Object) As Object
        Return GetMetaValue(configname, defaultValue)
    End Function
End Class
