' Defines a record mapped to table WPRZ_PRAZO through the DataMapper attributes, with each mapped
' property bound to one column. Type and action are each held once in a private integer that has
' two views. The Integer property carries the column attribute for the mapper, and the enum
' property is for callers, so writing either view changes the other. Equality and hashing rest on
' the Identifier string, which the constructor sets to a fresh GUID, so new instances differ until
' Identifier is overwritten.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMPAttributes
Imports System.ComponentModel.Composition
Imports System.Web.Script.Serialization
Imports DrataVia.Objects
Imports DrataVia.Library
Imports Newtonsoft.Json

Namespace Global.DrataVia.WFWorkflow.Objects

    <Serializable()>
    <DMPTableClass("ElvaNo", "WPRZ_PRAZO")>
    Public Class Prazo

        Private _tipoPrazo As Integer

        Private _tipoAcao As Integer

        <DMPIdProperty("PRZ_N_CODIGO")>
        Public Property Id As Integer

        <DMPProperty("PRZ_N_PRI_N_CODIGO")>
        Public Property PrioridadeId As Integer

        <DMPProperty("PRZ_C_VALOR")>
        Public Property Valor As String

        <DMPProperty("PRZ_C_PARAM_ACAO")>
        Public Property ParamAcao As String

        <DMPProperty("PRZ_C_COR", 8)>
        Public Property Cor As String

        <DMPProperty("PRZ_C_STATUS")>
        Public Property Status As String

        <DMPProperty("PRZ_N_LOOP")>
        Public Property [Loop] As Boolean

        <DMPProperty("PRZ_C_NOME")>
        Public Property Nome As String

        <DMPProperty("PRZ_N_MOD_N_CODIGO")>
        Public Property ModuloId As Integer

        <DMPProperty("PRZ_N_CONFIGURED")>
        Public Property IsConfigured As Boolean

        <DMPProperty("PRZ_C_IDENTIFIER")>
        Public Property Identifier As String

        <DMPProperty("PRZ_C_INTERVALO")>
        Public Property Intervalo As String

        <DMPProperty("PRZ_N_TIPO")>
        Friend Property TipoInt As Integer
            Get
                Return _tipoPrazo
            End Get
            Set(value As Integer)
                _tipoPrazo = value
            End Set
        End Property

        Public Property Tipo As Constantes.TipoPrazo
            Get
                Return _tipoPrazo
            End Get
            Set(value As Constantes.TipoPrazo)
                _tipoPrazo = value
            End Set
        End Property

        <DMPProperty("PRZ_N_ACAO")>
        Public Property AcaoInt As Integer
            Get
                Return _tipoAcao
            End Get
            Set(value As Integer)
                _tipoAcao = value
            End Set
        End Property

        Public Property Acao As Constantes.TipoAcao
            Get
                Return _tipoAcao
            End Get
            Set(value As Constantes.TipoAcao)
                _tipoAcao = value
            End Set
        End Property

        ''' <summary>
        ''' Many-to-one link to the owning EtapaProcesso through PRZ_N_ETA_N_CODIGO. It is excluded
        ''' from both JavaScriptSerializer and Json.NET output, so a serialized Prazo carries no
        ''' stage object.
        ''' </summary>
        <DMPManyToOne(GetType(EtapaProcesso), "PRZ_N_ETA_N_CODIGO")>
        <ScriptIgnore, JsonIgnoreAttribute> Property Etapa As EtapaProcesso

        Public Sub New()

            Identifier = System.Guid.NewGuid.ToString

        End Sub

        ''' <summary>
        ''' Two Prazo objects are equal only when their Identifier strings match; Id and every other
        ''' field are ignored. Nothing or a non-Prazo argument gives False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim ret As Boolean = False

            If obj Is Nothing Then
                ret = False
            Else
                If TypeOf obj Is Prazo Then
                    If DirectCast(obj, Prazo).Identifier = Identifier Then
                        Return True
                    End If
                End If
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Hashes the same Identifier that Equals compares, keeping the two consistent. Changing
        ''' Identifier while the object sits in a hashed collection would leave it under its old
        ''' hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Identifier.GetHashCode
        End Function

    End Class


End Namespace
