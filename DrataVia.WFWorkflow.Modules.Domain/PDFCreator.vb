' Reads, deletes and saves PDFCreator records through the shared DBContext mapper. Save decides
' between update and insert by first probing with GetInfo.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Modules.Objects

Public Module PDFCreator

    Public Function GetInfo(ByVal itemId As Integer) As Objects.PDFCreator
        Return DBContext.GetItem(Of Objects.PDFCreator)(itemId, Nothing, Nothing, CacheType.Default)
    End Function


    Public Sub Delete(ByVal itemId As Integer)
        DBContext.DeleteItem(Of Objects.PDFCreator)(itemId.ToString(), String.Empty, False)
    End Sub

    Public Sub Save(ByRef ItemInfo As Objects.PDFCreator)

        ' The existence probe uses AtividadeId as the key, so a second Save of an object with the
        ' same AtividadeId takes the update path instead of inserting again.
        If GetInfo(ItemInfo.AtividadeId) IsNot Nothing Then
            DBContext.UpdateItem(Of Objects.PDFCreator)(ItemInfo, Nothing)
        Else
            DBContext.AddItem(Of Objects.PDFCreator)(ItemInfo, Nothing)
        End If

    End Sub

End Module
