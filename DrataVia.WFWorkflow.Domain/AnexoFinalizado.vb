' Reads and writes finished-attachment records (Objects.AnexoFinalizado) through the DBContext
' data mapper, and runs a stored procedure that moves one workflow item's attachments. Every query
' starts from one root filter, usually on ItemWorkflowId, and optional criteria are AND-ed onto
' it, so each optional argument can only narrow the result. The shorter GetInfo and List overloads
' fill in defaults and delegate to the fuller ones. The six-parameter List and ListAll turn an
' empty result into Nothing, so callers must test for Nothing rather than for an empty sequence.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library



Public Module AnexoFinalizado


    Public Function GetInfo(ByVal itemId As Integer) As Objects.AnexoFinalizado
        Return DBContext.GetItem(Of Objects.AnexoFinalizado)(itemId)
    End Function
    ''' <summary>
    ''' The id is turned into a string before the call, and it is passed with String.Empty and False
    ''' as the remaining arguments.
    ''' </summary>
    Public Sub Delete(ByVal itemId As Integer)
        'DMP requires a string as param
        DBContext.DeleteItem(Of Objects.AnexoFinalizado)(itemId.ToString, String.Empty, False)
    End Sub
    ''' <summary>
    ''' dataOnly defaults to False and activeOnly to True. Date.MinValue is passed as the attach
    ''' date to the six-argument overload.
    ''' </summary>
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal activityIdentifier As String, ByVal subProcessId As Integer, Optional ByVal dataOnly As Boolean = False, Optional ByVal activeOnly As Boolean = True) As Objects.AnexoFinalizado
        Return GetInfo(itemWorkflowId, activityIdentifier, subProcessId, dataOnly, activeOnly, Date.MinValue)
    End Function
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal activityIdentifier As String, ByVal subProcessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean, ByVal attachDateTime As Date) As Objects.AnexoFinalizado
        ' The lookup is shared with AnexoItem.GetInfo, with False in its second and last
        ' positions. TryCast yields Nothing when that call returns Nothing or an object that is
        ' not an AnexoFinalizado.
        Return TryCast(Domain.AnexoItem.GetInfo(itemWorkflowId, False, activityIdentifier, subProcessId, dataOnly, activeOnly, attachDateTime, False), Objects.AnexoFinalizado)
    End Function
    ''' <summary>
    ''' Here -1 means no process filter, so 0 still filters on ProcessoId = 0. For example, Count(5)
    ''' counts rows with ItemWorkflowId 5, Ativo True and a file-type TipoAnexoInt. Count(5, 0) also
    ''' requires ProcessoId 0.
    ''' </summary>
    Public Function Count(ByVal itemWorkflowId As Integer, Optional ByVal processoId As Integer = -1, Optional ByVal ativos As Boolean = True, Optional ByVal dados As Boolean = False) As Integer
        Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemWorkflowId))
        If processoId <> -1 Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        End If
        If ativos Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        End If
        If Not dados Then
            ' Unless dados is True, only rows whose TipoAnexoInt is in
            ' Constantes.TipoAnexo.Arquivo are counted.
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAnexoInt", IListFilter.CompareType.InList, Constantes.TipoAnexo.Arquivo)))
        End If
        Count = DBContext.CountItems(Of Objects.AnexoFinalizado)(filtro)
    End Function

    ''' <summary>
    ''' Rows are sorted by Nome, then AtividadeId, both ascending, then by Inclusao in the direction
    ''' the flag gives. processoId and subProcessId filter only when greater than 0, so 0 or -1
    ''' means every process.
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, ByVal processoId As Integer, ByVal subProcessId As Integer, ByVal somenteAtivos As Boolean, ByVal incluirDados As Boolean, ByVal ascendingByInsertedDate As Boolean) As IEnumerable(Of Objects.AnexoFinalizado)
        Dim sortExpression As New List(Of ISortCriteria)
        sortExpression.Add(Sort.CreateSortCriteria("Nome", True))
        sortExpression.Add(Sort.CreateSortCriteria("AtividadeId", True))
        sortExpression.Add(Sort.CreateSortCriteria("Inclusao", ascendingByInsertedDate))
        Dim anexos As IEnumerable(Of Objects.AnexoFinalizado)

        Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemWorkflowId))
        If processoId > 0 Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        End If
        If subProcessId > 0 Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", IListFilter.CompareType.Equal, subProcessId)))
        End If

        If somenteAtivos Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        End If
        If Not incluirDados Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAnexoInt", IListFilter.CompareType.InList, Constantes.TipoAnexo.Arquivo)))
        End If
        Dim ret = DBContext.ListItems(Of Objects.AnexoFinalizado)(sortExpression, filtro)
        ' A missing or empty result becomes Nothing.
        If ret Is Nothing OrElse Not ret.Any Then
            anexos = Nothing
        Else
            anexos = ret
        End If
        Return anexos

    End Function

    Public Function ListAll(Optional ByVal processoId As Integer = 0, Optional ByVal subProcessId As Integer = 0, Optional ByVal somenteAtivos As Boolean = True, Optional ByVal incluirDados As Boolean = False) As IEnumerable(Of Objects.AnexoFinalizado)
        Dim anexos As IEnumerable(Of Objects.AnexoFinalizado)
        ' ItemWorkflowId >= 0 gives the optional criteria a root filter to AND onto, without tying
        ' the query to a single item.
        Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.GreaterThanOrEqual, 0))
        If processoId > 0 Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        End If
        If subProcessId > 0 Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", IListFilter.CompareType.Equal, subProcessId)))
        End If
        If somenteAtivos Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        End If
        If Not incluirDados Then
            filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAnexoInt", IListFilter.CompareType.InList, Constantes.TipoAnexo.Arquivo)))
        End If
        ' No sort criteria are passed, so the order is whatever the mapper returns.
        Dim ret = DBContext.ListItems(Of Objects.AnexoFinalizado)(Nothing, filtro)
        If ret Is Nothing OrElse Not ret.Any Then
            anexos = Nothing
        Else
            anexos = ret
        End If
        Return anexos

    End Function
    ''' <summary>
    ''' The default -1 is not greater than 0, so the full List adds no process filter. subProcessId
    ''' is 0, and results come newest Inclusao first. Unlike Count, passing 0 here also means every
    ''' process.
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, Optional ByVal processoId As Integer = -1, Optional ByVal ativos As Boolean = True, Optional ByVal dados As Boolean = False) As IEnumerable(Of Objects.AnexoFinalizado)
        Return List(itemWorkflowId, processoId, 0, ativos, dados, False)
    End Function
    ''' <summary>
    ''' Returns only file attachments with Id &gt; idRangeStart and Inclusao in the half-open range
    ''' [anexoStartDate, anexoEndDate). For example, with idRangeStart 100 and a range from one
    ''' midnight to the next, you get ids 101 and up added on that day. An empty result is returned
    ''' as it is, not as Nothing.
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, ByVal idRangeStart As Integer, ByVal anexoStartDate As Date, ByVal anexoEndDate As Date) As IEnumerable(Of Objects.AnexoFinalizado)
        Dim sortExpression As New List(Of ISortCriteria)
        'The id works as a watermark on the application
        sortExpression.Add(Sort.CreateSortCriteria("Inclusao", False))
        sortExpression.Add(Sort.CreateSortCriteria("AtividadeId", True))

        Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemWorkflowId))
        ' This uses Equal rather than the InList used elsewhere in this module.
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAnexoInt", IListFilter.CompareType.Equal, Constantes.TipoAnexo.Arquivo)))
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.GreaterThan, idRangeStart)))
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Inclusao", IListFilter.CompareType.GreaterThanOrEqual, anexoStartDate)))
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Inclusao", IListFilter.CompareType.LessThan, anexoEndDate)))
        Return DBContext.ListItems(Of Objects.AnexoFinalizado)(sortExpression, filtro)
    End Function


    Public Function GetInfobyActiveId(ByVal activeAttachmentId As Integer) As Objects.AnexoFinalizado
        ' Matches on Codigo, not Id. Returns the first match, or Nothing when no row matches.
        Dim filtro As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Codigo", IListFilter.CompareType.Equal, activeAttachmentId))
        Return DBContext.ListItems(Of Objects.AnexoFinalizado)(Nothing, filtro).FirstOrDefault
    End Function
    Public Function Create(ByRef itemInfo As Objects.AnexoFinalizado) As Integer
        DBContext.AddItem(Of Objects.AnexoFinalizado)(itemInfo)
        ' The value returned is itemInfo.Id as read after AddItem has processed the object.
        Return itemInfo.Id
    End Function
    Public Sub Update(ByRef itemInfo As Objects.AnexoFinalizado)
        DBContext.UpdateItem(Of Objects.AnexoFinalizado)(itemInfo)
    End Sub
    Public Sub MigraAnexos(ByVal itemWorkflowId As Integer)
        Dim comando As New DACommand
        comando.CommandText = "wpr_MoveAnexos"
        comando.CommandType = CommandType.StoredProcedure
        comando.Parameters.Add(New DAParameter("@ITEMID", DATypes.tNumeric))
        comando.Parameters("@ITEMID").Value = itemWorkflowId
        DAContext.ExecuteNonQuery("WFWorkflow", comando, "")
    End Sub
End Module
