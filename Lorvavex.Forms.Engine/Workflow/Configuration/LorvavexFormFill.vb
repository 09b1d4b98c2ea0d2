' Reads and writes the form-fill settings of a workflow activity, which are kept as JSON under the
' "formConfig" key of the activity's configuration. GetFormFillConfig turns that JSON into a
' FormWorkflowConfig, while IsFormFill only checks that the key holds some text.
' SaveActivityConfig syncs the activity's outputs with the save captions of the form's last
' published version, then stores the JSON and records the link between the activity and the form.
' The dependency functions load the stored config by activity id and list the data sources of the
' last published form; the external listing also walks child-form fields recursively.
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox.ControlDefinitions

Namespace Workflow.Configuration
    Public Module LorvavexFormFill
        Public Function IsFormFill(atvInfo As Atividade) As Boolean
            ' A blank or missing "formConfig" value means the activity is not a form fill; the
            ' JSON is not parsed here.
            Return Not String.IsNullOrWhiteSpace(atvInfo.LeConfiguracao(Of String)("formConfig", ""))
        End Function

        Public Function GetPKAttachmentPath(config As FormWorkflowConfig) As String
            Dim allFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(Management.PublishedForm.GetLastPublished(config.FormAlias), False)
            Dim pkField = allFields.GetIdConfig()
            Return $"{GetAttAlias(config)}/Item/@{pkField.Apelido}"
        End Function

        Public Function GetAttAlias(config As FormWorkflowConfig) As String
            ' A blank or whitespace attachment alias falls back to the form alias.
            If String.IsNullOrWhiteSpace(config.AttachmentAlias) Then Return config.FormAlias
            Return config.AttachmentAlias
        End Function

        ''' <summary>
        ''' Builds the same path as the FormWorkflowConfig overload, here for message configs.
        ''' </summary>
        Public Function GetPKAttachmentPath(config As FormMessageConfig) As String
            Dim allFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(Management.PublishedForm.GetLastPublished(config.FormAlias), False)
            Dim pkField = allFields.GetIdConfig()
            Return $"{GetAttAlias(config)}/Item/@{pkField.Apelido}"
        End Function

        Public Function GetAttAlias(config As FormMessageConfig) As String
            If String.IsNullOrWhiteSpace(config.AttachmentAlias) Then Return config.FormAlias
            Return config.AttachmentAlias
        End Function

        Public Function GetFormFillConfig(atvInfo As Atividade) As FormWorkflowConfig
            Dim jsonConfig = atvInfo.LeConfiguracao(Of String)("formConfig", "")

            Dim retValue As FormWorkflowConfig
            ' With no stored JSON, a new default config is returned instead of deserializing.
            If String.IsNullOrWhiteSpace(jsonConfig) Then

                retValue = New FormWorkflowConfig
            Else
                retValue = JsonConvert.DeserializeObject(Of FormWorkflowConfig)(jsonConfig)
            End If


            Return retValue
        End Function

        Public Sub SaveActivityConfig(atvInfo As Atividade, config As FormWorkflowConfig)
            Dim formExecConfig As FormExecConfig = Engine.Configuration.ConfigurationManager.GetExecConfiguration(Management.PublishedForm.GetLastPublished(config.FormAlias))

            ' The desired outputs are keyed by value: "OK" is always added, and "SAVE" only when
            ' partial save is allowed. Captions come from the published exec config, falling back
            ' to "OK" and to the glossary text "partial".
            Dim outputs As New Dictionary(Of String, String)
            If formExecConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(formExecConfig.SaveText) Then
                outputs.Add("OK", formExecConfig.SaveText)
            Else
                outputs.Add("OK", "OK")
            End If


            If config.AllowPartialSave Then
                If formExecConfig IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(formExecConfig.PartialSaveText) Then
                    outputs.Add("SAVE", formExecConfig.PartialSaveText)
                Else
                    outputs.Add("SAVE", Management.MngGlossary.GetText("partial"))
                End If
            End If

            ' ListSaidas may return Nothing, so an empty list keeps the matching and delete loops
            ' below working.
            Dim actualOutputs = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.ListSaidas(atvInfo.Id)
            If actualOutputs Is Nothing Then actualOutputs = New List(Of AtividadeSaida)

            Dim keyOk As String = String.Empty

            For Each o In outputs

                Dim out = actualOutputs.Where(Function(s) s.Valor = o.Key).Select(Function(s) s).FirstOrDefault
                ' When no output has the value "OK" and the activity has exactly one output, that
                ' output is treated as belonging to an older activity. It is relabelled to "OK",
                ' and its Identifier is kept in keyOk so the cleanup loop spares it.
                If out Is Nothing AndAlso o.Key = "OK" AndAlso actualOutputs.Count = 1 Then
                    'VERIFICA SE É ATIVIDADE ANTIGA SEM SELEÇÃO DE AÇÃO
                    out = actualOutputs.First
                    out.Valor = o.Key
                    keyOk = out.Identifier
                End If
                ' A matched output only gets its caption updated; a desired output with no match
                ' is created with a fresh GUID identifier.
                If out IsNot Nothing Then
                    out.Titulo = o.Value
                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.UpdateSaida(out)
                Else
                    Dim saida As New AtividadeSaida With {
                        .Atividade = atvInfo,
                        .Identifier = Guid.NewGuid.ToString(),
                        .Titulo = o.Value,
                        .Valor = o.Key
                    }
                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.CreateSaida(saida)
                End If
            Next
            ' Deletes every existing output whose value is not in the desired set, except the
            ' relabelled one. For example, a "SAVE" output is removed once AllowPartialSave is
            ' turned off.
            For Each oa In actualOutputs.Where(Function(m) Not m.Identifier.Equals(keyOk) AndAlso Not outputs.ContainsKey(m.Valor))
                DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.DeleteSaida(oa.Id)
            Next

            ' The config is stored only after the outputs are synced. The activity-form link is
            ' then updated and saved with a fixed identifier string.
            atvInfo.GravaConfiguracao("formConfig", JsonConvert.SerializeObject(config))
            Tools.UpdateWorkflowActivity(atvInfo, config.FormAlias, config.AttachmentAlias, config.FormFillOnly)
            Dim targetForm = Management.FormManagement.GetByAlias(config.FormAlias)
            Management.FormWorkflow.Save(atvInfo.Id, targetForm.Id, targetForm.Apelido, "08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
        End Sub

        ''' <summary>
        ''' Returns Nothing rather than an empty list when nothing is found. Entries are formatted
        ''' "source title [provider title]: dependency".
        ''' </summary>
        Public Function GetExternalDependencies(activityId As Integer) As IEnumerable(Of String)
            Dim formFillConfig = GetFormFillConfig(DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(activityId))
            Dim retValue As New List(Of String)
            UpdateFormDependencies(formFillConfig.FormAlias, retValue, 1)

            Return If(retValue.Any, retValue, Nothing)
        End Function


        Private Sub UpdateFormDependencies(formAlias As String, ByRef retValue As List(Of String), depth As Integer)
            Dim targetPublished = Management.PublishedForm.GetLastPublished(formAlias)
            ' Starting from depth 1, recursion stops at depth 5, so at most four form levels are
            ' scanned. It also stops when the alias has no published version.
            If depth >= 5 OrElse targetPublished Is Nothing Then Exit Sub
            Dim sources = Engine.Configuration.ConfigurationManager.GetDataSourcesConfig(targetPublished)
            If sources IsNot Nothing AndAlso sources.Any Then
                For Each s In sources
                    Dim provider As DataSourceProvider = Management.FormsDataSources.GetProvider(s.Provider)
                    Dim dep = provider.GetExternalDependency(s)
                    If Not String.IsNullOrWhiteSpace(dep) Then
                        Dim itemRet = $"{s.Title} [{provider.Title}]: {dep}"
                        ' The Contains check keeps duplicates out when several forms share a data
                        ' source.
                        If Not retValue.Contains(itemRet) Then retValue.Add(itemRet)
                    End If
                Next

            End If

            Dim formChild As ControlProviderBase = Management.FormModule.GetModule("D7BBE01D-A427-42EA-9486-9E609E33C932")


            ' Selects fields whose ModuleIdentifier matches, ignoring case, the same module
            ' identifier used to fetch formChild. Each such field's config names a child form.
            For Each config In Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(targetPublished, False).Where(Function(f) f.ModuleIdentifier.Equals("D7BBE01D-A427-42EA-9486-9E609E33C932", StringComparison.OrdinalIgnoreCase)).Select(Function(f) f)
                Dim controlConfig = DirectCast(formChild.GetFieldConfig(config), ZFormChild.Configuration)
                Dim itemRet As String = $"{formChild.Titulo}: {controlConfig.ChildFormAlias}"
                ' Recursion happens only for newly added entries, which stops endless loops when
                ' child forms reference each other.
                If Not retValue.Contains(itemRet) Then
                    retValue.Add(itemRet)
                    UpdateFormDependencies(controlConfig.ChildFormAlias, retValue, depth + 1)
                End If
            Next

        End Sub

        Public Function GetInternalDependencies(activityId As Integer) As IEnumerable(Of String)
            ' Unlike the external listing, only the activity's own form is scanned, with no
            ' child-form recursion and no duplicate filtering.
            Dim srcs = Engine.Configuration.ConfigurationManager.GetDataSourcesConfig(Management.PublishedForm.GetLastPublished(GetFormFillConfig(DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(activityId)).FormAlias))
            Dim retValue As New List(Of String)
            If srcs IsNot Nothing Then
                For Each s In srcs
                    Dim provider As DataSourceProvider = Management.FormsDataSources.GetProvider(s.Provider)
                    Dim dep = provider.GetInternalDependency(s)
                    If Not String.IsNullOrWhiteSpace(dep) Then retValue.Add($"{s.Title} [{provider.Title}]: {dep}")
                Next
            End If

            Return If(retValue.Any, retValue, Nothing)
        End Function
    End Module
End Namespace
