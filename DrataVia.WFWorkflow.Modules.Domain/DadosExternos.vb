' Reads and writes DadosExternos records through DBContext by integer id. GetInfo reads through
' CacheType.SessionCache, while the write methods pass no cache option.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module DadosExternos

    Public Function GetInfo(ByVal itemId As Integer) As Objects.DadosExternos

        Dim ItemInfo As Objects.DadosExternos = DBContext.GetItem(Of Objects.DadosExternos)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal itemId As Integer)

        DBContext.DeleteItem(Of Objects.DadosExternos)(itemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef itemInfo As Objects.DadosExternos) As Integer
        DBContext.AddItem(Of Objects.DadosExternos)(itemInfo)
        ' Gives back the AtividadeId found on itemInfo after AddItem, not a separately generated
        ' row id.
        Return itemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal itemInfo As Objects.DadosExternos)

        DBContext.UpdateItem(Of Objects.DadosExternos)(itemInfo)

    End Sub


End Module
