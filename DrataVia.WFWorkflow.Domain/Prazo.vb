' Reads and writes Prazo records tied to an Etapa. Create, Update and Delete each call
' Node.UpdateLastChange with the Etapa's PartId inside a Try whose exceptions are ignored, so the
' main write is kept even when that call fails. Delete also removes dependants first: the
' Atividade named by ParamAcao for a SubProcesso action, and the AcaoItem rows linked to this
' Prazo. Create and Update give a blank Identifier a new GUID.
Imports System.Web
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DBContext
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Public Module Prazo

#Region "Query"

    Public Function GetInfo(ByVal itemId As Integer) As Objects.Prazo
        Return GetItem(Of Objects.Prazo)(itemId)
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' An unknown id does nothing. Dependants are handled before the Prazo row itself is deleted
    ''' last.
    ''' </summary>
    Public Sub Delete(itemId As Integer)

        Dim prazoInfo As Objects.Prazo = GetInfo(itemId)
        If prazoInfo IsNot Nothing Then
            ' For a SubProcesso action, ParamAcao is read with CInt as the Atividade id to delete.
            If prazoInfo.Acao = TipoAcao.SubProcesso Then
                Atividade.Delete(CInt(prazoInfo.ParamAcao))
            End If

            'arrumando o lastchange
            Try
                ' Any exception in this block, including from the AcaoItem cascade, is swallowed
                ' and the Prazo is still deleted below.
                Dim prazoItem As Objects.Prazo = GetInfo(itemId)
                If prazoItem IsNot Nothing Then
                    Node.UpdateLastChange(prazoItem.Etapa.PartId)
                End If

                ' AcaoItem.List(0) is filtered in memory by PrazoId. The PrazoId <> 0 test means
                ' itemId 0 never matches unlinked rows.
                Dim prazosItems As IEnumerable(Of Objects.AcaoItem) = AcaoItem.List(0)
                If prazosItems IsNot Nothing AndAlso prazosItems.Count > 0 Then
                    For Each a In From p In prazosItems Where ((p.PrazoId = itemId) AndAlso (p.PrazoId <> 0)) Select p
                        AcaoItem.Delete(a.Id)
                    Next
                End If
            Catch ex As Exception
            End Try

            DeleteItem(Of Objects.Prazo)(itemId.ToString, String.Empty)
        End If

    End Sub

#End Region

#Region "List"

    ''' <summary>
    ''' Filters on the nested path Etapa.Id, with no sort.
    ''' </summary>
    Public Function List(etapaId As Integer) As IEnumerable(Of Objects.Prazo)
        Return ListItems(Of Objects.Prazo)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("Etapa.Id", IListFilter.CompareType.Equal, etapaId)))
    End Function

    ''' <summary>
    ''' Each id is used only when positive, and the two are joined with AND. With both at 0 the
    ''' filter stays Nothing and ListItems gets no filter. For example, (0, 7) compares only
    ''' ParamAcao with 7, using compare type 5.
    ''' </summary>
    Public Function List(etapaId As Integer, atividadeId As Integer) As IEnumerable(Of Objects.Prazo)
        Dim itemFilter As FilterItem = Nothing
        If etapaId > 0 Then
            itemFilter = Filter.CreateFilter(Expressions.CreateFilter("Etapa.Id", IListFilter.CompareType.Equal, etapaId))
        End If
        If atividadeId > 0 Then
            If itemFilter Is Nothing Then
                itemFilter = Filter.CreateFilter(Expressions.CreateFilter("ParamAcao", CType(5, IListFilter.CompareType), atividadeId))
            Else
                itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ParamAcao", CType(5, IListFilter.CompareType), atividadeId)))
            End If
        End If
        Return ListItems(Of Objects.Prazo)(Nothing, itemFilter)
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' A blank or whitespace Identifier gets a new GUID before AddItem. The caller's object then
    ''' holds that Identifier and the Id.
    ''' </summary>
    Public Function Create(ByRef itemInfo As Objects.Prazo) As Integer

        If String.IsNullOrWhiteSpace(itemInfo.Identifier) Then
            itemInfo.Identifier = Guid.NewGuid().ToString()
        End If
        AddItem(itemInfo)

        'arrumando o lastchange
        Try
            ' An exception here, such as one from a missing Etapa, is swallowed so the new Id is
            ' still returned.
            Node.UpdateLastChange(itemInfo.Etapa.PartId)
        Catch ex As Exception
        End Try


        Return itemInfo.Id

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Same Identifier fill as Create, so a record saved without one gets a GUID on its next
    ''' update.
    ''' </summary>
    Public Sub Update(itemInfo As Objects.Prazo)
        If String.IsNullOrWhiteSpace(itemInfo.Identifier) Then
            itemInfo.Identifier = Guid.NewGuid().ToString()
        End If
        UpdateItem(itemInfo)

        'arrumando o lastchange
        Try
            Node.UpdateLastChange(itemInfo.Etapa.PartId)
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Module
