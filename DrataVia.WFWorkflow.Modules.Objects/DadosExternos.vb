Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Anexo de outro processo lido por uma atividade, gravado em MWDEX_DADOSEXTERNOS.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWDEX_DADOSEXTERNOS")>
Public Class DadosExternos
    <DMPIdProperty("DEX_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("DEX_N_PRO_N_CODIGO", Nothing, Nothing, False, False)> Public Property ProcessoId As Integer
    <DMPProperty("DEX_C_ALIASANEXO", Nothing, Nothing, False, False)> Public Property AliasAnexo As String

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As DadosExternos = TryCast(obj, DadosExternos)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
