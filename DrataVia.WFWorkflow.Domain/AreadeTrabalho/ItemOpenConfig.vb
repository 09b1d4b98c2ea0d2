' Loads, saves and deletes a per-content item-opening configuration, kept as XML in a generic
' configuration store with a cache in front of reads. GetInfo first checks the cache under a key
' built from the config id. On a miss it reads the stored record, parses its XML into the settings
' object and caches the result. SaveInfo serializes the object, and both SaveInfo and DeleteInfo
' evict the same cache key, so the next GetInfo reloads from the store. The XML is one
' ABERTURAITEM element with one attribute per setting, and ReadInfo converts each attribute back
' or falls back to a default.
Imports System.Xml.Linq
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Namespace AreadeTrabalho
 Public Module ItemOpenConfig

  ''' <summary>
  ''' When no record exists, configData stays Nothing and an object holding only defaults is built
  ''' and cached. That object remains cached until SaveInfo or DeleteInfo evicts it.
  ''' </summary>
  Public Function GetInfo(configId As Integer) As Objects.AreadeTrabalho.ItemOpenConfig
   Dim cacheKey As String
   ' DeleteInfo and SaveInfo rebuild this exact key format, so all three must stay in step.
   cacheKey = String.Format("LORVAVEX.OPEN.CFG.{0}", configId)
   Dim cachedInfo As Objects.AreadeTrabalho.ItemOpenConfig
   cachedInfo = CType(DrataVia.Library.CacheManagement.GetFromCache(cacheKey), Objects.AreadeTrabalho.ItemOpenConfig)

   If cachedInfo IsNot Nothing Then
    Return cachedInfo
   End If

   ' "LORVAVEX.OPEN" is the config type used by every read, save and delete in this module.
   Dim rtnInfo As Objects.LorvavexConfig = LorvavexConfig.GetInfo("LORVAVEX.OPEN", configId)
   Dim configData As String = Nothing

   If rtnInfo IsNot Nothing Then
    configData = rtnInfo.ConfigData
   End If

   cachedInfo = GetConfig(configData, configId)
   DrataVia.Library.CacheManagement.SaveToCache(cacheKey, cachedInfo)
   Return cachedInfo
  End Function

  Public Sub DeleteInfo(configId As Integer)
   LorvavexConfig.DeleteInfo("LORVAVEX.OPEN", configId)
   DrataVia.Library.CacheManagement.RemoveFromCache(String.Format("LORVAVEX.OPEN.CFG.{0}", configId))
  End Sub

  Public Sub SaveInfo(ByVal configInfo As Objects.AreadeTrabalho.ItemOpenConfig)
   ' ConfigId is taken from ContentId, so a later GetInfo with that id reads this record back.
   Dim info As New Objects.LorvavexConfig With {
        .ConfigType = "LORVAVEX.OPEN",
       .ConfigData = GetConfig(configInfo),
       .ConfigAlias = String.Empty,
       .ConfigId = configInfo.ContentId}
   LorvavexConfig.SaveInfo(info)
   DrataVia.Library.CacheManagement.RemoveFromCache(String.Format("LORVAVEX.OPEN.CFG.{0}", configInfo.ContentId))
  End Sub

#Region " Privte Methods "
  ''' <summary>
  ''' Transforma uma string XML em propriedades de classe
  ''' </summary>
  Private Function GetConfig(configData As String, contentId As Integer) As Objects.AreadeTrabalho.ItemOpenConfig
   ' Null or blank data leaves conf as Nothing, so every ReadInfo call returns its default.
   ' Malformed XML makes Parse throw here, outside ReadInfo's Try.
   Dim conf As XElement = Nothing
   If Not String.IsNullOrWhiteSpace(configData) Then
    conf = XElement.Parse(configData)
   End If

   ' These attribute names must match the ones written by the serializing GetConfig overload.
   Dim rtnConfig As New Objects.AreadeTrabalho.ItemOpenConfig With {
   .ContentId = contentId,
   .IncluirEscondidos = ReadInfo(Of Boolean)(conf, "IncluirEscondidos", False),
   .MostrarDescricao = ReadInfo(Of Boolean)(conf, "MostrarDescricao", False),
   .Processos = ReadInfo(Of String)(conf, "Processos", String.Empty),
   .AreaId = ReadInfo(Of Integer)(conf, "AreaId", 0),
   .PopUpConfigId = ReadInfo(Of Integer)(conf, "PopUpConfigId", 0),
   .Titulo = ReadInfo(Of String)(conf, "Titulo", String.Empty),
   .HighlightMode = ReadInfo(Of Boolean)(conf, "HighlightMode", False)
  }
   Return rtnConfig
  End Function

  ''' <summary>
  ''' Transforma o objeto de configuração em XML
  ''' </summary>
  Private Function GetConfig(configInfo As Objects.AreadeTrabalho.ItemOpenConfig) As String
   ' XAttribute writes Booleans as "true"/"false" and integers as digits, which Convert.ChangeType
   ' reads back with the invariant culture.
   Dim rtnConfig = New XElement("ABERTURAITEM",
                  New XAttribute("IncluirEscondidos", configInfo.IncluirEscondidos),
                  New XAttribute("MostrarDescricao", configInfo.MostrarDescricao),
                  New XAttribute("Processos", configInfo.Processos),
                  New XAttribute("AreaId", configInfo.AreaId),
                  New XAttribute("PopUpConfigId", configInfo.PopUpConfigId),
                  New XAttribute("HighlightMode", configInfo.HighlightMode),
                  New XAttribute("Titulo", configInfo.Titulo))

   Return rtnConfig.ToString
  End Function

  ''' <summary>
  ''' Função que lê a informação de um determinado ELEMENTO
  ''' </summary>
  ''' <param name="item">Elemento XML onde serão buscados os atributos</param>
  ''' <param name="name">Nome do atributo</param>
  ''' <param name="defaultValue">Valor default a ser usado</param>
  ''' <returns>Valor interpretado ou default</returns>
  Private Function ReadInfo(Of T)(item As XElement, name As String, defaultValue As T) As T
   Dim rtnValue As T = defaultValue
   Try
    If item Is Nothing Then Return defaultValue
    Dim info As XAttribute = item.Attribute(name)
    ' A missing attribute, or one whose value is empty or whitespace, keeps the default.
    If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.Value) Then
     Dim conversionType = GetType(T)
     ' Convert.ChangeType cannot target Nullable(Of X), so X is used instead. For example, T =
     ' Integer? with "5" converts to Integer 5, which DirectCast then accepts as Integer?.
     If conversionType.IsGenericType AndAlso conversionType.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
      conversionType = Nullable.GetUnderlyingType(conversionType)
     End If
     ' Example: "42" for Integer gives 42, while "abc" throws FormatException, which the Catch
     ' turns into the default.
     rtnValue = DirectCast(Convert.ChangeType(info.Value, conversionType, System.Globalization.CultureInfo.InvariantCulture), T)
    End If
   Catch ex As Exception
    rtnValue = defaultValue
   End Try
   Return rtnValue
  End Function

#End Region

 End Module
End Namespace
