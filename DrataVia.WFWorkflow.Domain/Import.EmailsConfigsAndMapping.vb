' Carries imported email settings and module activity configurations into the target process,
' rewriting every old ID they contain through the ImportMapping built earlier in the import.
' ImportEmails and ImportActivityConfigs pick their items out of ImportParameters.ExecutionData,
' find the matching imported record, remap its IDs and then create or update the stored object.
' Text is rewritten by ReplaceActivityIds for activity, execution and module-path tokens, and by
' ReplaceAccessList for semicolon-separated user, profile and step lists; both pass single entries
' to ReplaceMappedValue. A failing item is logged and reported in the shared ImportResult, and the
' loop goes on with the next one.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports DrataVia.DataAccess
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management.Settings
Imports System.Reflection
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Constantes.AcessoSistema
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Text.RegularExpressions
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports System.Text
Imports System.Linq
Imports Newtonsoft.Json

Partial Public Module Import

    ''' <summary>
    ''' Emails are keyed by their deadline (PrazoId), which is matched to the execution item's Id
    ''' and then mapped to the new deadline. Body and title get activity-token rewriting, and the
    ''' three recipient lists get access-list rewriting. The email is then updated or created.
    ''' </summary>
    Private Sub ImportEmails(ByVal importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        'Import Email references
        Dim emailsProc() = GetArray((From d In importDefs.ExecutionData Where d.Type = ImportComponent.Email Select d))
        Dim refInfo As String = Nothing
        ' GetArray returns Nothing rather than an empty array when no email item was selected, so
        ' both checks are needed before looping.
        If emailsProc IsNot Nothing AndAlso emailsProc.Any() Then
            For Each emailItem In emailsProc
                Try
                    ' refInfo is set before anything can fail so that the Catch block can name the
                    ' item that was being processed.
                    refInfo = $"EMAIL: {emailItem.Name} [{emailItem.Id}] / {emailItem.Operation}"
                    If emailItem.Id < 1 Then Continue For
                    Dim newMail = (From n In importDefs.ImportedInfo.ImpEmails Where n.PrazoId = emailItem.Id Select n).FirstOrDefault
                    newMail.PrazoId = mappingInfo.GetMappedValue(Importacao.TipoMapeamento.Prazo, newMail.PrazoId)
                    ' When the mapped deadline ID is below 1, nothing is written for this email
                    ' and the loop moves on.
                    If newMail.PrazoId < 1 Then Continue For

                    newMail.Texto = ReplaceActivityIds(newMail.Texto, mappingInfo, $"{MngGlossary.GetText("email")} {emailItem.Name}", returnValue)
                    newMail.Titulo = ReplaceActivityIds(newMail.Titulo, mappingInfo, $"{MngGlossary.GetText("email")} {emailItem.Name}", returnValue)

                    ' Zero or unmapped recipient entries are reported under the email's name,
                    ' which is passed as the control name.
                    newMail.Destinatarios = ReplaceAccessList(newMail.Destinatarios, mappingInfo, $"{MngGlossary.GetText("email")} {emailItem.Name}", returnValue)
                    newMail.DestinatariosCopia = ReplaceAccessList(newMail.DestinatariosCopia, mappingInfo, $"{MngGlossary.GetText("email")} {emailItem.Name}", returnValue)
                    newMail.DestinatariosCopiaOculta = ReplaceAccessList(newMail.DestinatariosCopiaOculta, mappingInfo, $"{MngGlossary.GetText("email")} {emailItem.Name}", returnValue)

                    ' A stored email counts as existing only when its title is non-blank; one with
                    ' an empty title goes to Email.Create instead of Email.Update.
                    Dim oldMail = Email.GetInfo(newMail.PrazoId)
                    If oldMail IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(oldMail.Titulo) Then
                        Email.Update(newMail)
                    Else
                        Email.Create(newMail)
                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {refInfo} ##:{vbNewLine}{ex}"
                    Events.Raise(EventTypes.Error, "process import",
                              msg, EventCodes.webError, Nothing)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("imperreml"), refInfo))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' The ImportResult created here is never returned, so access messages recorded under the
    ''' activity name do not reach the caller.
    ''' </summary>
    Public Sub UpdateActivityConfig(activityId As Integer, paramName As String, mappingInfo As ImportMapping)
        UpdateActivityConfig(activityId, paramName, mappingInfo, New ImportResult)
    End Sub
    ''' <summary>
    ''' Reads one named configuration string from the activity and rewrites activity tokens first,
    ''' then access-list entries, before storing it back.
    ''' </summary>
    Public Sub UpdateActivityConfig(activityId As Integer, paramName As String, mappingInfo As ImportMapping,
                                    ByRef returnValue As ImportResult)

        Dim info = Atividade.GetInfo(activityId)

        Dim listaAntes As String = info.LeConfiguracao(Of String)(paramName, String.Empty)
        'Replace activities
        Dim listaDepois As String = ReplaceActivityIds(listaAntes,
                                                           mappingInfo, $"{MngGlossary.GetText("activity")} {info.Nome}", returnValue)
        'Replace Acess Lists (users / profiles)
        listaDepois = ReplaceAccessList(listaDepois, mappingInfo, $"{MngGlossary.GetText("activity")} {info.Nome}", returnValue)
        ' The new text is always written into the info object, but the activity is saved only when
        ' the text actually changed.
        info.GravaConfiguracao(paramName, listaDepois)

        If listaAntes <> listaDepois Then
            Atividade.Update(info)
        End If
    End Sub
    ''' <summary>
    ''' For each module-config item, finds the imported config by activity ID and locates its module
    ''' by GUID. It loads the module's ASCX control, maps the activity ID and lets the module save
    ''' its config. It then remaps a bracketed ID in the activity name and lets the module import
    ''' its files.
    ''' </summary>
    Private Sub ImportActivityConfigs(ByVal importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        'Import (Module) Activity Configs
        Dim actConfigs() = GetArray((From m In importDefs.ExecutionData Where m.Type = ImportComponent.ModuleConfig Select m))
        Dim refInfo As String = Nothing
        If actConfigs IsNot Nothing AndAlso actConfigs.Any() Then
            ' GravaConfig receives only this key, not the mapping, so the mapping is put into the
            ' context under the key before any module runs. The key combines the process ID with
            ' the current second.
            Dim mappingKey As String = $"LORVAVEX_IMPORT_MAPPING_PROCESS:{returnValue.ProcessId}_TIMESTAMP:{Now.Second.ToString}"
            Library.Context.SetContextValue(mappingKey, mappingInfo)

            For Each config In actConfigs
                Try
                    refInfo = $"CONFIG: {config.Name} [{config.Id}] / {config.Operation}"
                    Dim selectedConfig = (From iConfig In importDefs.ImportedInfo.ImpModuleConfigs Where iConfig.AtividadeId = config.Id Select iConfig).FirstOrDefault
                    Dim moduloImportado = Modulo.GetInfobyGuid(selectedConfig.GUID)
                    ' A missing module throws, which sends the item to the Catch block and adds an
                    ' error message for it.
                    If moduloImportado Is Nothing OrElse moduloImportado.Id < 1 Then
                        Throw New Exception("Module not found : " & selectedConfig.Name)
                    End If

                    'locate module and import data using interface
                    Dim qmodule As New Page
                    ' The control path is the modules root, then "WFWorkflow/Modules/", then the
                    ' module's ASCX file name. A new Page is used only to load the control.
                    Dim modLoaded As UserControl = CType(qmodule.LoadControl(AppSettings.Paths.Modules & "WFWorkflow/Modules/" & moduloImportado.ASCXFile), UserControl)
                    ' The old ID is kept because AtividadeId is overwritten with the mapped ID
                    ' next, and ImportFiles needs both.
                    Dim originalActId = selectedConfig.AtividadeId
                    selectedConfig.AtividadeId = mappingInfo.GetMappedValue(TipoMapeamento.Atividade, selectedConfig.AtividadeId)

                    If TypeOf modLoaded Is IWFLModule Then
                        ' The last argument is True when importing into an existing process
                        ' (UpdateProcessId > 0).
                        CType(modLoaded, IWFLModule).GravaConfig(mappingKey, importDefs.ProcessId, selectedConfig.AtividadeId, selectedConfig.Config, importDefs.UpdateProcessId > 0)
                    End If

                    Dim newAct = Atividade.GetInfo(selectedConfig.AtividadeId)
                    ' With activity mapping 12→57, a name "Approve [12]" becomes "Approve [57]".
                    ' The activity is saved whenever its name holds both brackets, even if the ID
                    ' was not mapped. Its node title is synced when it has a part node.
                    If newAct.Nome.Contains("[") AndAlso newAct.Nome.Contains("]") Then
                        Dim origId = Text.GetEnclosedContent(newAct.Nome, "[", "]", 0, False)
                        If IsNumeric(origId) AndAlso mappingInfo.ExistsMappedValue(TipoMapeamento.Atividade, origId) Then
                            newAct.Nome = newAct.Nome.Replace($"[{origId}]", $"[{mappingInfo.GetMappedValue(TipoMapeamento.Atividade, origId)}]")
                        End If

                        Atividade.Update(newAct)
                        If newAct.PartId > 0 Then
                            Dim actNode = Node.GetInfo(newAct.PartId)
                            actNode.Title = newAct.Nome
                            Node.Update(actNode)
                        End If
                    End If

                    ' Only modules implementing IActivityImport copy files from the temporary
                    ' import folder, receiving the old and new activity IDs.
                    Dim customModule = TryCast(modLoaded, IActivityImport)
                    If Not customModule Is Nothing Then
                        customModule.ImportFiles(Processo.GetInfo(importDefs.ProcessId), originalActId, selectedConfig.AtividadeId, importDefs.TempImportFolder)
                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {refInfo} ##:{vbNewLine}{ex}"
                    Events.Raise(EventTypes.Error, "process import",
                              msg, EventCodes.webError, Nothing)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("imperratvcfg"), refInfo))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' With no control name, zero-entry errors from ReplaceMappedValue are raised as events instead
    ''' of being added to the discarded ImportResult.
    ''' </summary>
    Public Function ReplaceAccessList(listaAcesso As String, mappingInfo As ImportMapping) As String
        Return ReplaceAccessList(listaAcesso, mappingInfo, Nothing, New ImportResult)
    End Function
    Public Function ReplaceAccessList(listaAcesso As String, mappingInfo As ImportMapping, controlName As String, ByRef impResult As ImportResult) As String
        If String.IsNullOrWhiteSpace(listaAcesso) Then Return String.Empty
        ' A lone "0" is kept as "0" and is not turned into "-1" like other zero entries.
        If listaAcesso.Trim.Equals("0") Then Return "0"
        If listaAcesso.Contains(";") Then
            Dim returnvalue As New StringBuilder
            Dim strList = New List(Of String)
            strList.AddRange(listaAcesso.Split(CChar(";")))
            ' True when at least one entry is a non-zero ID, and passed on as hasValidValue. For
            ' "u5;p0", "p0" is dropped with an "erraccessskip" message. For "p0;" no entry is
            ' valid, so "p0" becomes "-1".
            Dim usersInProcess = strList.Where(Function(a) IsValid(a)).Select(Function(a) a).Count > 0
            For Each item In strList
                If Not String.IsNullOrWhiteSpace(item) Then
                    If returnvalue.Length > 0 Then
                        returnvalue.Append(";")
                    End If
                    ' Only entries that look like a user, a profile or a number are mapped; any
                    ' other text, such as an email address, is copied unchanged.
                    If item.StartsWith("u") OrElse item.StartsWith("p") OrElse IsNumeric(item) Then
                        Dim mappedItem = ReplaceMappedValue(item, usersInProcess, mappingInfo, controlName, impResult)
                        ' An entry that already appears as an entry in the text built so far is
                        ' not appended, and neither is an empty result.
                        If Not String.IsNullOrWhiteSpace(mappedItem) AndAlso Not returnvalue.ToString.Split(CChar(";")).Contains(mappedItem) Then
                            returnvalue.Append(mappedItem)
                        End If
                    Else
                        returnvalue.Append(item)
                    End If
                End If
            Next
            Return returnvalue.ToString
        Else
            ' Without a separator the single entry is mapped with hasValidValue False, so "u0"
            ' becomes "-1".
            Return ReplaceMappedValue(listaAcesso, False, mappingInfo, controlName, impResult)
        End If
    End Function

    ''' <summary>
    ''' "u7", "p7" and "7" are valid. "u0", "p0", "0", blank values and other text such as "x7" are
    ''' not.
    ''' </summary>
    Public Function IsValid(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        ElseIf IsNumeric(value) AndAlso CInt(value) <> 0 Then
            Return True
        ElseIf (value.StartsWith("u") Or value.StartsWith("p")) AndAlso IsNumeric(value.Substring(1)) AndAlso CInt(value.Substring(1)) <> 0 Then
            Return True
        Else : Return False
        End If
    End Function

    ''' <summary>
    ''' Passes no control name and a throwaway result, so zero entries are reported as events.
    ''' </summary>
    Public Function ReplaceMappedValue(itemValue As String, mappingInfo As ImportMapping) As String
        Return ReplaceMappedValue(itemValue, False, mappingInfo, Nothing, New ImportResult)
    End Function
    ''' <summary>
    ''' Checks are tried in order and the first match wins. Empty input gives an empty string and
    ''' zero entries are handled next. Then come step-prefix entries, bracketed activity IDs and
    ''' user or profile IDs. Anything else, mapped or not, comes back unchanged.
    ''' </summary>
    Public Function ReplaceMappedValue(itemValue As String, hasValidValue As Boolean, mappingInfo As ImportMapping, controlName As String, ByRef impResult As ImportResult) As String
        If String.IsNullOrEmpty(itemValue) Then
            Return String.Empty
        End If

        Dim verifiedValue = itemValue.Trim
        ' A zero entry names nobody. With a valid sibling entry it is dropped by returning
        ' Nothing; otherwise it becomes "-1". The message goes into impResult only when a control
        ' name and a result are both given, and is raised as an event otherwise.
        If verifiedValue = "0" OrElse verifiedValue = "u0" OrElse verifiedValue = "p0" Then
            If hasValidValue Then
                If Not String.IsNullOrWhiteSpace(controlName) AndAlso impResult IsNot Nothing Then
                    impResult.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("erraccessskip"), controlName))
                Else
                    Events.Raise(EventTypes.Error, "Process Import",
                                 String.Format(MngGlossary.GetText("erraccessskip"), controlName),
                                 EventCodes.webError, Nothing)
                End If

                Return Nothing
            Else
                If (Not String.IsNullOrWhiteSpace(controlName) AndAlso impResult IsNot Nothing) Then
                    impResult.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("erraccess"), controlName))
                Else
                    Events.Raise(EventTypes.Error, "Process Import",
                                 String.Format(MngGlossary.GetText("erraccess"), controlName),
                                 EventCodes.webError, Nothing)
                End If
                Return "-1"
            End If
        End If

        Dim mappedValue As String = Nothing
        ' ReplaceStepPrefix returns False both when the prefix is absent and when the step has no
        ' mapping, so an unmapped step value falls through to the later checks.
        If Import.ReplaceStepPrefix(itemValue, AgentesProcesso.AcessoExecEtapa, mappingInfo, mappedValue) Then
            Return mappedValue
        ElseIf Import.ReplaceStepPrefix(itemValue, AgentesProcesso.ExecutordaEtapa, mappingInfo, mappedValue) Then
            Return mappedValue
        ElseIf Import.ReplaceStepPrefix(itemValue, AgentesProcesso.GestorEtapa, mappingInfo, mappedValue) Then
            Return mappedValue
        ElseIf Import.ReplaceStepPrefix(itemValue, AgentesProcesso.ResponsaveisEtapa, mappingInfo, mappedValue) Then
            Return mappedValue
        ElseIf itemValue.Contains("[") AndAlso itemValue.Contains("]") AndAlso IsNumeric(Text.GetEnclosedContent(itemValue, "[", "]", 0, False)) Then
            Dim idAtividade = CInt(Text.GetEnclosedContent(itemValue, "[", "]", 0, False))
            If mappingInfo.ExistsMappedValue(TipoMapeamento.Atividade, idAtividade) Then
                itemValue = itemValue.Replace($"[{idAtividade}]", $"[{mappingInfo.GetMappedValue(TipoMapeamento.Atividade, idAtividade)}]")
            End If

            Return itemValue
        Else
            ' The whole text, prefix included (for example "u12"), is the key in the user mapping.
            If IsNumeric(itemValue) OrElse (itemValue.StartsWith("u") Or itemValue.StartsWith("p")) AndAlso IsNumeric(itemValue.Substring(1)) Then
                'values without enclosure characters
                If mappingInfo.ExistsMappedValue(TipoMapeamento.Usuario, itemValue) Then
                    Return mappingInfo.GetMappedValue(TipoMapeamento.Usuario, itemValue)
                End If
            End If

            If Not itemValue.Contains("%%") Then
                If Regex.IsMatch(itemValue, "^[_a-z0-9-]+(\.[_a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,4})$") Then
                    'verificar emails
                End If

                Return itemValue
            Else
                Return itemValue
            End If
        End If
    End Function

    ''' <summary>
    ''' newValue starts as the input, so a False result leaves it unchanged. With prefix P and step
    ''' mapping 15→88, "P15%%" yields "P88%%" and True; the "%%" suffix is stripped for the number
    ''' check and appended again.
    ''' </summary>
    Private Function ReplaceStepPrefix(ByVal itemValue As String, ByVal prefixo As String, ByVal mappingInfo As ImportMapping, ByRef newValue As String) As Boolean
        newValue = itemValue
        Dim sufixo As String = String.Empty
        If itemValue.StartsWith(prefixo) Then
            Dim idEtapaStr As String = itemValue.Replace(prefixo, String.Empty)
            If idEtapaStr.Contains("%%") Then
                idEtapaStr = idEtapaStr.Replace("%%", String.Empty)
                sufixo = "%%"
            End If
            If IsNumeric(idEtapaStr) AndAlso
                mappingInfo.ExistsMappedValue(TipoMapeamento.Etapa, idEtapaStr) Then
                newValue = $"{prefixo}{mappingInfo.GetMappedValue(TipoMapeamento.Etapa, idEtapaStr)}{sufixo}"
                Return True
            End If
        End If
        Return False
    End Function

    Public Function ReplaceActivityIds(ByVal conteudo As String, mappingInfo As ImportMapping) As String
        Return ReplaceActivityIds(conteudo, mappingInfo, Nothing, New ImportResult)
    End Function
    ''' <summary>
    ''' Runs three passes: "%%[n]%%" tokens, then "#EXEC[n]" tokens, then module path names for
    ''' every mapped activity. Blank input is returned as given.
    ''' </summary>
    Public Function ReplaceActivityIds(ByVal conteudo As String, mappingInfo As ImportMapping, controlName As String, ByRef impResult As ImportResult) As String
        If String.IsNullOrWhiteSpace(conteudo) Then Return conteudo
        Dim iniPosition As Integer = 0

        While conteudo.IndexOf("%%[", iniPosition) <> -1
            Dim stringorigtoreplace As String = Text.GetEnclosedContent(conteudo, "%%[", "%%", iniPosition, True)
            Dim origId As String = Text.GetEnclosedContent(stringorigtoreplace, "%%[", "]", 0, False)
            If IsNumeric(origId) Then
                ' With 12→57, "%%[12]%%" becomes "%%[57]%%". Then every "_12/" in the whole text
                ' becomes "_57/". String.Replace covers every copy of the token at once.
                conteudo = conteudo.Replace(stringorigtoreplace, ReplaceMappedValue(stringorigtoreplace, False, mappingInfo, controlName, impResult))
                If mappingInfo.ExistsMappedValue(TipoMapeamento.Atividade, origId) Then
                    Dim origidstr As String = $"_{origId}/"
                    Dim newidstr As String = $"_{mappingInfo.GetMappedValue(TipoMapeamento.Atividade, origId)}/"
                    conteudo = conteudo.Replace(origidstr, newidstr)
                End If
            End If
            ' The next search starts past the marker just handled, so the loop moves forward
            ' through the text.
            iniPosition = conteudo.IndexOf("%%[", iniPosition) + 5
        End While
        iniPosition = 0

        ' Same as the first pass, but these tokens end at "]" rather than at "%%".
        While conteudo.IndexOf("#EXEC[", iniPosition) <> -1
            Dim stringorigtoreplace As String = Text.GetEnclosedContent(conteudo, "#EXEC[", "]", iniPosition, True)
            Dim origId As String = Text.GetEnclosedContent(stringorigtoreplace, "#EXEC[", "]", 0, False)
            If IsNumeric(origId) Then
                conteudo = conteudo.Replace(stringorigtoreplace, ReplaceMappedValue(stringorigtoreplace, False, mappingInfo, controlName, impResult))
                If mappingInfo.ExistsMappedValue(TipoMapeamento.Atividade, origId) Then
                    Dim origidstr As String = $"_{origId}/"
                    Dim newidstr As String = $"_{mappingInfo.GetMappedValue(TipoMapeamento.Atividade, origId)}/"
                    conteudo = conteudo.Replace(origidstr, newidstr)
                End If
            End If
            iniPosition = conteudo.IndexOf("#EXEC[", iniPosition) + 5
        End While

        Dim allOldNewValues = mappingInfo.ListAllKeys(Importacao.TipoMapeamento.Atividade)
        For Each key In allOldNewValues.Keys
            conteudo = ReplaceModuleXPATHS(conteudo, key, allOldNewValues(key))
        Next
        Return conteudo
    End Function

    Private Function ReplaceModuleXPATHS(baseString As String, oldId As String, newId As String) As String
        If baseString Is Nothing Then Return String.Empty
        ' (?!\d) stops an old ID from matching inside a longer one. With 12→57, "WEBSERVICE_12"
        ' becomes "WEBSERVICE_57", but "WEBSERVICE_123" is left alone.
        Dim result = Regex.Replace(baseString, $"WEBSERVICE_{oldId}(?!\d)", $"WEBSERVICE_{newId}")
        result = Regex.Replace(result, $"PROCEDURE_{oldId}(?!\d)", $"PROCEDURE_{newId}")
        result = Regex.Replace(result, $"PROCEXEC_{oldId}(?!\d)", $"PROCEXEC_{newId}")
        Return Regex.Replace(result, $"RESTAPI_{oldId}(?!\d)", $"RESTAPI_{newId}")
    End Function

    ''' <summary>
    ''' An original ID of 0 (Nothing for Integer) returns 0. When mapping under the given type
    ''' yields 0, the profile mapping is tried instead.
    ''' </summary>
    Private Function GetMappedItemId(ByVal mappingInfo As ImportMapping, ByVal tipoObjeto As Importacao.TipoMapeamento, ByVal idOriginal As Integer) As Integer
        If idOriginal = Nothing Then Return Nothing
        Dim mappedId As Integer = mappingInfo.GetMappedValue(tipoObjeto, idOriginal)
        If mappedId = 0 Then
            mappedId = mappingInfo.GetMappedValue(Importacao.TipoMapeamento.Perfil, idOriginal)
        End If
        Return mappedId
    End Function

    ''' <summary>
    ''' GetList and GetArray return Nothing instead of an empty collection, so callers must test for
    ''' Nothing before using the result.
    ''' </summary>
    Private Function GetList(Of T)(ByVal baselist As IEnumerable(Of T)) As List(Of T)
        If baselist IsNot Nothing AndAlso baselist.Any Then
            Return baselist.ToList
        Else
            Return Nothing
        End If
    End Function
    Private Function GetArray(Of T)(ByVal baselist As IEnumerable(Of T)) As T()
        If baselist IsNot Nothing AndAlso baselist.Any Then
            Return baselist.ToArray
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Makes a deep copy by a Json.NET round trip, so only what Json.NET serializes is carried
    ''' over.
    ''' </summary>
    Private Function CloneObject(Of T)(baseObj As T) As T
        Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(baseObj))
    End Function

End Module
