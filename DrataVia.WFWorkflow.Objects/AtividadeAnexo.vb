' Maps rows of the WATX_ATIVIDADE_ANEXO table onto objects through the DataMapper attributes and
' links each row many-to-one to an Atividade. TipoAnexo is an enum view over the stored integer
' TipoAnexoNum, and identity rests on Id alone.
Imports System.ComponentModel.Composition
Imports DrataVia.DataMapper.DMPAttributes
Imports Newtonsoft.Json

<Serializable()> _
<DMPTableClass("WFWorkflow", "WATX_ATIVIDADE_ANEXO")>
Public Class AtividadeAnexo

    Private _AliasAnexo As String

    <DMPIdProperty("ATX_N_CODIGO")>
    Public Overridable Property Id As Int32

    <DMPProperty("ATX_C_NOME", 200)>
    Public Overridable Property Nome As String

    <DMPProperty("ATX_C_FORMATOANEXO")>
    Public Overridable Property FormatoAnexo As String

    <DMPProperty("ATX_C_ALIASANEXO")>
    Public Overridable Property AliasAnexo As String
        Get
            ' A stored Nothing reads back as an empty string, and spaces are trimmed on every read
            ' while the setter keeps the raw value.
            Return If(_AliasAnexo, String.Empty).Trim
        End Get
        Set(value As String)
            _AliasAnexo = value
        End Set
    End Property

    <DMPProperty("ATX_N_TIPOANEXO")>
    Public Overridable Property TipoAnexoNum As Integer

    ''' <summary>
    ''' Has no backing field: reads and writes go through TipoAnexoNum, so only the integer column
    ''' is persisted, and the setter converts through Int16 on the way.
    ''' </summary>
    Public Overridable Property TipoAnexo As Constantes.TipoAnexo
        Get
            Return CType(Me.TipoAnexoNum, Constantes.TipoAnexo)
        End Get
        Set(value As Constantes.TipoAnexo)
            Me.TipoAnexoNum = CType(value, Int16)
        End Set
    End Property

    <DMPManyToOne(GetType(Atividade), "ATX_ATV_N_CODIGO")>
    <JsonIgnore>
    Public Overridable Property Atividade As Atividade

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equality and the hash below use only Id, so two objects that both still have Id 0
        ' compare equal.
        Return obj IsNot Nothing AndAlso TypeOf obj Is AtividadeAnexo AndAlso ((CType(obj, AtividadeAnexo).Id = Me.Id))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
