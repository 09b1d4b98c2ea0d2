Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement

Public Module EtapaSla

    ''' <summary>
    ''' The default is the active SLA with the lowest Ordem, cached under "Lorvavex.DefaultSLA". It
    ''' throws when no active SLA exists.
    ''' </summary>
    Public Function GetDefault() As WFWorkflow.Objects.EtapaSla

        Dim defaultSLA = CacheManagement.GetFromCache("Lorvavex.DefaultSLA")
        If defaultSLA IsNot Nothing Then
            Return CType(defaultSLA, WFWorkflow.Objects.EtapaSla)
        End If

        Dim l = List()
        Dim mySla = l.FirstOrDefault()

        If mySla Is Nothing Then
            Throw New Exception("Default SLA register missing.Check SLA registration at administrative area.")
        End If

        CacheManagement.SaveToCache("Lorvavex.DefaultSLA", mySla)

        Return mySla

    End Function

    Public Function GetInfo(itemId As Integer) As WFWorkflow.Objects.EtapaSla

        Dim o = DBContext.GetItem(Of WFWorkflow.Objects.EtapaSla)(itemId, Cache:=CacheType.System)

        ' A missing row yields an empty EtapaSla with Id 0 instead of Nothing; Delete uses Id 0 to
        ' detect it.
        If o Is Nothing Then
            '   PO - When editing, fill out with defaults or leave in blank
            o = New WFWorkflow.Objects.EtapaSla

        End If

        Return o

    End Function

    Public Sub Delete(itemId As Integer)

        Dim o = GetInfo(itemId)

        If o Is Nothing OrElse o.Id = 0 Then
            Exit Sub

        End If

        ' This check runs before anything changes, so trying to delete the overdue-generating SLA
        ' throws with nothing saved.
        ValidaAtraso(itemInfo:=o, isDelete:=True)

        ' PO Says: SLA once deleted can't be listed and not allowed
        '          Mark as inactive and change order to last item
        o.Ordem = Integer.MaxValue
        o.Ativo = False

        AjustaOrdem(itemInfo:=o)

        DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaSla)(o)

        ' remove from cache
        Call CacheManagement.RemoveFromCache("Lorvavex.DefaultSLA")

    End Sub

    Public Function List() As IEnumerable(Of WFWorkflow.Objects.EtapaSla)

        Dim f = Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equals, True))

        Return DBContext.ListItems(Of WFWorkflow.Objects.EtapaSla)(SortFields:=Sort.CreateSortList("Ordem"), ListFilter:=f, Cache:=CacheType.System)

    End Function

    Public Function ListCount() As Integer

        Return DBContext.CountItems(Of WFWorkflow.Objects.EtapaSla)(Cache:=CacheType.System)

    End Function

    Public Function Create(ByRef itemInfo As WFWorkflow.Objects.EtapaSla) As Integer

        ' valida unico de geraatraso
        ValidaAtraso(itemInfo:=itemInfo, isDelete:=False)

        ' ajuste de ordem
        AjustaOrdem(itemInfo:=itemInfo)

        ' sla once created is active
        itemInfo.Ativo = True

        DBContext.AddItem(Of WFWorkflow.Objects.EtapaSla)(itemInfo)

        ' remove from cache
        Call CacheManagement.RemoveFromCache("Lorvavex.DefaultSLA")

        Return itemInfo.Id

    End Function

    Public Sub Update(ItemInfo As WFWorkflow.Objects.EtapaSla)

        ' valida unico de geraatraso
        ValidaAtraso(itemInfo:=ItemInfo, isDelete:=False)

        ' ajuste de ordem
        AjustaOrdem(itemInfo:=ItemInfo)

        DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaSla)(ItemInfo)

        ' remove from cache
        Call CacheManagement.RemoveFromCache("Lorvavex.DefaultSLA")

    End Sub

    ''' <summary>
    ''' Keeps at most one active SLA with GeraAtraso. The current holder can't be deleted or lose
    ''' the flag (FaltaAtraso). Setting the flag on another SLA clears it on the holder, and that is
    ''' saved here, before the caller saves itemInfo.
    ''' </summary>
    Private Sub ValidaAtraso(itemInfo As WFWorkflow.Objects.EtapaSla, isDelete As Boolean)

        Dim currentSla = List().Where(Function(f) f.GeraAtraso).Select(Function(f) f).FirstOrDefault()

        If Not currentSla Is Nothing Then

            If isDelete AndAlso itemInfo.Id = currentSla.Id Then
                ' unable to delete gerador de atrasos

                Throw New WFWorkflow.Objects.EtapaSla.FaltaAtraso()

            End If

            If Not itemInfo.GeraAtraso AndAlso itemInfo.Id = currentSla.Id Then
                ' unable to remove geraatraso

                Throw New WFWorkflow.Objects.EtapaSla.FaltaAtraso()

            End If

            If itemInfo.GeraAtraso AndAlso Not currentSla.Id = itemInfo.Id Then

                ' clear condition
                ' unable to have more tah 1 geraatraso (gerador)
                currentSla.GeraAtraso = False

                DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaSla)(currentSla)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Renumbers only for a new item or a changed Ordem. The other active SLAs get 0, 1, 2… in
    ''' Ordem order, leaving the slot of itemInfo.Ordem free. Example: A=0, B=1, C=2 and a new item
    ''' with Ordem 1 gives A=0, new=1, B=2, C=3.
    ''' </summary>
    Private Sub AjustaOrdem(itemInfo As WFWorkflow.Objects.EtapaSla)

        Dim oExist As WFWorkflow.Objects.EtapaSla = DBContext.GetItem(Of WFWorkflow.Objects.EtapaSla)(itemInfo.Id)

        ' novo item ou ordem alterada
        If oExist Is Nothing OrElse oExist.Id <= 0 OrElse Not oExist.Ordem = itemInfo.Ordem Then
            ' re-ordering all logic

            Dim k As Integer = -1
            For Each etapaSlaLoop As WFWorkflow.Objects.EtapaSla In List()

                ' The counter also advances on the item itself, so its previous slot is used up.
                k += 1

                ' skip itself
                If etapaSlaLoop.Id <> itemInfo.Id Then

                    If etapaSlaLoop.Ordem = itemInfo.Ordem Then
                        k += 1

                    End If

                    If Not etapaSlaLoop.Ordem = k Then

                        etapaSlaLoop.Ordem = k

                        DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaSla)(etapaSlaLoop)

                    End If

                End If

            Next

        End If

    End Sub

End Module
