' Reads and writes FiltroUsuario records through DBContext by integer id. GetInfo uses
' CacheType.SessionCache, and the write methods pass no cache option.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module FiltroUsuario


    Public Function GetInfo(ByVal ItemId As Integer) As Objects.FiltroUsuario

        Dim ItemInfo As Objects.FiltroUsuario = DBContext.GetItem(Of Objects.FiltroUsuario)(ItemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        DBContext.DeleteItem(Of Objects.FiltroUsuario)(ItemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.FiltroUsuario) As Integer
        DBContext.AddItem(Of Objects.FiltroUsuario)(ItemInfo)

        ' Hands back the AtividadeId taken from ItemInfo once AddItem has run, rather than a
        ' distinct row id.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.FiltroUsuario)

        DBContext.UpdateItem(Of Objects.FiltroUsuario)(ItemInfo)
    End Sub

End Module
