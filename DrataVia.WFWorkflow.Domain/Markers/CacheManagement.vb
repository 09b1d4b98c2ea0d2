' Keeps marker-list data either in the shared cache, with a lifetime taken from
' Settings.CacheTimespan, or in the per-context store, depending on Settings.UseCache, and builds
' the string keys for that data. Saving and reading branch on the same flag, so an item is found
' only while the flag keeps the value it had when the item was saved. Keys combine the
' configuration's processes, grouping, filters, sort and paging.
Imports System.Collections.Generic
Imports System.Text
Imports DrataVia.WFWorkflow.Objects.MarkerList
Namespace Markers
    Public Module CacheManagement
        Friend Sub SaveToCache(ByVal cacheKey As String, ByVal dataItems As Object)
            If Settings.UseCache Then
                ' The timespan is turned into whole seconds with CInt before it is passed on.
                Library.CacheManagement.SaveToCache(cacheKey, dataItems, CInt(Settings.CacheTimespan.TotalSeconds), Nothing)
            Else
                Library.Context.SetContextValue(cacheKey, dataItems)
            End If
        End Sub

        Friend Function GetFromCache(ByVal cachekey As String) As Object
            If Settings.UseCache Then
                Return Library.CacheManagement.GetFromCache(cachekey)
            Else
                Return Library.Context.GetContextValue(cachekey)
            End If
        End Function

        Friend Function GetCacheKey(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem), Optional ByVal cachePrefix As String = "MARKERLIST", Optional ByVal maximumRows As Integer = Nothing, Optional ByVal startRowIndex As Integer = Nothing) As String
            Dim result As New StringBuilder
            result.AppendFormat("{0}.{1}", cachePrefix, String.Join("-", markerConfig.Processos))
            ' Only the first field with a non-zero Agrupamento is used for the key, and only when
            ' CarregarAgrupamento is set.
            Dim fieldOrdering As CampoListagem = markerConfig.Campos.Where(Function(c) c.Agrupamento <> 0).FirstOrDefault
            If markerConfig.CarregarAgrupamento AndAlso (fieldOrdering IsNot Nothing) Then

                result.AppendFormat(".GROUPED.{0}", fieldOrdering.Identificador)
                If Not String.IsNullOrWhiteSpace(fieldOrdering.ValoresAgrupamento) Then
                    result.AppendFormat(".{0}", fieldOrdering.ValoresAgrupamento)
                End If
            Else
                result.Append(".UNGROUPED")
            End If
            For i As Integer = 0 To (listFilters.Count - 1)
                ' Operador2 takes precedence over Operador1, so a filter on Status with Operador1
                ' A and Operador2 C adds ".Status.A-C".
                If Not String.IsNullOrWhiteSpace(listFilters(i).Operador2) Then
                    result.AppendFormat(".{0}.{1}-{2}", listFilters(i).NomeCampo, listFilters(i).Operador1, listFilters(i).Operador2)
                ElseIf Not String.IsNullOrWhiteSpace(listFilters(i).Operador1) Then
                    result.AppendFormat(".{0}.{1}", listFilters(i).NomeCampo, listFilters(i).Operador1)
                Else
                    result.AppendFormat(".{0}.{1}", listFilters(i).NomeCampo, listFilters(i).Operacao)
                End If
            Next
            If Not String.IsNullOrWhiteSpace(markerConfig.SortField) Then
                result.AppendFormat(".{0}.{1}", markerConfig.SortField, If(markerConfig.SortAscending, "ASC", "DESC"))
            End If
            ' Nothing for an Integer is zero, so a paging segment is added only for positive
            ' values: maximumRows 20 and startRowIndex 40 add ".MR.20.SRI.40".
            If maximumRows > Nothing Then
                result.AppendFormat(".MR.{0}", maximumRows)
            End If
            If startRowIndex > Nothing Then
                result.AppendFormat(".SRI.{0}", startRowIndex)
            End If
            Dim resultString As String = result.ToString
            ' Each pass turns a pair of spaces into one dash, so four spaces become "--", and
            ' three spaces become a dash followed by one space.
            While (resultString.Contains("  "))
                resultString = resultString.Replace("  ", "-")
            End While
            Return MarkerListTools.ClearStr(resultString)
        End Function
    End Module
End Namespace
