' Supplies paged, sorted lists of Formulario value objects for one area, and their count, to an
' object data source. GetItems turns the sort expression it receives into sort criteria. It then
' combines them with an AreaId equality filter and asks DBContext.ListItems for one page, using
' the session cache. CountItems builds the same filter and counts what ListItems returns.
Namespace ObjectDataSources

    Public Class Formularios

        Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal AreaId As Integer) As System.Collections.IList
            Dim strSortColumn As String
            Dim SortAscending As Boolean = True
            ' A sort expression such as Obj.Fecha DESC is first cut after its last dot to Fecha
            ' DESC, then split on the space so Fecha becomes the column; only the exact word DESC
            ' makes the order descending.
            If Column.LastIndexOf(".") <> -1 Then
                Column = Column.Substring(Column.LastIndexOf(".") + 1)
            End If
            If Column.LastIndexOf(" ") <> -1 Then
                Dim Tokens() As String = Column.Split(" "c)
                strSortColumn = Tokens(0)
                If Tokens(1) = "DESC" Then
                    SortAscending = False
                End If
            Else
                strSortColumn = Column
            End If

            ' An empty expression falls back to sorting by Titulo ascending.
            If strSortColumn = "" Then
                strSortColumn = "Titulo"
            End If

            Dim criterias As New System.Collections.Generic.List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria)
            criterias.Add(
                DrataVia.DataMapper.Sort.CreateSortCriteria(
                   strSortColumn,
                   SortAscending
               )
        )
            ' Titulo is added as a second, ascending key to order rows that tie on the chosen
            ' column, unless Titulo is already the only key.
            If strSortColumn <> "Titulo" Then
                criterias.Add(
                    DrataVia.DataMapper.Sort.CreateSortCriteria(
                       "Titulo", True
                   )
            )
            End If

            Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem =
                  DrataVia.DataMapper.Filter.CreateFilter(
                      DrataVia.DataMapper.Expressions.CreateFilter(
                          "AreaId",
                          DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal,
                          AreaId, True
                      )
                  )

            Return (
                DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.SelbeRa.Structs.ValueObjects.Formulario) _
                (
                    criterias, filter, Nothing,
                     MaximumRows, StartRowIndex, Nothing, True, DrataVia.Library.CacheManagement.CacheType.SessionCache
                )
            )


        End Function
        Public Function CountItems(ByVal AreaId As Integer) As Integer


            Dim filter As DataMapper.DMPAttributes.FilterItem =
                   DataMapper.Filter.CreateFilter(
                       DrataVia.DataMapper.Expressions.CreateFilter(
                           "AreaId",
                           DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal,
                           AreaId, True
                       )
                   )


            ' Uses the same AreaId filter and cache type as GetItems with no sort criteria; a
            ' Nothing result counts as zero.
            Dim items As IEnumerable(Of Structs.ValueObjects.Formulario) =
                 DataMapper.DBContext.ListItems(Of Structs.ValueObjects.Formulario) _
                 (
                     Nothing,
                      filter, Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.SessionCache
                 )
            If items Is Nothing Then
                Return 0
            Else
                Return items.Count
            End If


        End Function

    End Class


End Namespace
