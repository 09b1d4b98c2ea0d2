' Loads, caches, saves and deletes the analytics settings of a content item, kept as one XML
' element with one attribute per setting in the generic config store under type "ANALYTICS".
' GetInfo first checks the cache under key "ANALYTICS.CFG.{contentId}". On a miss it reads the
' stored XML, builds a settings object through GetConfig and ReadInfo with a default for each
' attribute, and caches it. Callers always receive a clone, so they cannot change the cached
' instance. SaveInfo and DeleteInfo write to the store and then evict the cache key, so the next
' GetInfo rebuilds from storage.
Imports System.IO
Imports System.Runtime.Serialization
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

Namespace Analytics
    Public Module Configuracao

        ''' <summary>
        ''' Returns a copy of the settings for contentId. When nothing is stored, the result is
        ''' built entirely from ReadInfo defaults instead of being Nothing.
        ''' </summary>
        Public Function GetInfo(ByVal contentId As Integer) As Objects.Analytics.Configuracao
            Dim configKey As String = String.Format("ANALYTICS.CFG.{0}", contentId)
            Dim configInfo As Objects.Analytics.Configuracao = CType(CacheManagement.GetFromCache(configKey), Objects.Analytics.Configuracao)
            If configInfo IsNot Nothing Then
                Return Clone(configInfo)
            Else
                ' configData stays Nothing when the store has no record, and GetConfig treats that
                ' as "use every default".
                Dim configData As String = Nothing
                Dim configMgr As Objects.LorvavexConfig = LorvavexConfig.GetInfo("ANALYTICS", contentId)
                If configMgr IsNot Nothing Then
                    configData = configMgr.ConfigData
                End If
                configInfo = GetConfig(configData)
                ' ContentId is taken from the argument and overrides any stored attribute value
                ' (default 0), so the cached object matches its key.
                configInfo.ContentId = contentId
                ' The original instance goes into the cache and only clones leave this method, so
                ' a caller's edits never reach the cached copy.
                CacheManagement.SaveToCache(configKey, configInfo)
                Return Clone(configInfo)
            End If
        End Function

        ''' <summary>
        ''' Permite a clonagem de objetos 
        ''' </summary>
        Public Function Clone(ByVal baseItem As Objects.Analytics.Configuracao) As Objects.Analytics.Configuracao
            Dim objCloned As Objects.Analytics.Configuracao

            ' Makes a deep copy by writing the object as DataContract XML to memory and reading it
            ' back as a new instance.
            Using objMemoryStream As New MemoryStream()
                Dim objSerializer As New DataContractSerializer(GetType(Objects.Analytics.Configuracao))
                objSerializer.WriteObject(objMemoryStream, baseItem)
                ' Rewinds the stream before reading; without this, ReadObject would start at the
                ' end of the written data.
                objMemoryStream.Position = 0
                objCloned = CType(objSerializer.ReadObject(objMemoryStream), Objects.Analytics.Configuracao)
            End Using

            Return objCloned
        End Function

        Public Sub DeleteInfo(ByVal contentId As Integer)
            Dim configKey As String = String.Format("ANALYTICS.CFG.{0}", contentId)
            ' The stored record is removed before the cache entry. Evicting last means a read that
            ' happens between the two steps cannot leave the deleted data cached.
            LorvavexConfig.DeleteInfo("ANALYTICS", contentId)
            CacheManagement.RemoveFromCache(configKey)
        End Sub

        ''' <summary>
        ''' Saving does not refresh the cache. It only evicts the entry, so the next GetInfo reloads
        ''' and re-parses what was just stored.
        ''' </summary>
        Public Sub SaveInfo(ByVal configInfo As Objects.Analytics.Configuracao)
            Dim configKey As String = String.Format("ANALYTICS.CFG.{0}", configInfo.ContentId)
            Dim item As New Objects.LorvavexConfig() With {
                .ConfigType = "ANALYTICS",
                .ConfigData = GetConfig(configInfo),
                .ConfigId = configInfo.ContentId
            }

            LorvavexConfig.SaveInfo(item)
            CacheManagement.RemoveFromCache(configKey)
        End Sub

#Region " Métodos Privados "

        ''' <summary>
        ''' Faz a desserialização das configurações
        ''' </summary>
        ''' <param name="configData">Configurações persistidas</param>
        ''' <returns>configuração do objeto</returns>
        Private Function GetConfig(ByVal configData As String) As Objects.Analytics.Configuracao
            ' document stays Nothing for null, empty or whitespace data, and ReadInfo then returns
            ' each default. Malformed non-empty XML makes XElement.Parse throw, and that exception
            ' is not caught here.
            Dim document As XElement = Nothing
            If Not String.IsNullOrWhiteSpace(configData) Then
                document = XElement.Parse(configData)
            End If

            Dim configInfo As Objects.Analytics.Configuracao = New Objects.Analytics.Configuracao() With {
                .ContentId = ReadInfo(document, "ContentId", 0),
                .MostraProcessos = ReadInfo(document, "MostraProcessos", True),
                .MostraGrupos = ReadInfo(document, "MostraGrupos", True),
                .MostraUsuarios = ReadInfo(document, "MostraUsuarios", True)
            }

            ' AcaoInicial is stored as its integer value. For example, AcaoInicial="2" is read as
            ' 2 and cast to TipoAcaoInicial, while a missing attribute gives 1. The cast does not
            ' check that the number is a defined member.
            Dim acaoInicialInt As Integer = ReadInfo(document, "AcaoInicial", 1)
            configInfo.AcaoInicial = CType(acaoInicialInt, Objects.Analytics.TipoAcaoInicial)

            configInfo.PermitirBuscaSimples = ReadInfo(document, "PermitirBuscaSimples", True)
            configInfo.PermitirBuscaAvancada = ReadInfo(document, "PermitirBuscaAvancada", False)
            configInfo.PermitirExportacao = ReadInfo(document, "PermitirExportacao", False)
            configInfo.PermitirExclusao = ReadInfo(document, "PermitirExclusao", True)
            configInfo.PermitirGestao = ReadInfo(document, "PermitirGestao", True)
            configInfo.PermitirGestaoAvancada = ReadInfo(document, "PermitirGestaoAvancada", True)
            configInfo.TamanhodaPagina = ReadInfo(document, "TamanhodaPagina", 0)
            Return configInfo
        End Function

        ''' <summary>
        ''' Faz a serialização das configurações
        ''' </summary>
        ''' <param name="configInfo">configurações do objeto</param>
        ''' <returns>string com objeto serializado</returns>
        Private Function GetConfig(ByVal configInfo As Objects.Analytics.Configuracao) As String
            ' These attribute names must match the names read in the other GetConfig overload. A
            ' renamed attribute would silently fall back to its default on load. Booleans are
            ' written as "true" or "false", which Convert.ChangeType reads back.
            Dim item As XElement = New XElement("ANALYTICS",
                New XAttribute("ContentId", configInfo.ContentId),
                New XAttribute("MostraProcessos", configInfo.MostraProcessos),
                New XAttribute("MostraGrupos", configInfo.MostraGrupos),
                New XAttribute("MostraUsuarios", configInfo.MostraUsuarios),
                New XAttribute("AcaoInicial", CType(configInfo.AcaoInicial, Integer)),
                New XAttribute("PermitirBuscaSimples", configInfo.PermitirBuscaSimples),
                New XAttribute("PermitirBuscaAvancada", configInfo.PermitirBuscaAvancada),
                New XAttribute("PermitirExportacao", configInfo.PermitirExportacao),
                New XAttribute("PermitirExclusao", configInfo.PermitirExclusao),
                New XAttribute("PermitirGestao", configInfo.PermitirGestao),
                New XAttribute("PermitirGestaoAvancada", configInfo.PermitirGestaoAvancada),
                New XAttribute("TamanhodaPagina", configInfo.TamanhodaPagina)
            )
            Return item.ToString()
        End Function

        ''' <summary>
        ''' Faz a leitura das informações armazenadas em XML
        ''' </summary>
        ''' <typeparam name="T">tipo de dados a ser retornado</typeparam>
        ''' <param name="item">elemento a ser pesquisado</param>
        ''' <param name="name">nome do atributo a ser lido</param>
        ''' <param name="defaultValue">valor padrão</param>
        ''' <returns>valor do atributo</returns>
        Private Function ReadInfo(Of T)(ByVal item As XElement, ByVal name As String, ByVal defaultValue As T) As T
            ' Every failure path ends in defaultValue: no element, a missing or blank attribute,
            ' or a conversion exception.
            Dim returnValue As T = defaultValue
            Try
                If item Is Nothing Then
                    Return defaultValue
                End If
                Dim subItem As XAttribute = item.Attribute(name)
                If subItem Is Nothing OrElse String.IsNullOrWhiteSpace(subItem.Value) Then
                    Return returnValue
                End If

                Dim targetType As Type = GetType(T)
                ' Convert.ChangeType cannot target Nullable(Of X) directly, so the underlying type
                ' is used instead. For example, with T = Integer?, "5" is converted to Integer 5.
                If targetType.IsGenericType AndAlso targetType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                    targetType = Nullable.GetUnderlyingType(targetType)
                End If

                ' Parsing uses the invariant culture, so results do not depend on the server
                ' locale. For example, "abc" for an Integer throws FormatException and yields the
                ' default.
                returnValue = Convert.ChangeType(subItem.Value, targetType, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                returnValue = defaultValue
            End Try

            Return returnValue
        End Function

#End Region

    End Module
End Namespace
