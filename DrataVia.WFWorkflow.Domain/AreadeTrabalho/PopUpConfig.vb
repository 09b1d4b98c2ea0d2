' Loads, saves, deletes and lists pop-up page settings, each stored as one LorvavexConfig row
' whose ConfigData holds one XML element with one attribute per setting. A read goes from the
' stored row through VerifyItemConfig to the parsing GetConfig overload, and the resulting
' ItemPageConfig is cached under a key built from the id or the alias with the same prefix.
' SaveInfo serializes with the other GetConfig overload, keeps aliases unique per type, keeps a
' default item, and evicts the id, alias and previous alias keys. Because ids and aliases share
' one key format, an alias of 7 and id 7 map to the same cache key.
Imports System.Xml.Linq
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Domain.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace AreadeTrabalho
''' <summary>
''' Pop-up display settings kept as LorvavexConfig rows of type LORVAVEX.POPUP. Reads are cached here per id
''' and per alias, and both cache entries are cleared on save and delete.
''' </summary>
Public module PopUpConfig

    ''' <summary>
    ''' Type key that scopes every row read or written here; LorvavexConfig filters on it, so rows
    ''' of other types are not seen.
    ''' </summary>
    Private Const ConfigTypeId As String = "LORVAVEX.POPUP"

    Function GetInfo(ByVal configId As Integer) As ItemPageConfig
        Dim configCached As ItemPageConfig = Nothing

        Dim cacheKey As String = String.Empty

        ' Id 0 builds no cache key, so that result is read from storage on every call and never
        ' cached.
        If configId <> 0 Then
            cacheKey = String.Format("LORVAVEX.POPUP.CFG.{0}", configId)
            configCached = CType(CacheManagement.GetFromCache(cacheKey), ItemPageConfig)
        End If

        If configCached IsNot Nothing Then
            Return configCached
        End If

        ' A missing row still yields a result: VerifyItemConfig supplies an empty row carrying the
        ' requested id, and GetConfig fills every setting with its default, so this method does
        ' not return Nothing.
        configCached = GetConfig(VerifyItemConfig(LorvavexConfig.GetInfo(ConfigTypeId, configId), configId, String.Empty), False)

        If Not String.IsNullOrWhiteSpace(cacheKey) Then
            CacheManagement.SaveToCache(cacheKey, configCached)
        End If

        Return configCached
    End Function

    Function GetInfobyAlias(ByVal configAlias As String) As ItemPageConfig
        Dim configCached As ItemPageConfig = Nothing
        Dim cacheKey As String = String.Empty

        ' A blank alias skips the cache the same way id 0 does in GetInfo.
        If Not String.IsNullOrWhiteSpace(configAlias) Then
            cacheKey = String.Format("LORVAVEX.POPUP.CFG.{0}", configAlias)
            configCached = CType(CacheManagement.GetFromCache(cacheKey), ItemPageConfig)
        End If

        If configCached IsNot Nothing Then
            Return configCached
        End If

        ' Id 0 is passed so VerifyItemConfig keeps the stored row's own id and only forces the
        ' alias.
        configCached = GetConfig(VerifyItemConfig(LorvavexConfig.GetbyAlias(ConfigTypeId, configAlias), 0, configAlias), False)

        If Not String.IsNullOrWhiteSpace(cacheKey) Then
            CacheManagement.SaveToCache(cacheKey, configCached)
        End If

        Return configCached
    End Function

    ''' <summary>
    ''' Returns the given row, or a new one when it is Nothing, with a non-zero id and a non-blank
    ''' alias written over it; zero and blank inputs leave the row's own values.
    ''' </summary>
    Private Function VerifyItemConfig(ByVal configObject As Objects.LorvavexConfig, ByVal configId As Integer, ByVal configAlias As String) As Objects.LorvavexConfig
        If configObject Is Nothing Then
            configObject = New Objects.LorvavexConfig()
        End If

        If configId <> 0 Then
            configObject.ConfigId = configId
        End If

        If Not String.IsNullOrWhiteSpace(configAlias) Then
            configObject.ConfigAlias = configAlias
        End If

        Return configObject
    End Function

    Sub DeleteInfo(ByVal configId As Integer, ByVal configAlias As String)
        If configId = 0 AndAlso String.IsNullOrWhiteSpace(configAlias) Then
            Exit Sub
        End If

        Dim configInfo As ItemPageConfig

        ' The id wins when both are given; the alias is used only when the id is 0.
        If configId <> 0 Then
            configInfo = GetInfo(configId)
        Else
            configInfo = GetInfobyAlias(configAlias)
        End If

        If configInfo Is Nothing Then
            Exit Sub
        End If

        ' Deletes by the id of the loaded config, so a lookup by alias still removes the row found
        ' under that alias.
        LorvavexConfig.DeleteInfo(ConfigTypeId, configInfo.ConfigId)

        ' Both keys are evicted because the config may have been cached under either one.
        CacheManagement.RemoveFromCache(String.Format("LORVAVEX.POPUP.CFG.{0}", configInfo.ConfigId))
        CacheManagement.RemoveFromCache(String.Format("LORVAVEX.POPUP.CFG.{0}", configInfo.ConfigAlias))

    End Sub

    Sub SaveInfo(ByVal configInfo As ItemPageConfig)
        ' The alias is the uniqueness key per type, so it must be present before the duplicate
        ' checks below.
        If String.IsNullOrWhiteSpace(configInfo.ConfigAlias) Then
            Throw New Exception("Item Alias is required!")
        End If

        Dim configExists = LorvavexConfig.GetbyAlias(ConfigTypeId, configInfo.ConfigAlias)

        ' New config: any existing row with this alias is a duplicate. Existing config: only a row
        ' with this alias and a different id is, so saving a config under its own alias passes.
        If configInfo.ConfigId = 0 Then
            If configExists IsNot Nothing Then
                Throw New ExistingAlias()
            End If

            ' The id is written into configInfo here, before it is serialized and before the cache
            ' keys below are built from it.
            configInfo.ConfigId = LorvavexConfig.GetNextId(ConfigTypeId)
        Else
            If configExists IsNot Nothing AndAlso configExists.ConfigId <> configInfo.ConfigId Then
                Throw New ExistingAlias()
            End If
        End If

        ' Read before this save, so the default found is the one stored before configInfo changes
        ' anything.
        Dim defaultConfigInfo As ItemPageConfig = GetDefaultItem()

        'if there is no default currently, make this one the default
        If (defaultConfigInfo Is Nothing) Then
            configInfo.IsDefault = True
        End If

        ' Read before saving, so the alias it was cached under before this save is still known.
        Dim previousConfig = LorvavexConfig.GetInfo(ConfigTypeId, configInfo.ConfigId)

        ' GetConfig(configInfo) runs after IsDefault may have been forced to True, so that flag is
        ' part of the stored XML; an AttachmentOrderField or SecoesItem of Nothing makes the
        ' XAttribute constructor throw here.
        Dim lorvavexConfigInfo As New Objects.LorvavexConfig() With {.ConfigType = ConfigTypeId, .ConfigData = GetConfig(configInfo), .ConfigAlias = configInfo.ConfigAlias, .ConfigId = configInfo.ConfigId}

        LorvavexConfig.SaveInfo(lorvavexConfigInfo)

        'Update current default (if there is one and it is not the same config we just saved
        If configInfo.IsDefault AndAlso defaultConfigInfo IsNot Nothing AndAlso defaultConfigInfo.ConfigId <> configInfo.ConfigId Then
            defaultConfigInfo.IsDefault = False
            SaveInfo(defaultConfigInfo)
        End If

        CacheManagement.RemoveFromCache(String.Format("LORVAVEX.POPUP.CFG.{0}", configInfo.ConfigId))
        CacheManagement.RemoveFromCache(String.Format("LORVAVEX.POPUP.CFG.{0}", configInfo.ConfigAlias))
        ' Covers a rename: if the row was cached under alias A and is now saved as B, the A key
        ' would otherwise keep returning the old settings.
        If previousConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(previousConfig.ConfigAlias) Then
            CacheManagement.RemoveFromCache(String.Format("LORVAVEX.POPUP.CFG.{0}", previousConfig.ConfigAlias))
        End If

    End Sub

    ''' <summary>
    ''' Returns the first item with IsDefault set in List order, or Nothing when none has it or the
    ''' list is Nothing.
    ''' </summary>
    Function GetDefaultItem() As ItemPageConfig
        Dim itemList = List()

        ' This check calls List again, a second full read from storage.
        If List() Is Nothing Then
            Return Nothing
        End If

        Return itemList.Where(Function(x) x.IsDefault).FirstOrDefault()

    End Function

    Function List() As IEnumerable(Of ItemPageConfig)
        Dim listConfig = LorvavexConfig.List(ConfigTypeId)
        Dim genericList As New List(Of ItemPageConfig)

        If listConfig Is Nothing Then
            Return Nothing
        End If

        For Each lorvavexItem In listConfig
            ' Each listed row is read again by id before parsing, one extra storage query per row;
            ' these items are built fresh and not taken from the cache.
            Dim itemConfig As ItemPageConfig = GetConfig(VerifyItemConfig(LorvavexConfig.GetInfo(ConfigTypeId, lorvavexItem.ConfigId), lorvavexItem.ConfigId, lorvavexItem.ConfigAlias), False)
            genericList.Add(itemConfig)
        Next

        Return genericList
    End Function

    ''' <summary>
    ''' A blank ConfigData leaves configData Nothing, so ReadInfo returns every default:
    ''' UtilizarTabs and AttachmentOrderAscending True, AttachmentOrderField DESCR, the other flags
    ''' False. Malformed XML makes XElement.Parse throw, and that is not caught here.
    ''' </summary>
    Private Function GetConfig(ByVal configObject As Objects.LorvavexConfig, ByVal IsCreation As Boolean) As ItemPageConfig
        Dim configData As XElement = Nothing

        If Not String.IsNullOrWhiteSpace(configObject.ConfigData) Then
            configData = XElement.Parse(configObject.ConfigData)
        End If

        Dim itemConfig As New ItemPageConfig() With {
            .UtilizarTabs = ReadInfo(configData, "UtilizarTabs", True),
            .ShowDataAttachments = ReadInfo(Of Boolean)(configData, "ShowDataAttachments", False),
            .IsDefault = ReadInfo(configData, "IsDefault", False),
            .SecoesItem = AjustaSecoesItem(ReadInfo(configData, "SecoesItem", String.Empty), IsCreation)
        }

        With itemConfig
            ' A Nothing alias becomes --.
            .ConfigAlias = If(configObject.ConfigAlias, "--")
            .ConfigId = configObject.ConfigId
            .AttachmentHistory = ReadInfo(Of Boolean)(configData, "AttachmentHistory", False)
            .IsolateAttachments = ReadInfo(Of Boolean)(configData, "IsolateAttachments", False)
            .AttachmentGroupByType = ReadInfo(Of Boolean)(configData, "AttachmentGroupByType", False)
            .AttachmentOrderField = ReadInfo(Of String)(configData, "AttachmentOrderField", "DESCR")
            .AttachmentOrderAscending = ReadInfo(Of Boolean)(configData, "AttachmentOrderAscending", True)
            .ShowStepSLA = ReadInfo(Of Boolean)(configData, "ShowStepSLA", False)
        End With

        Return itemConfig

    End Function

    ''' <summary>
    ''' Every caller in this module passes IsCreation False, so a blank value yields the full
    ''' section list.
    ''' </summary>
    Private Function AjustaSecoesItem(ByVal secoesOriginal As String, ByVal IsCreation As Boolean) As String
        If String.IsNullOrWhiteSpace(secoesOriginal) Then
            If IsCreation Then
                Return "HOME"
            Else
                Return "HOME;DETAILS;HISTORY;ATTACH;MSGS;GPS"
            End If
        End If

        ' Ensures HOME is in the list. Example: DETAILS;ATTACH becomes DETAILS;ATTACH;HOME, and
        ' DETAILS; becomes DETAILS;;HOME, which the Replace turns into DETAILS;HOME; HOME;DETAILS
        ' is returned unchanged.
        If secoesOriginal <> "HOME" AndAlso Not secoesOriginal.Contains("HOME;") AndAlso Not secoesOriginal.Contains(";HOME") Then
            Return String.Format("{0};HOME", secoesOriginal).Replace(";;", ";")
        Else
            Return secoesOriginal
        End If
    End Function

    Private Function GetConfig(ByVal configInfo As ItemPageConfig) As String
        Dim retValue As String

        ' XAttribute writes Booleans as true and false, which Convert.ChangeType reads back in
        ' ReadInfo, so a saved config round-trips through the parsing GetConfig.
        retValue = New XElement("AREADETRABALHO", New XAttribute("UtilizarTabs", configInfo.UtilizarTabs), New XAttribute("ShowDataAttachments", configInfo.ShowDataAttachments) _
                                    , New XAttribute("AttachmentHistory", configInfo.AttachmentHistory) _
                                    , New XAttribute("IsolateAttachments", configInfo.IsolateAttachments) _
                                    , New XAttribute("AttachmentGroupByType", configInfo.AttachmentGroupByType) _
                                    , New XAttribute("AttachmentOrderField", configInfo.AttachmentOrderField) _
                                    , New XAttribute("AttachmentOrderAscending", configInfo.AttachmentOrderAscending) _
                                    , New XAttribute("ShowStepSLA", configInfo.ShowStepSLA) _
                                    , New XAttribute("IsDefault", configInfo.IsDefault) _
                                    , New XAttribute("SecoesItem", configInfo.SecoesItem) _
                                    ).ToString()

        Return retValue
    End Function

    ''' <summary>
    ''' Returns defaultValue when the element is Nothing, the attribute is missing or blank, or the
    ''' conversion throws; for example, an UtilizarTabs value of abc yields the default True.
    ''' </summary>
    Private Function ReadInfo(Of T)(ByVal item As XElement, ByVal name As String, ByVal defaultValue As T) As T
        Dim returnValue As T

        returnValue = defaultValue

        Try
            If item Is Nothing Then
                Return defaultValue
            End If

            Dim attribute = item.Attribute(name)

            If attribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attribute.Value) Then
                Dim t1 As Type = GetType(T)
                ' Convert.ChangeType cannot target Nullable(Of X), so the value is converted to X
                ' and then cast to T.
                If t1.IsGenericType AndAlso t1.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                    t1 = System.Nullable.GetUnderlyingType(t1)
                End If
                ' Invariant culture keeps parsing independent of the server's locale.
                returnValue = CType(Convert.ChangeType(attribute.Value, t1, System.Globalization.CultureInfo.InvariantCulture), T)
            End If
        Catch ex As Exception
            returnValue = defaultValue
        End Try

        Return returnValue
    End Function

End Module
End Namespace
