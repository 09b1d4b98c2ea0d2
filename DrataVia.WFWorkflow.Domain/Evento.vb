' Data access for process events, with each method passing straight to DBContext. List always
' filters by process id. It adds origin and successor conditions only when both the id and the
' type of that side are given, joining all conditions with AND.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects

Public Module Evento

    Public Function GetInfo(itemId As Integer) As WFWorkflow.Objects.Evento
        Return DBContext.GetItem(Of WFWorkflow.Objects.Evento)(itemId)
    End Function

    Public Sub Delete(itemId As Integer)
        DBContext.DeleteItem(Of WFWorkflow.Objects.Evento)(itemId.ToString(), String.Empty)
    End Sub

    Public Function Create(ByRef itemInfo As WFWorkflow.Objects.Evento) As Integer
        DBContext.AddItem(Of WFWorkflow.Objects.Evento)(itemInfo)
        ' Returns the Id held by itemInfo once AddItem has run.
        Return itemInfo.Id
    End Function

    Public Sub Update(itemInfo As WFWorkflow.Objects.Evento)
        DBContext.UpdateItem(Of WFWorkflow.Objects.Evento)(itemInfo)
    End Sub

    ''' <summary>
    ''' Finds events connected to a specific process using the passed optional parameters
    ''' </summary>
    Public Function List(processoId As Integer,
                         Optional origemId As Integer = 0, Optional origemTipo As WFWorkflow.Objects.Constantes.ComponenteProcesso = 0,
                         Optional sucessorId As Integer = 0, Optional sucessorTipo As WFWorkflow.Objects.Constantes.ComponenteProcesso = 0) As IEnumerable(Of WFWorkflow.Objects.Evento)

        Dim l As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equals, processoId))

        ' Both values are needed: origin id 7 with the type left as Undefined adds no origin
        ' condition, so every event of the process is listed. The type is compared as its integer
        ' value.
        If Not origemId = 0 AndAlso Not origemTipo = Constantes.ComponenteProcesso.Undefined Then
            l.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("OrigemId", IListFilter.CompareType.Equals, origemId)))
            l.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("OrigemTipo", IListFilter.CompareType.Equals, CInt(origemTipo))))

        End If

        ' Same rule for the successor side, and both sides can combine: origin 3 and successor 9,
        ' each with a type, give four AND conditions next to ProcessoId.
        If Not sucessorId = 0 AndAlso Not sucessorTipo = Constantes.ComponenteProcesso.Undefined Then
            l.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SucessorId", IListFilter.CompareType.Equals, sucessorId)))
            l.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SucessorTipo", IListFilter.CompareType.Equals, CInt(sucessorTipo))))

        End If

        Return DBContext.ListItems(Of WFWorkflow.Objects.Evento)(ListFilter:=l)

    End Function

End Module
