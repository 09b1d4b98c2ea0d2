' Provides the marker lookups used by workflow listings, passing most requests on to Collection or
' MarkerListTools. ListItems and ListGrouped set the configuration's grouping flag before handing
' it over, so the same Configuracao can serve both paged and grouped results.
' GetDistinctItemValues queries the database itself: it resolves a database field name from the
' identifier and the main marker, then fills a value-to-text dictionary from a stored procedure.
' That dictionary is read from and saved to a cache only when UpdateCheck reports no online
' update.
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Namespace Markers
    Public Module List

        Public Function ListGPS(itemWorkflowId As Integer, processId As Integer, markerName As String, subprocessId As Integer) As IEnumerable(Of Interfaces.IWMarker)
            Return Collection.ListGPSMarkerValues(markerName, itemWorkflowId, processId, subprocessId)
        End Function

        Public Function ListPossibleValues(processIds As IEnumerable(Of Integer), markerName As String) As IEnumerable(Of String)

            ' Names are matched after trimming and ignoring case. A null markerName, or a marker
            ' whose Nome is null, throws here. The values come back sorted with duplicates
            ' removed.
            Return Marker.List(processIds).Where(Function(m) m.Nome.Trim.Equals(markerName.Trim, StringComparison.InvariantCultureIgnoreCase)).Select(Function(m) m.Valor).OrderBy(Function(Valor) Valor).Distinct

        End Function

        Public Function GetFormattedValue(markerValue As String, markerFormat As MarkerList.TipoFormato) As String
            Return MarkerListTools.GetFormattedValue(markerValue, markerFormat)
        End Function

        Friend Function ListLastMakerValues(ByVal markerName As String, Optional markerValue As String = Nothing, Optional itemIds As IEnumerable(Of Integer) = Nothing, Optional processIDs As IEnumerable(Of Integer) = Nothing, Optional addFinished As Boolean = False) As IEnumerable(Of Interfaces.IWMarkerResult)
            Return Collection.ListLastValues(markerName, markerValue, itemIds, processIDs, addFinished)
        End Function

        Public Function Count(ByVal markerConfig As MarkerList.Configuracao, ByVal filtros As IEnumerable(Of MarkerList.FiltroListagem)) As Integer
            Return Collection.Count(markerConfig, filtros)
        End Function

        Public Function ListItems(ByVal markerConfig As MarkerList.Configuracao, ByVal filtros As IEnumerable(Of MarkerList.FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(Of Listagem.MarkerItem)
            ' The flag is cleared before delegating so that Collection.List returns flat, paged
            ' rows rather than loading groupings.
            markerConfig.CarregarAgrupamento = False
            Return Collection.List(markerConfig, filtros, maximumRows, startRowIndex)
        End Function


        Public Function ListGrouped(ByVal markerConfig As MarkerList.Configuracao, ByVal filtros As IEnumerable(Of MarkerList.FiltroListagem)) As IEnumerable(Of Listagem.GroupedMarkers)

            ' The flag is set so that Collection.ListGrouped receives a configuration that loads
            ' groupings.
            markerConfig.CarregarAgrupamento = True
            Return Collection.ListGrouped(markerConfig, filtros)

        End Function


        Public Sub UpdateFieldConfiguration(ByRef markerConfig As MarkerList.Configuracao)

            ' The main marker name is resolved once and reused for every field. With no Campos,
            ' the loop does nothing.
            Dim mainMarkerName = MarkerListTools.GetMainMarkerName(markerConfig)

            For Each campo In markerConfig.Campos
                campo.MarkerName = MarkerListTools.GetMarkerName(campo.Identificador)
                campo.IsDynamic = MarkerListTools.IsDynamicField(campo.Identificador, mainMarkerName)
                campo.FieldName = MarkerListTools.GetFieldName(campo.Identificador, mainMarkerName)
            Next

        End Sub

        Public Function GetDistinctListValues(markerConfig As MarkerList.Configuracao, identificador As String, ByRef hasMultipleValues As Boolean) As IEnumerable(Of String)
            Return Collection.GetDistinctListValues(markerConfig, identificador)
        End Function

        Public Function GetDistinctItemValues(markerConfig As MarkerList.Configuracao, identificador As String) As Dictionary(Of String, String)

            Dim mainMarker = MarkerListTools.GetMainMarker(markerConfig)
            Dim fieldName As String = MarkerListTools.GetDBFieldName(identificador, mainMarker.MarkerName)
            ' These two identifiers replace whatever name GetDBFieldName returned with fixed
            ' column names.
            If identificador = "ITEM:ETAPA" Then fieldName = "ITEMSTEPS"

            If identificador = "ITEM:ATTACHED" Then fieldName = "ITEMATTACHED"

            ' If no field name can be resolved, an empty dictionary is returned, and neither the
            ' database nor the cache is touched.
            If String.IsNullOrWhiteSpace(fieldName) Then
                Return New Dictionary(Of String, String)
            End If

            ' The cache key is per content and identifier, e.g. ContentId 12 and "ITEM:ETAPA" give
            ' "Lorvavex.Marker.12.ITEM:ETAPA".
            Dim cacheName As String = String.Format("Lorvavex.Marker.{0}.{1}", markerConfig.ContentId, identificador)
            Dim updateCheck As New UpdateCheck(markerConfig)
            Dim values As Dictionary(Of String, String) = Nothing

            ' A pending online update bypasses the cache, so fresh values are always read from the
            ' database in that case.
            If Not updateCheck.HasOnlineUpdate Then
                values = CacheManagement.GetFromCache(cacheName)

                If Not values Is Nothing Then
                    Return values
                End If
            End If

            Dim scope As String = "ACTIVE"

            ' The scope widens to "ALL" only when finished items are requested; otherwise only
            ' active ones are read.
            If markerConfig.IncludeFinished Then
                scope = "ALL"
            End If

            Dim dac As New DACommand With {
                .CommandText = "wpr_GetDistinctMarkerValues",
                .CommandType = CommandType.StoredProcedure
            }

            ' Process ids are sent as one comma-separated string, for example {3, 7} becomes
            ' "3,7".
            dac.Parameters.Add(New DAParameter("@PROCESSIDS", String.Join(",", markerConfig.Processos), DATypes.String))
            dac.Parameters.Add(New DAParameter("@MARKERNAME", mainMarker.MarkerName, DATypes.String))
            dac.Parameters.Add(New DAParameter("@FIELDNAME", fieldName.ToUpper, DATypes.String))
            dac.Parameters.Add(New DAParameter("@SCOPE", scope, DATypes.String))

            Dim dt As DataTable = DAContext.ExecuteDataTable("WFWorkflow", dac, "")
            values = New Dictionary(Of String, String)

            For Each dr As DataRow In dt.Rows
                ' Rows with a null or blank FIELDVALUE are skipped. A blank FIELDTEXT falls back
                ' to the value, so FIELDVALUE "A" with a null FIELDTEXT gives the entry "A" to
                ' "A". A repeated FIELDVALUE makes Dictionary.Add throw.
                If Not dr.IsNull("FIELDVALUE") AndAlso Not String.IsNullOrWhiteSpace(dr("FIELDVALUE")) Then
                    If dr.IsNull("FIELDTEXT") OrElse String.IsNullOrWhiteSpace(dr("FIELDTEXT")) Then
                        values.Add(dr("FIELDVALUE"), dr("FIELDVALUE"))
                    Else
                        values.Add(dr("FIELDVALUE"), dr("FIELDTEXT"))
                    End If
                End If
            Next

            ' The result is cached only under the same condition that allowed the cache read, so
            ' values fetched during an online update are not stored.
            If Not updateCheck.HasOnlineUpdate() Then
                CacheManagement.SaveToCache(cacheName, values)
            End If

            Return values

        End Function


    End Module
End Namespace
