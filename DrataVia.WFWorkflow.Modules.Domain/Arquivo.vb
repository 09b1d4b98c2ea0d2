' Reads and writes Arquivo records through DBContext by integer id. GetInfo passes
' CacheType.SessionCache to GetItem, while Create, Update and Delete call DBContext directly with
' no cache argument.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module Arquivo

    Public Function GetInfo(ByVal itemId As Integer) As DrataVia.WFWorkflow.Modules.Objects.Arquivo

        Dim ItemInfo As DrataVia.WFWorkflow.Modules.Objects.Arquivo = DBContext.GetItem(Of DrataVia.WFWorkflow.Modules.Objects.Arquivo)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal itemId As Integer)

        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Modules.Objects.Arquivo)(itemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Modules.Objects.Arquivo) As Integer
        DBContext.AddItem(Of DrataVia.WFWorkflow.Modules.Objects.Arquivo)(itemInfo)
        ' Returns the AtividadeId read from itemInfo once AddItem has run, so the result is the
        ' record's activity id rather than a separate row id.
        Return itemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal itemInfo As DrataVia.WFWorkflow.Modules.Objects.Arquivo)

        DBContext.UpdateItem(Of DrataVia.WFWorkflow.Modules.Objects.Arquivo)(itemInfo)

    End Sub


End Module
