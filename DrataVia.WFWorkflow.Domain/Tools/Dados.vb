' Shared workflow helpers that read time spans from settings, list the attachment fields of a
' process, resolve dynamic "%%" placeholders in text, read values out of XML, build item folder
' paths, expand access lists into users, and call stored procedures. GetValueList produces
' label-to-placeholder pairs such as "%%[key]path%%". TrataCamposDinamicos later finds those
' placeholders and passes each one to GetItemValue, which reads the attachment value;
' ExecuteProcedure runs each parameter value through the same substitution. Placeholders still
' left after the attachment lookups are resolved through the library context, so
' TrataCamposDinamicos first stores the item parameters and the current user there. User display
' names are cached in a module-wide dictionary that all callers share for the life of the process.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.Security
Imports System.Xml
Imports System.Xml.XPath
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataAccess.Controls.DATypes
Imports DrataVia.DataAccess
Imports Microsoft.VisualBasic
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Text
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace Tools
Public Module Dados
    ''' <summary>
    ''' Maps user id to display name for GetUserName. Entries are never removed or refreshed, and
    ''' fallback names for unknown ids are cached too.
    ''' </summary>
    Private UserDictionary As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Drops every character outside ASCII letters and digits, the accented ranges à-ü and À-Ü,
    ''' hyphen, slash, space, underscore and dot. For example "Relatório #1 (final)" becomes
    ''' "Relatório 1 final".
    ''' </summary>
    Public Function ClearNameValues(ByVal nameText As String) As String
        Return Regex.Replace(nameText, "[^A-Za-z0-9à-üÀ-Ü\-\/ _.]", String.Empty)
    End Function

    ''' <summary>
    ''' Returns Nothing when the setting is blank or unparseable. The caller's default only applies
    ''' when the setting itself is absent, because the default text goes through the same parsing.
    ''' </summary>
    Public Function GetTimespanFromConfig(ByVal configTag As String, ByVal defaultValue As String) As TimeSpan?
        Dim timeText As String = Settings.GetSetting(Of String)(configTag, defaultValue)

        If String.IsNullOrWhiteSpace(timeText) Then Return Nothing

        ' A bare number is read as minutes, so "90" gives a span of 1 hour 30 minutes.
        If IsNumeric(timeText) Then
            Return New TimeSpan(0, CInt(timeText), 0)
        ElseIf timeText.Contains(":") Then
            ' "h:m" or "h:m:s" form: "01:30" gives 1h30m, and any part that is not numeric counts
            ' as 0.
            Dim timeParts() As String = timeText.Split(":"c)
            Dim hrs As Integer = 0
            Dim min As Integer = 0
            Dim sig As Integer = 0

            If IsNumeric(timeParts(0)) Then hrs = CInt(timeParts(0))
            If IsNumeric(timeParts(1)) Then min = CInt(timeParts(1))
            ' The seconds part is optional and is only read when a third element exists.
            If UBound(timeParts) > 1 AndAlso IsNumeric(timeParts(2)) Then sig = CInt(timeParts(2))

            Return New TimeSpan(hrs, min, sig)
        Else
            ' After the warning, control falls through to the final Return Nothing.
            Events.Raise(EventTypes.Warning, $"{configTag} value", $"Invalid value [{timeText}]. Using default values.", EventCodes.Workflow, Nothing)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same parsing as the overload above, but a missing setting defaults to empty text and so
    ''' yields Nothing.
    ''' </summary>
    Public Function GetTimespanFromConfig(ByVal configTag As String) As TimeSpan?
        Dim timeText As String = Settings.GetSetting(Of String)(configTag, String.Empty)

        If String.IsNullOrWhiteSpace(timeText) Then Return Nothing

        If IsNumeric(timeText) Then
            Return New TimeSpan(0, CInt(timeText), 0)
        ElseIf timeText.Contains(":") Then
            Dim timeParts() As String = timeText.Split(":"c)
            Dim hrs As Integer = 0
            Dim min As Integer = 0
            Dim sig As Integer = 0

            If IsNumeric(timeParts(0)) Then hrs = CInt(timeParts(0))
            If IsNumeric(timeParts(1)) Then min = CInt(timeParts(1))
            If UBound(timeParts) > 1 AndAlso IsNumeric(timeParts(2)) Then sig = CInt(timeParts(2))

            Return New TimeSpan(hrs, min, sig)
        Else
            Events.Raise(EventTypes.Warning, $"{configTag} value", $"Invalid value [{timeText}]. Using default values.", EventCodes.Workflow, Nothing)
        End If

        Return Nothing
    End Function

    Public Function GetDownloadExpireDate() As Date
        ' The default "01:00:00" makes links expire one hour from now when the setting is absent.
        Dim timeDef As TimeSpan = GetTimespanFromConfig("Lorvavex.DownloadHandler.Expiration", "01:00:00").Value
        ' A configured zero span is reported as Date.MinValue rather than as the current time.
        If timeDef.TotalMinutes = 0 Then
            Return Date.MinValue
        Else
            Return Now.Add(timeDef)
        End If
    End Function

    ''' <summary>
    ''' Builds a map from attachment alias to attachment name for all activities of a process.
    ''' Attachments with no alias are keyed by their activity id instead.
    ''' </summary>
    Public Function ListAttachmentsWithValue(ByVal processoId As Integer) As Dictionary(Of String, String)
        ' Lista os anexos do processo e suas etapas
        Dim ListAtividade As IEnumerable(Of Objects.Atividade) = Atividade.List(processoId, "", "", Nothing)
        Dim retVal As New Dictionary(Of String, String)
        If Not ListAtividade.Any() Then Return retVal

        ' Varre todas as atividade que possuem anexos
        For Each Etapa As Objects.Atividade In (From a In ListAtividade Where a.Anexos IsNot Nothing AndAlso a.Anexos.Count > 0 Select a Order By a.Nome).ToArray
            ' Activities come ordered by name, so when two attachments share an alias, the one in
            ' the alphabetically first activity is kept.
            For Iterator As Integer = 0 To Etapa.Anexos.Count - 1 ' Para cada anexo da etapa
                ' With no alias, the activity id is the key, e.g. activity 12 gives key "12".
                If String.IsNullOrWhiteSpace(Etapa.Anexos(Iterator).AliasAnexo) Then
                    retVal.Add(CStr(Etapa.Id), Etapa.Anexos.ElementAt(Iterator).Nome)
                ElseIf Not retVal.ContainsKey(Etapa.Anexos(Iterator).AliasAnexo) Then
                    retVal.Add(Etapa.Anexos(Iterator).AliasAnexo, Etapa.Anexos.ElementAt(Iterator).Nome)
                End If
            Next
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Returns display labels mapped to "%%[key]path%%" placeholders, sorted by label; GetItemValue
    ''' and TrataCamposDinamicos later resolve those placeholders. Activities with no attachments
    ''' are ignored.
    ''' </summary>
    Public Function GetValueList(ByVal ProcessoId As Integer) As Dictionary(Of String, String)
        Dim ListAtividade As IEnumerable(Of Objects.Atividade) = Atividade.List(ProcessoId, "", "", Nothing)
        If Not ListAtividade.Any() Then Return New Dictionary(Of String, String)
        Dim tmpDoc As New XmlDocument
        Dim tmpIndex As New Dictionary(Of String, Integer)
        Dim tmpLista As New SortedDictionary(Of String, String)
        Dim tmpKeyList As New List(Of String)
        Dim RetVal As Dictionary(Of String, String)

        Dim AnexoKey As String
        Dim tmpText As String

        ' Any failure while reading an activity's attachments abandons only that activity; the
        ' others are still listed.
        For Each Etapa As Objects.Atividade In (From a In ListAtividade Where a.Anexos IsNot Nothing AndAlso a.Anexos.Count > 0).Select(Function(a) a).ToArray
            Try

                ' Varre todos os Anexos da tarefa 
                For Iterator As Integer = 0 To Etapa.Anexos.Count - 1
                    ' Verifica se o anexo já foi processado
                    AnexoKey = CStr(Etapa.Id)
                    ' The key is the lower-cased alias when one exists, otherwise the activity id,
                    ' and it is the code later placed between "%%[" and "]".
                    If Not String.IsNullOrWhiteSpace(Etapa.Anexos.ElementAt(Iterator).AliasAnexo) Then
                        AnexoKey = Etapa.Anexos.ElementAt(Iterator).AliasAnexo.ToLower
                    End If

                    ' Each key is expanded only once, so a later attachment that shares an alias
                    ' or activity id adds no labels.
                    If Not tmpKeyList.Contains(AnexoKey) Then

                        tmpKeyList.Add(AnexoKey)
                        ' Se o tipo é arquivo
                        If Etapa.Anexos.ElementAt(Iterator).TipoAnexo = Constantes.TipoAnexo.Arquivo OrElse Etapa.Anexos.ElementAt(Iterator).FormatoAnexo.ToLower.StartsWith("<file") Then
                            ' File attachments get two fixed entries, e.g. "Contrato:Download
                            ' Link" mapped to "%%[contrato]DOWNLOADLINK%%", plus a matching
                            ' Download URL entry.
                            tmpText = $"{Etapa.Anexos.ElementAt(Iterator).Nome}:Download Link"
                            If Not tmpLista.ContainsKey(tmpText) Then
                                tmpLista.Add(tmpText, $"%%[{AnexoKey}]DOWNLOADLINK%%")
                            End If
                            tmpText = $"{Etapa.Anexos.ElementAt(Iterator).Nome}:Download URL"
                            If Not tmpLista.ContainsKey(tmpText) Then
                                tmpLista.Add(tmpText, $"%%[{AnexoKey}]DOWNLOADURL%%")
                            End If

                        Else
                            ' Obtém o formato do anexo
                            tmpDoc.LoadXml(Etapa.Anexos.ElementAt(Iterator).FormatoAnexo.Trim)
                            ' Other attachments carry an XML format whose root element's children
                            ' are the fields. Each child becomes one label, and its "sourcepath"
                            ' attribute becomes the path inside the placeholder.
                            For Iterator2 = 0 To CInt(tmpDoc.ChildNodes(0).ChildNodes.Count) - 1
                                Try
                                    ' For numeric keys the key is appended to the name so that
                                    ' same-named attachments stay apart: name "Cadastro", key 12
                                    ' and field "email" give "Cadastro[12]:email". The key is not
                                    ' appended when the name already contains "[".
                                    If IsNumeric(AnexoKey) Then
                                        tmpText = Etapa.Anexos.ElementAt(Iterator).Nome
                                        If Not tmpText.Contains("[") Then
                                            tmpText = $"{tmpText}[{AnexoKey}]"
                                        End If
                                        tmpText = $"{tmpText}:{tmpDoc.ChildNodes(0).ChildNodes(Iterator2).Name}"
                                    Else
                                        tmpText = $"{Etapa.Anexos.ElementAt(Iterator).Nome}:{tmpDoc.ChildNodes(0).ChildNodes(Iterator2).Name}"
                                    End If
                                    If Not tmpLista.ContainsKey(tmpText) Then
                                        ' A field without a "sourcepath" attribute throws here,
                                        ' and the catch below skips only that field.
                                        tmpLista.Add(tmpText, $"%%[{AnexoKey}]{tmpDoc.ChildNodes(0).ChildNodes(Iterator2).Attributes("sourcepath").Value}%%")
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    End If
                Next
            Catch
            End Try

        Next

        RetVal = New Dictionary(Of String, String)
        ' Copies the sorted entries into the returned Dictionary in key order.
        For Each key As String In tmpLista.Keys
            RetVal.Add(key, tmpLista(key))
        Next

        Return RetVal
    End Function

    ''' <summary>
    ''' Expands placeholders in phases: attachment values ("%%[code]path%%"), the action-executed
    ''' test, built-in date and link tokens, step executor ids, and finally library context
    ''' expressions ("%%" or "%#"). Each phase that fails reverts to the text as it was when that
    ''' phase began.
    ''' </summary>
    Public Function TrataCamposDinamicos(ByVal Texto As String, ByVal WFLParams As ItemParametro) As String
        If String.IsNullOrWhiteSpace(Texto) Then Return Texto
        Dim RetVal As String = Texto

        Dim ValuePath As String

        ' Obtem Codigos de Match
        Try
            ' Each pass resolves the first "%%[" marker and replaces every occurrence of that
            ' exact text. The loop ends only once no marker is left.
            While RetVal.IndexOf("%%[") <> -1
                ValuePath = Library.Text.GetEnclosedContent(RetVal, "%%[", "%%", 0, True)
                WriteTraceInfo($"GetItemValue {ValuePath}")
                If WFLParams IsNot Nothing Then
                    ' Without item parameters, attachment placeholders are removed rather than
                    ' resolved.
                    RetVal = RetVal.Replace(ValuePath, CStr(GetItemValue(WFLParams, ValuePath)))
                Else
                    RetVal = RetVal.Replace(ValuePath, String.Empty)
                End If
            End While
        Catch ex As Exception
            ' Any failure in this phase discards all attachment substitutions done so far and
            ' restores the input text.
            WriteTraceInfo($"GetItemValue ERROR {ex.ToString}")
            ' Caso erro, retorna o conteúdo original.
            RetVal = Texto
        End Try

        ' Text that starts with the execution-test prefix is treated as a whole condition. The
        ' number inside the first brackets is an action id, and "1" or "0" reports whether that
        ' action has run for this item and subprocess, skipping every later phase.
        If RetVal.StartsWith(Constantes.ExecTestPrefix) AndAlso WFLParams IsNot Nothing Then
            Dim actionId As Integer = CInt(Library.Text.GetEnclosedContent(RetVal, "[", "]", 0, False))
            If ItemExecucao.AcaoExecutada(WFLParams.ItemProcesso.Item.Id, WFLParams.ItemProcesso.Id, WFLParams.SubProcessId, Constantes.ComponenteProcesso.Acao, actionId) Then
                Return "1"
            Else
                Return "0"
            End If
        End If
        ' The date tokens use the server's current time and culture, e.g. %%YEAR%% becomes the
        ' four-digit current year.
        If RetVal.Contains("%%") Then

            Try
                ' Texto now holds the text before this phase, so a failure here keeps the
                ' attachment substitutions.
                Texto = RetVal
                RetVal = RetVal.Replace("%%YEAR%%", Now.Date.ToString("yyyy"))
                RetVal = RetVal.Replace("%%DATE%%", Library.DateTime.ToShortDate(Now))
                RetVal = RetVal.Replace("%%DATETIME%%", $"{Library.DateTime.ToShortDate(Now)} {Now.ToShortTimeString}")
                RetVal = RetVal.Replace("%%LONGDATE%%", Now.ToLongDateString)
                RetVal = RetVal.Replace("%%LONGDATETIME%%", $"{Now.ToLongDateString} {Now.ToShortTimeString}")

                ' A token shaped like "%%LINKITEM|page.aspx|type%%" is split on "|": the page name
                ' is the second part and the list type the third. The loop stops if a token has no
                ' closing "%%".
                While RetVal.Contains("%%LINKITEM")
                    Dim indexList As Integer = RetVal.IndexOf("%%LINKITEM")
                    Dim workText As String = RetVal.Substring(indexList + 2)
                    Dim endString As Integer = workText.IndexOf("%%")
                    If endString > -1 Then
                        workText = workText.Substring(0, endString)
                    Else
                        Exit While
                    End If
                    Dim parts As String() = workText.Split("|"c)

                    ' The configured base URL wins. Otherwise the current request URL with its
                    ' path and query removed leaves scheme, host and port, and outside a request
                    ' the base stays empty.
                    Dim defaultUrl As String = Settings.GetSetting(Of String)("Lorvavex.Context.DefaultUrl", String.Empty)
                    If String.IsNullOrWhiteSpace(defaultUrl) Then
                        If System.Web.HttpContext.Current IsNot Nothing Then
                            defaultUrl = System.Web.HttpContext.Current.Request.Url.ToString.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, String.Empty)
                        End If
                    End If

                    Dim ViewParams As String = $"LISTTYPE={parts(2)}"
                    ' The item id comes from a recursive call, which resolves this context
                    ' placeholder in the last phase, so links work only when item parameters are
                    ' given.
                    Dim Itemid As String = "%%WFLParams.ItemProcesso.Item.IdCrypt%%"
                    If WFLParams IsNot Nothing Then
                        Itemid = $"OPENITEMID={TrataCamposDinamicos(Itemid, WFLParams)}"
                        ' Path.Combine joins the base and the relative link, and backslashes are
                        ' then turned into slashes to give the form
                        ' "base/page?OPENITEMID=...&LISTTYPE=type".
                        Dim newLnk As String = Path.Combine(defaultUrl, $"{parts(1)}?{Itemid}&{ViewParams}").Replace("\", "/")
                        RetVal = RetVal.Replace($"%%{workText}%%", newLnk)
                    Else
                        RetVal = RetVal.Replace($"%%{workText}%%", String.Empty)
                    End If
                End While

            Catch ex As Exception
                RetVal = Texto
            End Try

            ' The executor token is followed by an action id and "%%". With a numeric id and item
            ' parameters it becomes the id of the user who executed that step; otherwise it
            ' becomes "0".
            If RetVal.Contains(Constantes.AgentesProcesso.ExecutordaEtapa) Then
                Dim actionId As String = Library.Text.GetEnclosedContent(RetVal, Constantes.AgentesProcesso.ExecutordaEtapa, "%%", 0, False)
                If IsNumeric(actionId) AndAlso WFLParams IsNot Nothing Then
                    Dim executor As Integer = ItemExecucao.GetExecutor(WFLParams.ItemProcesso.Id, CInt(actionId), WFLParams.SubProcessId)
                    RetVal = RetVal.Replace($"{Constantes.AgentesProcesso.ExecutordaEtapa}{actionId}%%", executor.ToString)
                Else
                    RetVal = RetVal.Replace($"{Constantes.AgentesProcesso.ExecutordaEtapa}{actionId}%%", "0")
                End If
            End If
        End If

        ' Trocando campos dinâmicos por valores de contexto.
        If RetVal.Contains("%%") OrElse RetVal.Contains("%#") Then
            ' Context replacement reads the "WFLParams" and "WFUser" context values, so both are
            ' stored before ReplaceContextValues runs.
            Try
                Texto = RetVal

                ' An empty parameter object lets context expressions resolve against blank values
                ' instead of failing on Nothing.
                If WFLParams Is Nothing Then WFLParams = GetEmptyParams()
                ' Loads subprocess details first, so expressions can read them from the stored
                ' parameters.
                Library.Context.SetContextValue("WFLParams", UpdateSubProcessInfo(WFLParams))
                Domain.Context.ContextManager.CurrentExecParams = WFLParams
                ' Adiciona o usuário atual no contexto
                If UserInfoManager.CurrentUser IsNot Nothing Then
                    Library.Context.SetContextValue("WFUser", UserInfoManager.CurrentUser)
                End If

                ' Troca os valores do WFLPArams pelos texto de contexto
                RetVal = Library.ContextManagement.ContextManager.ReplaceContextValues(RetVal)

            Catch ex As Exception
                RetVal = Texto
            End Try
        End If


        ' Retirando o caracter de quebra de linha incorreto
        RetVal = RetVal.Replace("þ", "; ")

        Return RetVal
    End Function


    ''' <summary>
    ''' Cria um objeto ItemParams vazio ao invés de retornar nulo, evitando erros na execução.
    ''' </summary>
    ''' <returns>Retorna o objeto ItemParams vazio</returns>
    Private Function GetEmptyParams() As ItemParametro
        Dim objParams As New ItemParametro()
        objParams.EtapaItem = New Objects.EtapaItem()
        objParams.ItemProcesso = New ItemProcesso()
        objParams.ItemProcesso.Item = New Objects.ItemWorkflow()

        Return objParams
    End Function


    ''' <summary>
    ''' Fetches subprocess info only when a subprocess id is set and the cached info is missing or
    ''' belongs to another id. It updates and returns the same object it was given.
    ''' </summary>
    Public Function UpdateSubProcessInfo(ByVal WFLParams As ItemParametro) As ItemParametro
        If WFLParams.SubProcessId = 0 Then Return WFLParams
        If WFLParams.SubProcessInfo IsNot Nothing AndAlso WFLParams.SubProcessInfo.Id = WFLParams.SubProcessId Then Return WFLParams

        WFLParams.SubProcessInfo = ItemSubProcess.GetInfo(WFLParams.SubProcessId)
        Return WFLParams
    End Function


    ''' <summary>
    ''' Obtém o valor dos itens com relação ao atributos e atividades
    ''' Retorna o valor a partir dos atributos exibidos na View ou nos atributos de cada atividade
    ''' <parameters>
    '''      <param name="ValuePath">Caminho do atributo a ser extraído o valor
    '''      Exemplos:
    '''                Ator                                                      ( Atributos Item )
    '''                [3] Formulário:Nome do usuário                            ( Atividades )
    '''                [5] Pesquisa de Satisfação:resposta\pergunta[1]\resposta  ( Atividades )
    ''' </parameters>
    ''' </summary>
    ''' <returns>Retorna o valor do atributo na Xpath especificada</returns>
    Public Function GetItemValue(ByVal WFLParams As ItemParametro, ByVal ValuePath As String) As Object

        ' Checks run in a fixed order: boolean literals, the empty token, the execution test,
        ' context expressions, plain literals, context strings, and finally attachment values.
        If String.IsNullOrWhiteSpace(ValuePath) Then Return String.Empty

        Try
            ' "true" and "false" in any case return real Boolean values, not text.
            If ValuePath.ToUpper = "TRUE" Then Return True
            If ValuePath.ToUpper = "FALSE" Then Return False
            If ValuePath.ToUpper = "%%EMPTY%%" Then Return String.Empty

            ' Returns a Boolean telling whether the action whose id sits in the first brackets has
            ' run for this item and subprocess.
            If ValuePath.StartsWith(Constantes.ExecTestPrefix) Then
                Dim actionId As Integer = CInt(Library.Text.GetEnclosedContent(ValuePath, "[", "]", 0, False))
                Return ItemExecucao.AcaoExecutada(WFLParams.ItemProcesso.Item.Id, WFLParams.ItemProcesso.Id, WFLParams.SubProcessId, Constantes.ComponenteProcesso.Acao, actionId)
            End If

            ' "%#" expressions go straight to the library context, and any error there gives an
            ' empty string.
            If ValuePath.StartsWith("%#") Then
                Try
                    Return Library.ContextManagement.ContextManager.ReplaceContextValues(ValuePath)
                Catch ex As Exception
                    Return String.Empty
                End Try
            End If

            ' Text not starting with "%%" is a literal and is returned unchanged.
            If Not ValuePath.StartsWith("%%") Then Return ValuePath

            If ValuePath.Contains("%%") AndAlso WFLParams IsNot Nothing Then
                ' Atualiza os valores para o contexto
                Library.Context.SetContextValue("WFLParams", UpdateSubProcessInfo(WFLParams))
            End If

            ' Without "[" the path is a context string, and it can only be resolved inside a web
            ' request.
            If ValuePath.IndexOf("[") = -1 Then
                If System.Web.HttpContext.Current IsNot Nothing Then
                    Return Library.Context.ReplaceContextStrs(ValuePath)
                Else
                    Return String.Empty
                End If
            Else
                ' For "%%[form1]dados/email%%" the code is "form1" and the attribute name is
                ' "dados/email", the same shape GetValueList produces.
                Dim AttCode As String = Library.Text.GetEnclosedContent(ValuePath, "%%[", "]", 0, False)
                Dim AttName As String = ValuePath.Replace("%%[" & AttCode & "]", String.Empty).Replace("%%", String.Empty)

                ' The attachment value is read for the item, the subprocess and the current
                ' activity, and a missing value becomes an empty string.
                Return If(CStr(Domain.Context.AttachmentData.ReadAttachmentValue(WFLParams.ItemProcesso.Item.Id, AttCode, WFLParams.SubProcessId, AttName, WFLParams.AtividadeId)), String.Empty)
            End If
        Catch ex As Exception
            ' Errors are logged as warnings and resolve to an empty string, so callers never see
            ' an exception.
            Events.Raise(EventTypes.Warning, "GetItemValue", ex.ToString, EventCodes.Workflow, Nothing)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Reads the value at a simplified path from an XML string. "::" separates elements and "%%"
    ''' marks an attribute, and strType "N", "D" or anything else selects number, date or text
    ''' output.
    ''' </summary>
    Public Function GetDataFromXML(ByVal xmlContent As String, ByVal searchXPath As String, ByVal strType As String) As Object
        Dim retVal As Object = Nothing

        Dim xmlDoc As New XmlDocument()

        'Evita referências a hosts externos
        xmlDoc.XmlResolver = Nothing

        ' External entity resolution is already disabled above, so loading cannot fetch outside
        ' resources.
        xmlDoc.LoadXml(xmlContent)

        Dim result As XPathNodeIterator
        ' For example "root::field%%code" becomes "root/field/@code".
        Dim auxXPath As String = searchXPath.Replace("::", "/")
        auxXPath = auxXPath.Replace("%%", "/@")

        Dim nodeIdx As Short = 0

        ' When the document starts with an XML declaration, that declaration is the first child,
        ' so the root element is the second.
        If xmlDoc.ChildNodes(nodeIdx).Name.ToString.ToLower = "xml" Then
            nodeIdx = 1
        End If

        ' The leading element name in the path is replaced by the document's real root name:
        ' "x/field/@code" on root "Form" becomes "Form/field/@code".
        If auxXPath.IndexOf("/") > -1 Then
            auxXPath = $"{xmlDoc.ChildNodes(nodeIdx).Name}{auxXPath.Substring(auxXPath.IndexOf("/"), auxXPath.Length - auxXPath.IndexOf("/"))}"
        End If
        result = xmlDoc.CreateNavigator().Select(auxXPath)

        ' When nothing matches, the lookup is retried with "@" removed, so "Form/field/@code" also
        ' finds a child element named "code".
        If result.Count = 0 Then
            result = xmlDoc.CreateNavigator().Select(auxXPath.Replace("@", ""))
        End If

        Dim childList As Boolean = False

        ' Several matches are always joined as text, whatever type was asked for.
        If result.Count > 1 Then
            strType = "S"
            childList = True
        End If

        While result.MoveNext
            Select Case strType
                Case "N"
                    'Numero
                    If IsNumeric(result.Current.Value) Then
                        If Not IsNumeric(result.Current.Value) Then
                            retVal = 0
                        Else
                            Try
                                ' Fractional values become Double, whole values written with ",00"
                                ' or ".00" stay as text, and other whole numbers become Long. So
                                ' "12.5", "10.00" and "7" give 12.5, "10.00" and 7, while
                                ' non-numeric text gives 0.
                                If CDbl(result.Current.Value) Mod 1 > 0 Then
                                    'Número contendo fração
                                    retVal = CDbl(result.Current.Value)
                                ElseIf result.Current.Value.EndsWith(",00") OrElse result.Current.Value.EndsWith(".00") Then
                                    'Valores monetários
                                    retVal = result.Current.Value
                                Else
                                    retVal = CLng(result.Current.Value)
                                End If
                            Catch ex As Exception
                                retVal = 0
                            End Try
                        End If
                    Else
                        retVal = 0
                    End If
                ' A value that is not a date leaves the result unset, which ends as an empty
                ' string.
                Case "D"
                    If IsDate(result.Current.Value) Then
                        retVal = CDate(result.Current.Value)
                    End If
                Case Else
                    ' Matches are joined with "<br />". With several matches, empty ones become
                    ' "&nbsp;" so each row stays visible, and blank text after the first value is
                    ' skipped.
                    Dim parsedValue As String = result.Current.Value
                    If childList AndAlso String.IsNullOrEmpty(parsedValue) Then parsedValue = "&nbsp;"

                    If String.IsNullOrWhiteSpace(CStr(retVal)) Then
                        retVal = parsedValue
                    ElseIf Not (String.IsNullOrWhiteSpace(parsedValue)) Then
                        retVal = $"{retVal}<br />{parsedValue}"
                    End If
            End Select
        End While

        If retVal Is Nothing Then retVal = String.Empty
        ' Joined multi-match text is wrapped in a span with class "childitems".
        If result.Count > 1 AndAlso CStr(retVal).Contains("<br />") Then retVal = $"<span class=""childitems"">{retVal}</span>"

        Return retVal
    End Function

    ''' <summary>
    ''' Builds an item's storage folder from its origin process: the area data path, then
    ''' "Workflow", then "&lt;alias&gt;_&lt;process id as 3 digits&gt;", then "Item_&lt;item id as 4
    ''' digits&gt;". Process 7 and item 42 give "..._007\Item_0042\".
    ''' </summary>
    Public Function GetItemPath(ByVal Item As IWItemWorkflow, Optional ByVal Fisico As Boolean = False) As String
        Try
            Dim processInfo As Objects.Processo = Processo.GetInfo(Item.ProcessoOrigem)
            Dim pathBuilder As New StringBuilder

            If Fisico = True Then
                ' Physical form: backslash separated, and the folder is created if it does not
                ' exist.
                pathBuilder.AppendFormat("{0}Workflow\{1}", ValdaRex.Management.Area.GetDataPhysicalPath(processInfo.AreaId), processInfo.Alias)
                pathBuilder.AppendFormat("_{0}\Item_{1}\", processInfo.Id.ToString("000"), Item.Id.ToString("0000"))
                pathBuilder.Replace("/", "\")

                ' Se o caminho é rede, mantém as duas barras no início
                If Not pathBuilder.ToString.StartsWith("\\") Then
                    ' Collapses doubled backslashes made by joining paths. A path starting with
                    ' "\\" is left alone so its network prefix survives.
                    pathBuilder.Replace("\\", "\")
                End If

                If Not Folders.Exists(pathBuilder.ToString) Then
                    Folders.Create(pathBuilder.ToString, Nothing)
                End If
            Else
                ' Virtual form: slash separated, with doubled slashes collapsed; no folder is
                ' touched.
                pathBuilder.AppendFormat("{0}Workflow/{1}", ValdaRex.Management.Area.GetDataPath(processInfo.AreaId), processInfo.Alias)
                pathBuilder.AppendFormat("_{0}/Item_{1}/", processInfo.Id.ToString("000"), Item.Id.ToString("0000"))
                pathBuilder.Replace("//", "/")
            End If

            Return pathBuilder.ToString
        Catch ex As Exception
            ' Failures are logged as file-system errors and give an empty path.
            Events.Raise(EventTypes.Error, "Engine.Dados.GetItemPath", ex.ToString, EventCodes.FileSystem, Nothing)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Loads the item by id and builds its path the same way.
    ''' </summary>
    Public Function GetItemPath(ByVal ItemWorkflowId As Integer, Optional ByVal Fisico As Boolean = False) As String
        Dim Item As Objects.ItemWorkflow = ItemWorkflow.GetInfo(ItemWorkflowId, Nothing)
        Return GetItemPath(Item, Fisico)
    End Function

    ''' <summary>
    ''' Expands a ";"-separated access list into enabled users mapped to their full names. "u5" is
    ''' user 5, "p3" adds every role in role group 3, and a bare number such as "10" is a role id;
    ''' other entries are ignored.
    ''' </summary>
    Public Function GetAllUsers(ByVal ListaAcesso As String) As Dictionary(Of Integer, String)
        Dim arAutList() As String = ListaAcesso.Split(";"c)
        Dim tmpList As New List(Of Integer)
        Dim UserList As New Dictionary(Of Integer, String)

        ' Iteração para obter as permissões de usuários diretas e dos grupos
        For i As Integer = 0 To UBound(arAutList)
            ' Direct users are added at once when they exist and pass the membership approval
            ' check.
            If arAutList(i).StartsWith("u") Then
                Dim idInfoUser As Integer = CInt(arAutList(i).Replace("u", ""))
                Dim objUser As IUserInfo = UserInfoManager.GetUser(idInfoUser)
                If objUser IsNot Nothing AndAlso Not UserList.ContainsKey(idInfoUser) AndAlso isEnabled(objUser) Then
                    UserList.Add(idInfoUser, objUser.FullName)
                End If
            ElseIf arAutList(i).StartsWith("p") Then
                ' A role id of -2 inside a group makes the whole method return an empty
                ' dictionary.
                Dim idInfoGroup As Integer = CInt(arAutList(i).Replace("p", ""))
                Dim groupMember As IEnumerable(Of IRole) = RoleManager.RoleGroupManagement.ListRolesinGroup(idInfoGroup)

                If groupMember IsNot Nothing Then
                    For Each member As IRole In groupMember
                        ' The -2 check happens during the scan, so entries already collected are
                        ' dropped too.
                        If member.Id = -2 Then Return New Dictionary(Of Integer, String)
                        If Not tmpList.Contains(member.Id) Then tmpList.Add(member.Id)
                    Next
                End If
            ElseIf arAutList(i) <> "" AndAlso IsNumeric(arAutList(i)) Then
                ' A bare -2 also ends the method with an empty result.
                Dim idInfoUser As Integer = CInt(arAutList(i))
                If idInfoUser = -2 Then Return New Dictionary(Of Integer, String)
                If Not tmpList.Contains(idInfoUser) Then tmpList.Add(idInfoUser)
            End If
        Next

        ' Obtém os nomes dos grupos e adiciona os usuários pertencentes aos grupos
        Dim userGroup As String()
        ' Each collected role id is looked up by name in the membership role provider, and each
        ' member login is matched to a user record.
        For r As Integer = 0 To tmpList.Count - 1
            Dim Item As Integer = tmpList(r)
            userGroup = Roles.GetUsersInRole(Item.ToString)
            For Item = 0 To UBound(userGroup)
                If userGroup(Item) <> "" Then
                    Dim objUser As IUserInfo
                    ' Role members are matched by Windows logon under Windows authentication,
                    ' otherwise by application login.
                    If Settings.IsWindowsAuthentication Then
                        objUser = UserInfoManager.FindUser("WinLogon", userGroup(Item))
                    Else
                        objUser = UserInfoManager.FindUser("Login", userGroup(Item))
                    End If
                    If objUser IsNot Nothing AndAlso Not UserList.ContainsKey(objUser.Id) AndAlso isEnabled(objUser) Then
                        UserList.Add(objUser.Id, objUser.FullName)
                    End If
                End If
            Next
        Next

        Return UserList
    End Function

    ''' <summary>
    ''' Reports a user as enabled only when the membership account for the user's Windows logon or
    ''' login is approved. Users with neither value are not enabled.
    ''' </summary>
    Private Function isEnabled(ByVal userInfo As IUserInfo) As Boolean
        If userInfo Is Nothing Then Return False

        If Settings.IsWindowsAuthentication AndAlso Not String.IsNullOrWhiteSpace(userInfo.WinLogon) Then
            Return Membership.GetUser(userInfo.WinLogon).IsApproved
        ElseIf Not String.IsNullOrWhiteSpace(userInfo.Login) Then
            ' When numeric logins are enabled, a numeric login is wrapped in brackets before
            ' lookup. This also changes the Login of the object passed in.
            If Settings.GetSetting(Of Boolean)("WFFramework.EnableNumericLogin", False) AndAlso IsNumeric(userInfo.Login) Then
                userInfo.Login = $"[{userInfo.Login}]"
            End If

            Return Membership.GetUser(userInfo.Login).IsApproved
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns "N/A" for ids below 1, the Windows logon or the login depending on the
    ''' authentication mode, or "User [id]" when no user is found.
    ''' </summary>
    Public Function GetUserLogin(ByVal userId As Integer) As String
        If userId < 1 Then Return "N/A"

        Dim UserInfo As IUserInfo = UserInfoManager.GetUser(userId)

        If UserInfo IsNot Nothing AndAlso UserInfo.Id > 0 Then
            If Settings.IsWindowsAuthentication Then
                Return UserInfo.WinLogon
            Else
                Return UserInfo.Login
            End If
        Else
            Return $"User [{userId}]"
        End If
    End Function

    ''' <summary>
    ''' Ids below 1 give "N/A". Other names come from the shared cache, and unknown users are cached
    ''' as "User [id]".
    ''' </summary>
    Public Function GetUserName(ByVal UserId As Integer) As String
        If UserId < 1 Then Return "N/A"

        ' Hits are read without taking the lock; only misses lock the cache.
        If UserDictionary.ContainsKey(UserId) Then
            Return UserDictionary(UserId)
        End If

        ' Another thread may have cached the id while this one waited, hence the second check
        ' before adding.
        SyncLock UserDictionary
            Dim UserInfo As IUserInfo = UserInfoManager.GetUser(UserId)
            Dim tmpName As String

            If UserInfo IsNot Nothing AndAlso UserInfo.Id > 0 Then
                tmpName = UserInfo.FullName
            Else
                tmpName = $"User [{UserId}]"
            End If

            If Not UserDictionary.ContainsKey(UserId) Then
                UserDictionary.Add(UserId, tmpName)
            End If

            Return tmpName
        End SyncLock
    End Function

    ''' <summary>
    ''' Joins the names behind an access list with ", ", and gives "N/A" when none are found.
    ''' </summary>
    Public Function GetOwners(ByVal accessList As String) As String
        Dim retVal As String
        retVal = String.Join(", ", AccessManagement.Security.GetListNames(accessList))
        If Not String.IsNullOrWhiteSpace(retVal) Then
            Return retVal
        Else
            Return "N/A"
        End If
    End Function

    ''' <summary>
    ''' Lists a procedure's parameters as a two-column string table of name and type, empty when no
    ''' list comes back.
    ''' </summary>
    Public Function GetProcedureParams(ByVal connectionAlias As String, ByVal procedureName As String) As DataTable
        Dim listaParams As List(Of ProcedureParams) = DAContext.GetProcedureParams(connectionAlias, procedureName)
        Dim tDados As New DataTable
        tDados.Columns.Add(New DataColumn("Parameter_name", GetType(String)))
        tDados.Columns.Add(New DataColumn("Type", GetType(String)))

        If listaParams IsNot Nothing Then
            For iterator As Integer = 0 To listaParams.Count - 1
                Dim Linha As DataRow = tDados.NewRow
                Linha("Parameter_name") = listaParams(iterator).ParamName
                Linha("Type") = listaParams(iterator).ParamType
                tDados.Rows.Add(Linha)
            Next
        End If

        Return tDados
    End Function

    ''' <summary>
    ''' Runs a stored procedure. Each entry in procedureParams is "name", type and value separated
    ''' by "þ", optionally with a length before the value. Values are checked, passed through
    ''' TrataCamposDinamicos when item parameters are given, and converted to the parameter type.
    ''' </summary>
    Public Function ExecuteProcedure(ByVal connectionAlias As String, ByVal procedureName As String, ByVal procedureParams As ArrayList, ByVal itemParams As ItemParametro) As DataTable
        Dim datData As New DataTable
        Dim dacCallSP As New DACommand
        Dim aParam As String()
        Dim paramName As String
        Dim paramValue As String
        Dim paramType As DATypes

        dacCallSP.CommandText = procedureName
        dacCallSP.CommandType = CommandType.StoredProcedure


        ' Preparando a Stored Procedure com os valores passados
        WriteTraceInfo($"Procedure Prepare : {procedureName}")
        For nIndex As Integer = 0 To procedureParams.Count - 1
            ' Three parts give name, type and value; four parts give name, type, length and value.
            aParam = Split(CStr(procedureParams(nIndex)), "þ")
            paramName = aParam(0)
            paramType = DAContext.GetDAType(connectionAlias, aParam(1))
            If UBound(aParam) > 2 Then
                Dim paramLen As Integer = CInt(aParam(2))
                paramValue = aParam(3)
            Else
                paramValue = aParam(2)
            End If

            ' Numeric types pass unchanged. A boolean literal outside -1 to 1 becomes NULL, and
            ' text, date and object values become NULL unless they are numeric or a "%%"
            ' placeholder.
            If paramValue.ToUpper <> "NULL" Then
                Select Case paramType
                    Case dadbBigInt, dadbInt, dadbDecimal, dadbLong, dadbSingle, dadbFloat, dadbDouble
                    Case dadbBoolean
                        ' Placeholders skip the range check because AndAlso stops before CInt is
                        ' reached.
                        If Not paramValue.StartsWith("%%") AndAlso (CInt(paramValue) < -1 Or CInt(paramValue) > 1) Then
                            paramValue = "NULL"
                        End If
                    Case dadbText, dadbDate, dadbObject, dadbLongText
                        If Not (IsNumeric(paramValue) Or paramValue.StartsWith("%%")) Then
                            paramValue = "NULL"
                        End If
                End Select
            End If

            ' NULL values are not added to the command at all, so the procedure's own parameter
            ' defaults apply.
            If paramValue.Trim.ToUpper <> "NULL" Then
                dacCallSP.Parameters.Add(New DAParameter(paramName, paramType))

                Dim strValue As String

                If itemParams IsNot Nothing Then
                    ' Placeholders are resolved against the item before type conversion, e.g.
                    ' "%%[form1]dados/id%%" becomes the stored field value.
                    strValue = TrataCamposDinamicos(paramValue, itemParams)
                Else
                    strValue = paramValue
                End If

                ' Booleans accept "1", "0" or Boolean.Parse text. Decimal and floating types go
                ' through Double.Parse, and every other type is passed as a string.
                Select Case paramType
                    Case dadbBoolean
                        If strValue = "1" Then
                            dacCallSP.Parameters(paramName).Value = True
                        ElseIf strValue = "0" Then
                            dacCallSP.Parameters(paramName).Value = False
                        Else
                            dacCallSP.Parameters(paramName).Value = Boolean.Parse(strValue)
                        End If
                    Case dadbDecimal, dadbFloat, dadbSingle, dadbDouble
                        dacCallSP.Parameters(paramName).Value = Double.Parse(strValue)
                    Case Else
                        dacCallSP.Parameters(paramName).Value = strValue
                End Select
                WriteTraceInfo($"Parameter : {paramName} - {dacCallSP.Parameters(paramName).Value}")
            End If
        Next

        WriteTraceInfo($"Procedure Execution : {procedureName}")
        ' The result table comes from the named connection. The empty last argument is passed as
        ' given.
        Return DAContext.ExecuteDataTable(connectionAlias, dacCallSP, "")

    End Function

    ''' <summary>
    ''' Writes to the ASP.NET request trace when one exists; otherwise it raises an Accept event
    ''' with the same source and message.
    ''' </summary>
    Public Sub WriteTraceInfo(ByVal Mensagem As String)
        If Web.HttpContext.Current Is Nothing OrElse HttpContext.Current.Trace Is Nothing Then
            Events.Raise(EventTypes.Accept, "Lorvavex.EXEC", Mensagem, EventCodes.Workflow, Nothing)
        Else
            HttpContext.Current.Trace.Write("Lorvavex.EXEC", Mensagem)
        End If
    End Sub

End Module
End Namespace
