' Reads and writes FiltroDinamico records through DBContext by integer id. GetInfo goes through
' CacheType.SessionCache, while create, update and delete call DBContext directly.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module FiltroDinamico


    Public Function GetInfo(ByVal ItemId As Integer) As Objects.FiltroDinamico

        Dim ItemInfo As Objects.FiltroDinamico = DBContext.GetItem(Of Objects.FiltroDinamico)(ItemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        DBContext.DeleteItem(Of Objects.FiltroDinamico)(ItemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.FiltroDinamico) As Integer
        DBContext.AddItem(Of Objects.FiltroDinamico)(ItemInfo)

        ' The returned key is the AtividadeId found on ItemInfo after AddItem, not a separate row
        ' id.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.FiltroDinamico)

        DBContext.UpdateItem(Of Objects.FiltroDinamico)(ItemInfo)

    End Sub


End Module
