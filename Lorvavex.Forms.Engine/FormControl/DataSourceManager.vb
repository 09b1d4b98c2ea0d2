' Runs configured form data sources and turns their DataSet results into single values or
' text/value item lists for controls. ExecuteDataSource builds a cache key from the form, the
' version, the source identifier and the current values of the source's field dependencies. It
' returns a cached DataSet when one exists, and otherwise has the source's provider run a cloned
' config and caches the outcome. GetDataSourceValue and GetDataSourceCollection share GetDataTable
' and GetColumnName to resolve a pipe-delimited path into a table and a column.
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports Lorvavex.Forms
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports Newtonsoft.Json

Namespace FormControl
   Public Module ControlTools
      ''' <summary>
      ''' Assigns baseValue to the property after converting it to the property's type, and a blank
      ''' value becomes Nothing. When there is no target object and required is False, it only
      ''' touches a static setter. Any failure during conversion or assignment falls back to setting
      ''' the property to Nothing.
      ''' </summary>
      Public Sub TrySetValue(pInfo As Reflection.PropertyInfo, baseObject As Object, baseValue As Object, required As Boolean)
         Try
            If pInfo IsNot Nothing Then
               If baseObject Is Nothing AndAlso Not required Then
                  If pInfo.GetSetMethod(True)?.IsStatic Then pInfo.SetValue(baseObject, Nothing)
               Else
                  If String.IsNullOrWhiteSpace(baseValue) Then
                     pInfo.SetValue(baseObject, Nothing, Nothing)
                  Else
                     ' Convert.ChangeType cannot target Nullable(Of T) directly, so the underlying
                     ' type is used instead. For example, "5" assigned to an Integer? property
                     ' converts to Integer 5.
                     If (pInfo.PropertyType.IsGenericType AndAlso pInfo.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))) Then
                        pInfo.SetValue(baseObject, Convert.ChangeType(baseValue, Nullable.GetUnderlyingType(pInfo.PropertyType)))
                     Else
                        pInfo.SetValue(baseObject, Convert.ChangeType(baseValue, pInfo.PropertyType))
                     End If
                  End If
               End If
            End If
         Catch ex As Exception
            pInfo.SetValue(baseObject, Nothing, Nothing)
         End Try
      End Sub

      ''' <summary>
      ''' Deep-copies the object through a JSON round trip with type names embedded, so derived
      ''' types come back as themselves. Only what Json.NET serializes survives the copy.
      ''' </summary>
      Public Function Clone(Of T)(baseObj As T) As T
         Dim serialized As String = JsonConvert.SerializeObject(baseObj, New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects})
         Return DirectCast(JsonConvert.DeserializeObject(serialized, New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}), T)
      End Function
   End Module

   Public Class DataSourceManager
      ''' <summary>
      ''' Used only when the cache-seconds setting is zero or less. Entries live as long as this
      ''' manager instance and have no expiry.
      ''' </summary>
      Dim dsCacheContainer As Dictionary(Of String, DataSet) = New Dictionary(Of String, DataSet)

      Public Function ExecuteDataSource(dsConfig As DataSourceConfig, formId As Integer, formVersion As Integer, baseObject As IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As DataSet
         WriteTraceInfo("SelbeRa.DataSourceManager", String.Format("ExecuteDataSource - START - [{0}]", dsConfig?.Identifier))
         If dsConfig Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.Critical, "DataSourceManager.ExecuteDataSource", String.Format("DSConfig NOT FOUND [{0}]", dsConfig?.Identifier), DrataVia.Monitoring.EventCodes.EventInReflectionService, Nothing)
            Return Nothing
         End If
         Dim cacheKey = GetCacheKey(dsConfig, formId, formVersion, baseObject, loadedTexts)
         ' A dependency flagged as required has no value, so the source is not run and nothing is
         ' cached.
         If cacheKey = "NOEXECUTE" Then Return Nothing
         Dim executionResults As DataSet = GetDSFromCache(cacheKey)
         If executionResults IsNot Nothing Then
            ' An empty cached DataSet records an earlier run that returned Nothing. It is reported
            ' as Nothing instead of running the source again.
            If executionResults.Tables.Count = 0 Then
               Return Nothing
            Else
               WriteTraceInfo("SelbeRa.DataSourceManager", String.Format("ExecuteDataSource - CACHEREAD - [{0}]", dsConfig.Identifier))
               Return executionResults
            End If
         Else
            ' The provider receives a clone, so any changes it makes to the config stay off the
            ' caller's instance.
            executionResults = FormsDataSources.GetProvider(dsConfig.Provider).RunDataSource(ControlTools.Clone(dsConfig), baseObject, loadedTexts, overridenFiles)
            If executionResults IsNot Nothing Then
               SaveDSToCache(cacheKey, executionResults)
            Else
               ' Storing an empty DataSet remembers the Nothing result, so later calls with the
               ' same key skip the provider.
               SaveDSToCache(cacheKey, New DataSet)
            End If
            WriteTraceInfo("SelbeRa.DataSourceManager", String.Format("ExecuteDataSource - END - [{0}]", dsConfig.Identifier))
            Return executionResults
         End If
      End Function

      ''' <summary>
      ''' Starts the key as FORMS.DSCACHE.{formId}.{formVersion}.{IDENTIFIER} and appends one
      ''' segment for each field dependency, in key order. A key ending in |TXT reads its value from
      ''' loadedTexts; any other key reads the matching property of baseObject. A missing or blank
      ''' value appends EMPTY, unless the dependency is flagged True, in which case NOEXECUTE is
      ''' returned. For example, form 12, version 3, source "cities" and dependency Country = "PT"
      ''' give FORMS.DSCACHE.12.3.CITIES.PT.
      ''' </summary>
      Private Function GetCacheKey(dsConfig As DataSourceConfig, formId As Integer, formVersion As Integer, baseObject As IFormsDataObject, loadedTexts As Dictionary(Of String, String)) As String
         Dim ckey As String = String.Format("FORMS.DSCACHE.{0}.{1}.{2}", formId, formVersion, dsConfig.Identifier.ToUpper)
         If dsConfig.FieldDependencies IsNot Nothing AndAlso dsConfig.FieldDependencies.Keys.Count > 0 Then
            For Each item In dsConfig.FieldDependencies.Keys
               If item.EndsWith("|TXT") Then
                  ' The Substring call strips the four-character |TXT suffix, so "Region|TXT"
                  ' looks up "Region".
                  If loadedTexts IsNot Nothing AndAlso loadedTexts.ContainsKey(item.Substring(0, item.Length - 4)) Then
                     ckey = String.Format("{0}.{1}", ckey, loadedTexts(item.Substring(0, item.Length - 4)))
                  Else
                     If dsConfig.FieldDependencies(item) = True Then
                        Return "NOEXECUTE"
                     Else
                        ckey = String.Format("{0}.EMPTY", ckey)
                     End If
                  End If
               Else
                  Dim bopi As System.Reflection.PropertyInfo = GetDataObjectProperty(baseObject, item)
                  If bopi IsNot Nothing Then
                     Dim dsvalue = bopi.GetValue(baseObject)
                     If dsvalue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dsvalue) Then
                        ckey = String.Format("{0}.{1}", ckey, dsvalue)
                     Else
                        If dsConfig.FieldDependencies(item) = True Then
                           Return "NOEXECUTE"
                        Else
                           ckey = String.Format("{0}.EMPTY", ckey)
                        End If
                     End If
                  Else
                     If dsConfig.FieldDependencies(item) = True Then
                        Return "NOEXECUTE"
                     Else
                        ' A property that does not exist on the object adds no segment when it is
                        ' optional. This differs from an empty value, which adds EMPTY.
                        Continue For
                     End If
                  End If
               End If
            Next
         End If
         Return ckey
      End Function

      ''' <summary>
      ''' Tries the exact property name first, which is case-sensitive. If that fails, it tries the
      ''' paired alternative in either direction (CodigoAutomatico/Id, ZUserId/CodigoUsuario),
      ''' matching the requested name case-insensitively after trimming. Returns Nothing when
      ''' neither property exists.
      ''' </summary>
      Public Function GetDataObjectProperty(baseObject As IFormsDataObject, propertyName As String) As Reflection.PropertyInfo
         Dim bopi As System.Reflection.PropertyInfo = baseObject.GetType.GetProperty(propertyName)
         If bopi IsNot Nothing Then
            Return bopi
         Else
            Select Case propertyName.ToLower.Trim
               Case "codigoautomatico"
                  bopi = baseObject.GetType.GetProperty("Id")
               Case "id"
                  bopi = baseObject.GetType.GetProperty("CodigoAutomatico")
               Case "zuserid"
                  bopi = baseObject.GetType.GetProperty("CodigoUsuario")
               Case "codigousuario"
                  bopi = baseObject.GetType.GetProperty("ZUserId")
            End Select
            Return bopi
         End If
      End Function

      Private Function GetDSFromCache(cachekey As String) As DataSet
         ' A positive FormDataSourceCacheSeconds setting selects the shared cache manager, while
         ' zero or the default selects the instance dictionary. Reads and writes each check this
         ' setting, so both must see the same value for cache hits to occur.
         If DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Forms.FormDataSourceCacheSeconds", 0) > 0 Then
            Dim cacheObj = DrataVia.Library.CacheManagement.GetFromCache(cachekey)
            If cacheObj Is Nothing Then Return Nothing
            Return cacheObj
         Else
            If dsCacheContainer.ContainsKey(cachekey) Then
               Return dsCacheContainer(cachekey)
            Else
               Return Nothing
            End If
         End If
      End Function

      Private Sub SaveDSToCache(cachekey As String, dsValue As DataSet)
         If DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Forms.FormDataSourceCacheSeconds", 0) > 0 Then
            ' The same setting value is passed as the cache duration.
            DrataVia.Library.CacheManagement.SaveToCache(cachekey, dsValue, DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Forms.FormDataSourceCacheSeconds", 0), Nothing)
         Else
            If dsCacheContainer.ContainsKey(cachekey) Then
               dsCacheContainer(cachekey) = dsValue
            Else
               dsCacheContainer.Add(cachekey, dsValue)
            End If
         End If
      End Sub

      Private Sub WriteTraceInfo(category As String, message As String)
         ' Writes to the request trace only when running inside an HTTP request; the restricted
         ' event is raised either way.
         If System.Web.HttpContext.Current IsNot Nothing Then System.Web.HttpContext.Current.Trace.Write(category, message)
         Events.Raise(EventTypes.Restricted, category, message, EventCodes.EventInReflectionService, Nothing)
      End Sub

      ''' <summary>
      ''' Returns the resolved column's value from the first row only, with DBNull turned into
      ''' Nothing. A missing table, an unmatched column or a table with no rows also gives Nothing.
      ''' </summary>
      Public Function GetDataSourceValue(valuePath As String, dataSourceResult As DataSet) As Object
         Dim cttTable As DataTable = GetDataTable(valuePath, dataSourceResult)
         If cttTable IsNot Nothing Then
            Dim colName = GetColumnName(valuePath, cttTable)
            If colName IsNot Nothing AndAlso cttTable.Rows.Count > 0 Then
               Dim valueToassign = cttTable.Rows(0)(colName)
               If IsDBNull(valueToassign) Then valueToassign = Nothing
               Return valueToassign
            End If
         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' When the result has a single table, that table is used whatever the path says. Otherwise
      ''' the text after the last "|", with %% removed, names the table, and "." means the first
      ''' table. A bracketed name is first combined with the pipe-enclosed part of the path. If no
      ''' table name matches, ignoring case, the first table is used.
      ''' </summary>
      Private Function GetDataTable(valuepath As String, execResult As DataSet) As DataTable
         Dim cttTable As DataTable = Nothing
         If execResult.Tables.Count = 1 Then
            cttTable = execResult.Tables(0)
         Else
            Dim xpath As String = DrataVia.Library.Text.GetEnclosedContent(valuepath, "|", "|", 0, False)
            valuepath = valuepath.Substring(valuepath.LastIndexOf("|") + 1).Replace("%%", String.Empty)
            If valuepath.Equals(".") Then
               cttTable = execResult.Tables(0)
            Else
               If valuepath.StartsWith("[") Then valuepath = String.Format("{0}{1}{2}", xpath, "|", DrataVia.Library.Text.GetEnclosedContent(valuepath, "[", "]", 0, False))
               cttTable = (From ds In execResult.Tables Where CType(ds, DataTable).TableName.Equals(valuepath, StringComparison.OrdinalIgnoreCase) Select CType(ds, DataTable)).FirstOrDefault
               If cttTable Is Nothing Then cttTable = execResult.Tables(0)
            End If
         End If
         Return cttTable
      End Function

      ''' <summary>
      ''' Works on the text after the last "|" with %% removed, and "." picks the first column. When
      ''' the text contains "]", the column name starts two characters after it, so "[Cities]/Name"
      ''' yields "Name", while a bare "[Name]" just loses its brackets. After "/item/", only the
      ''' rest is kept, so "Rows/Item/Code" yields "Code".
      ''' </summary>
      Private Function GetColumnName(valuepath As String, cttTable As DataTable) As String
         Dim xpath As String = DrataVia.Library.Text.GetEnclosedContent(valuepath, "|", "|", 0, False)
         valuepath = valuepath.Substring(valuepath.LastIndexOf("|") + 1).Replace("%%", String.Empty)
         If valuepath.Equals(".") Then
            Return cttTable.Columns(0).ColumnName
         Else
            If valuepath.Contains("]") Then
               If valuepath.Length > valuepath.LastIndexOf("]") + 2 Then
                  valuepath = valuepath.Substring(valuepath.LastIndexOf("]") + 2)
               Else
                  valuepath = valuepath.Replace("[", String.Empty).Replace("]", String.Empty)
               End If
            ElseIf valuepath.ToLower.Contains("/item/") Then
               valuepath = valuepath.Substring(valuepath.ToLower.IndexOf("/item/") + 6)
            End If
            Dim columnInfo As DataColumn = (From cc In cttTable.Columns Where CType(cc, DataColumn).ColumnName.Equals(valuepath, StringComparison.OrdinalIgnoreCase) Select CType(cc, DataColumn)).FirstOrDefault
            ' If the whole name does not match a column, only the last slash segment is tried, so
            ' "a/b/Name" falls back to "Name".
            If columnInfo Is Nothing AndAlso valuepath.Contains("/") Then
               valuepath = valuepath.Substring(valuepath.LastIndexOf("/") + 1)
               columnInfo = (From cc In cttTable.Columns Where CType(cc, DataColumn).ColumnName.Equals(valuepath, StringComparison.OrdinalIgnoreCase) Select CType(cc, DataColumn)).FirstOrDefault
            End If
            If columnInfo IsNot Nothing Then
               Return columnInfo.ColumnName
            Else
               Return Nothing
            End If
         End If
      End Function

      ''' <summary>
      ''' Builds items from every row of the table resolved by valuePath; the text column is looked
      ''' up in that same table. DBNull cells become empty strings. When distinctText or
      ''' distinctValue is set, a row whose text or value already appears (ignoring case) is
      ''' skipped. Order counts only the kept rows, starting from 1, so it stays consecutive.
      ''' Returns an empty list when either column is not found, and Nothing when dsReturn is
      ''' Nothing or an exception is caught.
      ''' </summary>
      Public Function GetDataSourceCollection(dsReturn As DataSet, textPath As String, valuePath As String, distinctText As Boolean, distinctValue As Boolean) As IEnumerable(Of ControlConfig.CollectionItem)
         Try
            WriteTraceInfo("SelbeRa.DataSourceManager", String.Format("GetDataSourceCollection - START [{0}/{1}]", textPath, valuePath))
            If dsReturn Is Nothing Then Return Nothing
            Dim result As List(Of ControlConfig.CollectionItem) = New List(Of ControlConfig.CollectionItem)
            Dim cttTable As DataTable = GetDataTable(valuePath, dsReturn)
            If cttTable IsNot Nothing Then
               Dim colValue As String = GetColumnName(valuePath, cttTable)
               Dim colText As String = GetColumnName(textPath, cttTable)
               If Not String.IsNullOrWhiteSpace(colValue) AndAlso Not String.IsNullOrWhiteSpace(colText) Then
                  Dim order As Integer = 1
                  For Each item As Object In cttTable.Rows
                     Dim itext As String = String.Empty
                     Dim ivalue As String = String.Empty
                     Dim valueToassign As Object = CType(item, DataRow)(colValue)
                     ' CType converts non-string cells, such as numbers, to their string form.
                     ivalue = If(IsDBNull(valueToassign), String.Empty, CType(valueToassign, String))
                     valueToassign = CType(item, DataRow)(colText)
                     itext = If(IsDBNull(valueToassign), String.Empty, CType(valueToassign, String))
                     If (Not (distinctText)) OrElse Not result.Where(Function(x) x.ItemText.Equals(itext, StringComparison.OrdinalIgnoreCase)).Any Then
                        If (Not (distinctValue)) OrElse Not result.Where(Function(x) x.ItemValue.Equals(ivalue, StringComparison.OrdinalIgnoreCase)).Any Then
                           result.Add(New ControlConfig.CollectionItem With {.ItemText = itext, .ItemValue = ivalue, .Order = order})
                           order = order + 1
                        End If
                     End If
                  Next
               End If
            End If
            Return result
         Catch ex As Exception
            Events.Raise(EventTypes.Critical, "FormControlBase.DataSourceManager", ex.ToString, EventCodes.EventInReflectionService, Nothing)
            Return Nothing
         Finally
            ' Runs on every exit, including the early Nothing return and the error path, so each
            ' START trace has a matching END.
            WriteTraceInfo("SelbeRa.DataSourceManager", String.Format("GetDataSourceCollection - END [{0}/{1}]", textPath, valuePath))
         End Try
      End Function

   End Class
End Namespace
