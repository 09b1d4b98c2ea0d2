' Reads and maintains published snapshots of a form's configuration, using the DBContext data
' mapper for storage and CacheManagement as a key-based cache in front of it. The "last published"
' lookups filter a form's rows by FormId, sort them on PublishDate and take the first row. They
' cache the resulting id or config unless the Alvitix.DisableLocalCache setting is true. Create
' and Update clear cache under the form's LASTPUBLISH key so the next lookup rereads the database.
' Delete removes the compiled assembly file before the row, because the file path is built from
' that row's FormId and Id.
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports System.IO

Public Class PublishedForm

  '******************************************************************************
  '
  ' The Interface defined in this class is the one needed by application
  ' to implement the rules, authorization and other business logic in applications
  ' classes
  '
  '******************************************************************************

  Public Shared Function GetLastPublishedConfigId(ByVal formId As Integer) As Integer
    ' One cached id per form, for example formId 12 gives "ALVITIX.CONFIG.LASTPUBLISH.12.ID".
    Dim cacheKey As String = $"ALVITIX.CONFIG.LASTPUBLISH.{formId}.ID"
    'Check if cache is set
    If CacheManagement.GetFromCache(cacheKey) IsNot Nothing Then
      ' A cache hit returns the stored id without querying the database.
      Return CType(CacheManagement.GetFromCache(cacheKey), Integer)
    Else
      ' Sorting on PublishDate with the flag False is what makes element 0 below the publication
      ' taken as the latest.
      Dim sort As List(Of ISortCriteria) = DrataVia.DataMapper.Sort.CreateSortList("PublishDate", False)
      Dim filter As FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FormId", IListFilter.CompareType.EqualTo, formId))
      Dim publishedForms As IEnumerable(Of Objects.PublishedForm) = DBContext.ListItems(Of Objects.PublishedForm)(sort, filter)
      If publishedForms Is Nothing OrElse Not publishedForms.Any Then
        ' Zero means the form has no publications; it is not cached, so every call for such a form
        ' queries the database again.
        Return 0
      Else
        ' The setting defaults to False when absent, so caching is on unless it is explicitly
        ' disabled.
        If Not Settings.GetSetting(Of Boolean)("Alvitix.DisableLocalCache", False) Then
          CacheManagement.SaveToCache(cacheKey, publishedForms(0).Id)
        End If
        Return publishedForms(0).Id
      End If
    End If
  End Function

  Public Shared Function GetLastPublishedConfig(ByVal formId As Integer) As Objects.PublishedForm.PublishedConfig
    Dim cacheKey As String = $"ALVITIX.CONFIG.LASTPUBLISH.{formId}"
    'Check if cache is set
    Dim item As Objects.PublishedForm.PublishedConfig = CacheManagement.GetFromCache(cacheKey)
    ' A cached config counts as present only when Fields is set. On a hit, the method returns a
    ' fresh PublishedConfig whose DataSources are re-typed through TypeConverter.GetTypedObj,
    ' while Fields and DataStructure are reused from the cached object.
    If item.Fields IsNot Nothing Then
      Dim _Info = New Objects.PublishedForm.PublishedConfig
      If item.DataSources IsNot Nothing Then
        _Info.DataSources = item.DataSources.Select(Function(f) TypeConverter.GetTypedObj(f)).ToList()
      End If
      _Info.Fields = item.Fields
      _Info.DataStructure = item.DataStructure
      Return _Info
    Else
      Dim sort As List(Of ISortCriteria) = DrataVia.DataMapper.Sort.CreateSortList("PublishDate", False)
      Dim filter As FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FormId", IListFilter.CompareType.EqualTo, formId))
      Dim publishedForms As IEnumerable(Of Objects.PublishedForm) = DBContext.ListItems(Of Objects.PublishedForm)(sort, filter)
      If publishedForms Is Nothing OrElse Not publishedForms.Any Then
        Return New Objects.PublishedForm.PublishedConfig
      Else
        ' The stored Configuration deserializes as a TempConfig, and each entry of TypedFields is
        ' converted to its typed object.
        Dim _Temp As Objects.PublishedForm.TempConfig = Tools.DeserializeInfo(Of Objects.PublishedForm.TempConfig)(publishedForms(0).Configuration)
        Dim _Info = New Objects.PublishedForm.PublishedConfig With {
          .DataSources = _Temp.DataSources,
          .DataStructure = _Temp.DataStructure,
          .Fields = _Temp.TypedFields.Select(Function(f) TypeConverter.GetTypedObj(f)).ToList()
        }
        ' DataSources are first copied as deserialized, then replaced by typed copies whenever the
        ' list exists.
        If _Temp.DataSources IsNot Nothing Then
          _Info.DataSources = _Temp.DataSources.Select(Function(f) TypeConverter.GetTypedObj(f)).ToList()
        End If
        If Not Settings.GetSetting(Of Boolean)("Alvitix.DisableLocalCache", False) Then
          ' Caching the typed config lets the next call take the cache branch above instead of
          ' deserializing again.
          CacheManagement.SaveToCache(cacheKey, _Info)
        End If
        Return _Info
      End If
    End If
  End Function

  Public Shared Function GetPublishedConfig(ByVal formId As Integer, ByVal publishId As Integer) As Objects.PublishedForm.PublishedConfig
    Dim cacheKey As String = $"ALVITIX.CONFIG.PUBLISHED.{formId}.{publishId}"
    Dim item As Objects.PublishedForm.PublishedConfig = CacheManagement.GetFromCache(cacheKey)
    ' Unlike GetLastPublishedConfig, a cached item is returned as is, without re-typing its
    ' DataSources.
    If item.Fields IsNot Nothing Then
      Return item

    Else
      Dim filter = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FormId", IListFilter.CompareType.EqualTo, formId))
      ' Both FormId and Id must match, so a publishId belonging to another form yields an empty
      ' config.
      filter.AndFilter.Add(DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Id", IListFilter.CompareType.EqualTo, publishId)))
      Dim publishedForms As IEnumerable(Of Objects.PublishedForm) = DBContext.ListItems(Of Objects.PublishedForm)(Nothing, filter)
      If publishedForms Is Nothing OrElse Not publishedForms.Any Then
        Return New Objects.PublishedForm.PublishedConfig
      Else
        ' Here the Configuration is deserialized directly as PublishedConfig, with no TempConfig
        ' step or type conversion. It is also cached regardless of Alvitix.DisableLocalCache.
        item = Tools.DeserializeInfo(Of Objects.PublishedForm.PublishedConfig)(publishedForms(0).Configuration)
        CacheManagement.SaveToCache(cacheKey, item)
        Return item
      End If
    End If
  End Function

  Public Shared Function GetInfo(ByVal id As Integer) As Objects.PublishedForm
    Return DBContext.GetItem(Of Objects.PublishedForm)(id)
  End Function

  Public Shared Sub Create(ByVal itemInfo As Objects.PublishedForm)
    DBContext.AddItem(Of Objects.PublishedForm)(itemInfo)
    ' After a new publication is added, the form's cached latest config is cleared so the new row
    ' is read on the next lookup.
    CacheManagement.ClearAllCache($"ALVITIX.CONFIG.LASTPUBLISH.{itemInfo.FormId}")
  End Sub

  Public Shared Sub Update(ByVal itemInfo As Objects.PublishedForm)
    DBContext.UpdateItem(Of Objects.PublishedForm)(itemInfo)
    CacheManagement.ClearAllCache($"ALVITIX.CONFIG.LASTPUBLISH.{itemInfo.FormId}")
  End Sub

  Public Shared Sub Delete(ByVal id As Integer)
    ' DeleteDLL must run first because it reads the row through GetInfo to build the assembly
    ' path. After DeleteItem that row would no longer exist.
    DeleteDLL(id)
    DBContext.DeleteItem(Of Objects.PublishedForm)(id)
  End Sub

  Public Shared Function List(ByVal formId As Integer) As IEnumerable(Of Objects.PublishedForm)
    Dim filter As FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FormId", IListFilter.CompareType.EqualTo, formId))
    ' The list is sorted on Id with the flag True, the opposite flag to the PublishDate sort used
    ' for the latest lookups.
    Return DBContext.ListItems(Of Objects.PublishedForm)(DrataVia.DataMapper.Sort.CreateSortList("Id", True), filter)
  End Function

  Shared Sub DeleteDLL(publishId As Integer)
    Dim pubForm As Objects.PublishedForm = GetInfo(publishId)
    If pubForm IsNot Nothing Then
      ' The assembly file name comes from the form id together with this publication's id.
      Dim filePath = Tools.GetAssemblyFullPath(Tools.GetClassName(pubForm.FormId, pubForm.Id))
      ' A blank path means no file is resolved, so nothing is deleted.
      If Not String.IsNullOrWhiteSpace(filePath) Then File.Delete(filePath)
    End If
  End Sub
  Shared Sub DeleteAllDLLs(formid As Integer)
    ' The assembly for publish id 0 is removed first, then the one for each stored publication of
    ' the form.
    Dim filePath = Tools.GetAssemblyFullPath(Tools.GetClassName(formid, 0))
    If Not String.IsNullOrWhiteSpace(filePath) Then File.Delete(filePath)
    Dim lst As IEnumerable(Of Objects.PublishedForm) = List(formid)
    For Each item In lst
      filePath = Tools.GetAssemblyFullPath(Tools.GetClassName(formid, item.Id))
      If Not String.IsNullOrWhiteSpace(filePath) Then File.Delete(filePath)
    Next
  End Sub

End Class
