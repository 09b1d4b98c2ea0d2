' Turns a form configuration into runnable artifacts: it validates the configuration, generates a
' VB data-access source from a resource template and compiles it, and writes ASCX markup files for
' the form and its grid view. Publish and CompileTestVersion both follow the same order: hierarchy
' update, CRUD generation and compile, control file, then grid control file. A later step runs
' only when the earlier one succeeded. Class names and control file paths both come from
' GetClassName, so a form alias and version always map to the same compiled class and files.
' Several module helpers pass HTML text through a chain of string rewrites, and UpdateCFLR
' normalises line breaks after most of them.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Enums
Imports Lorvavex.Forms.Toolbox

Namespace FormsCompiler

    Public Module CompilerTools

        ''' <summary>
        ''' Selects the prefix or suffix GetClassName puts around the shared "F{alias}_V{version}"
        ''' base name; Generic adds nothing.
        ''' </summary>
        Public Enum ClassNameType
            Generic
            [Object]
            CRUD
            Control
            GridControl
        End Enum

        ''' <summary>
        ''' Returns validation messages followed by database action messages, but the database step
        ''' is reached only when validation reports success.
        ''' </summary>
        Public Function GetActions(ByVal formConfig As FormularioConfig) As CompilerReturn
            ' The configuration is saved here only when SyncDeletedControls reports that it
            ' changed something.
            If ConfigurationManager.SyncDeletedControls(formConfig, Nothing) Then Forms.Management.FormConfigManager.Save(formConfig)

            Dim compileReturn As CompilerReturn = ValidateConfigs(formConfig)
            If Not compileReturn.IsSuccess Then Return compileReturn

            ' The database messages are appended to the validation result, so the validation
            ' success message stays first in the list.
            Dim dbCompileReturn As CompilerReturn = DatabaseTools.GetDataBaseActions(formConfig)
            compileReturn.ReturnMessages.AddRange(dbCompileReturn.ReturnMessages)
            Return compileReturn
        End Function

        ''' <summary>
        ''' Builds the .ascx path from the form's controls folder and the class name. For alias
        ''' "Orders", version 3 and a grid control, the file name is "FOrders_V003_GRID.ascx";
        ''' otherwise it is "FOrders_V003.ascx".
        ''' </summary>
        Public Function GetControlPath(ByVal formId As Integer, ByVal formAlias As String, ByVal versionId As Integer, ByVal getRelativeAddress As Boolean, ByVal isGridControl As Boolean) As String
            If isGridControl Then
                Return String.Format("{0}{1}.ascx", FormManagement.GetFormControlsPath(formId, getRelativeAddress), GetClassName(formAlias, versionId, CompilerTools.ClassNameType.GridControl))
            Else
                Return String.Format("{0}{1}.ascx", FormManagement.GetFormControlsPath(formId, getRelativeAddress), GetClassName(formAlias, versionId, CompilerTools.ClassNameType.Generic))
            End If
        End Function

        ''' <summary>
        ''' Rebuilds missing runtime artifacts of an already published version from the sources
        ''' stored with it, so nothing is regenerated from the current configuration. If the
        ''' published version is not found, nothing happens.
        ''' </summary>
        Public Sub EnforceCodeCompiled(ByVal formId As Integer, ByVal version As Integer)
            Dim publishedFormInfo = Forms.Management.PublishedForm.GetInfo(formId, version)
            If publishedFormInfo IsNot Nothing Then
                If Not CodeCompiler.IsCompiled(GetClassName(publishedFormInfo.Apelido, version, CompilerTools.ClassNameType.Generic)) Then
                    CodeCompiler.CompileCRUD(GetClassName(publishedFormInfo.Apelido, version, CompilerTools.ClassNameType.Generic), publishedFormInfo.CRUDSource)
                End If

                ' Each control file is rewritten from its stored markup only when it is absent; an
                ' existing file is left as it is.
                If Not Files.FileExists(GetControlPath(publishedFormInfo.FormId, publishedFormInfo.Apelido, publishedFormInfo.Version, False, False)) Then
                    WriteControlFile(publishedFormInfo.FormId, publishedFormInfo.Apelido, publishedFormInfo.Version, publishedFormInfo.ControlUI, False)
                End If

                If Not Files.FileExists(GetControlPath(publishedFormInfo.FormId, publishedFormInfo.Apelido, publishedFormInfo.Version, False, True)) Then
                    WriteControlFile(publishedFormInfo.FormId, publishedFormInfo.Apelido, publishedFormInfo.Version, publishedFormInfo.GRIDControlUI, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces a control file with new markup and returns False after raising a monitoring
        ''' event when the write reports an error.
        ''' </summary>
        Private Function WriteControlFile(ByVal formId As Integer, ByVal formAlias As String, ByVal version As Integer, ByVal UICode As String, ByVal isGridControl As Boolean) As Boolean
            ' The controls folder is created first so that the write has a directory to land in.
            Folders.Create(FormManagement.GetFormControlsPath(formId, False), Nothing)

            Dim ctrlPath = GetControlPath(formId, formAlias, version, False, isGridControl)
            Dim errDel As String = Nothing
            ' The delete error in errDel is never read, so the result depends only on the write
            ' that follows.
            Files.DeleteFile(ctrlPath, errDel)
            Dim errFW As String = Nothing
            Files.WriteFile(ctrlPath, UICode, errFW, Encoding.UTF8)
            ' A non-blank errFW is the failure signal here; WriteFile's own return value is not
            ' used.
            If Not String.IsNullOrWhiteSpace(errFW) Then
                Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Forms.Publish", errFW, 111000, Nothing)
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Compiles the working copy as version 0, so a test build never uses the numbered names
        ''' that published versions get.
        ''' </summary>
        Public Function CompileTestVersion(ByVal formConfig As FormularioConfig) As Boolean
            ConfigurationManager.UpdateControlsHierarchy(formConfig)
            If Not CodeCompiler.NeedsRecompile(formConfig) Then Return True

            Dim tmpCrudSource As String = GenerateCRUDSource(formConfig, 0)
            If Not CodeCompiler.CompileCRUD(GetClassName(formConfig.Apelido, 0, CompilerTools.ClassNameType.Generic), tmpCrudSource) Then Return False

            Dim ctrlContent = GenerateControlUI(formConfig, 0)
            If Not WriteControlFile(formConfig.Id, formConfig.Apelido, 0, ctrlContent, False) Then Return False

            ctrlContent = GenerateGridControlUI(formConfig, 0)
            If Not WriteControlFile(formConfig.Id, formConfig.Apelido, 0, ctrlContent, True) Then Return False

            ' The hash is saved only after all three artifacts succeed, so a failed run is retried
            ' on the next call.
            CodeCompiler.SaveHash(formConfig)
            Return True
        End Function

        ''' <summary>
        ''' Publishes a new version: the database changes come first, then CRUD and control
        ''' generation under the version number from PreparePublish. CompletePublish runs only after
        ''' all of these have succeeded.
        ''' </summary>
        Public Function Publish(ByVal formConfig As FormularioConfig, ByVal deleteFields As IEnumerable(Of String)) As CompilerReturn
            Try
                ConfigurationManager.UpdateControlsHierarchy(formConfig)
                Dim publishReturn As CompilerReturn = DatabaseTools.DBPublish(formConfig, deleteFields)
                ' If the database step fails, nothing is prepared or compiled, and its messages
                ' are returned as they stand.
                If Not publishReturn.IsSuccess Then Return publishReturn

                ' PreparePublish supplies the version number that every generated name in this
                ' method depends on.
                Dim publishing As Forms.Objects.PublishedForm = Forms.Management.PublishedForm.PreparePublish(formConfig)
                publishing.CRUDSource = GenerateCRUDSource(formConfig, publishing.Version)
                If CodeCompiler.CompileCRUD(GetClassName(formConfig.Apelido, publishing.Version, CompilerTools.ClassNameType.Generic), publishing.CRUDSource) Then
                    publishReturn.AddMessage(MngGlossary.GetText("msgcrudsuccess"), CompilerReturn.CompileMessage.MessageType.Success)
                Else
                    publishReturn.AddMessage(MngGlossary.GetText("errcrud"), CompilerReturn.CompileMessage.MessageType.Error)
                    Return publishReturn
                End If

                publishing.ControlUI = GenerateControlUI(formConfig, publishing.Version)
                Dim publishOK As Boolean = True
                ' The grid control is generated and written only if the main control file was
                ' written.
                publishOK = WriteControlFile(publishing.FormId, publishing.Apelido, publishing.Version, publishing.ControlUI, False)
                If publishOK Then
                    publishing.GRIDControlUI = GenerateGridControlUI(formConfig, publishing.Version)
                    publishOK = WriteControlFile(publishing.FormId, publishing.Apelido, publishing.Version, publishing.GRIDControlUI, True)
                End If

                If publishOK Then
                    publishReturn.AddMessage(MngGlossary.GetText("msgfrontsuccess"), CompilerReturn.CompileMessage.MessageType.Success)
                Else
                    publishReturn.AddMessage(MngGlossary.GetText("errfront"), CompilerReturn.CompileMessage.MessageType.Error)
                    Return publishReturn
                End If

                ' Up to here a failure returns without completing the publish, even though the
                ' database step has already run.
                Forms.Management.PublishedForm.CompletePublish(publishing)
                publishReturn.AddMessage(String.Format(MngGlossary.GetText("msgreleaseok"), publishing.Version), CompilerReturn.CompileMessage.MessageType.Success)

                ' These follow-up calls run after the publish is complete and add no messages to
                ' the result.
                Compatibility.Export.CheckExportCompatibleElements(publishing)
                Workflow.Configuration.Tools.UpdateFormDefinitions(publishing.Apelido)

                Return publishReturn
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Forms.Publish", ex.ToString, 111000, Nothing)
                Dim compileReturn As New CompilerReturn
                compileReturn.AddMessage(MngGlossary.GetText("errformcompile"), CompilerReturn.CompileMessage.MessageType.Error)
                Return compileReturn
            End Try
        End Function

#Region " Compile Methods "

        ''' <summary>
        ''' Collects every problem it finds instead of stopping at the first one. Only a blank
        ''' Configuration ends the checks early. It also rewrites FormLayout through FixHTMLContent
        ''' and saves the form, so callers see the normalised layout.
        ''' </summary>
        Private Function ValidateConfigs(ByRef formConfig As FormularioConfig) As CompilerReturn
            Dim compilerReturn As New CompilerReturn
            Try
                If String.IsNullOrWhiteSpace(formConfig.FormLayout) Then
                    compilerReturn.AddMessage(MngGlossary.GetText("errlayoutmissing"), CompilerReturn.CompileMessage.MessageType.Error)
                Else
                    ' The layout is normalised before it is parsed further below, and the
                    ' normalised text is what gets saved.
                    formConfig.FormLayout = HTMLTools.FixHTMLContent(formConfig.FormLayout)
                End If

                If String.IsNullOrWhiteSpace(formConfig.Configuration) Then
                    compilerReturn.AddMessage(MngGlossary.GetText("configmissing"), CompilerReturn.CompileMessage.MessageType.Error)
                    ' The field checks below all need the parsed configuration, so they cannot run
                    ' without it.
                    Return compilerReturn
                End If

                Dim fieldConfigs = ConfigurationManager.GetFieldsConfiguration(formConfig, False)

                ' One error per field with no alias, identified by its Identifier because there is
                ' no alias to show.
                For Each item In fieldConfigs.Where(Function(f) String.IsNullOrWhiteSpace(f.Apelido)).Select(Function(f) f)
                    compilerReturn.AddMessage(String.Format(MngGlossary.GetText("erraliasmissing"), item.Identifier), CompilerReturn.CompileMessage.MessageType.Error)
                Next

                Dim LayoutHTML = HTMLTools.NewAgilityEditor(True)
                LayoutHTML.LoadHtml(formConfig.FormLayout)
                ' Layout elements that have both a moditemid attribute and an id must each match a
                ' configured field Identifier; the match is case-sensitive.
                Dim nodes = LayoutHTML.DocumentNode.Descendants().Where(Function(n) Not String.IsNullOrWhiteSpace(n.GetAttributeValue("moditemid", "")) AndAlso Not String.IsNullOrWhiteSpace(n.Id)).ToArray()
                For Each node In nodes
                    ' A matching field means the node is fine; only unmatched nodes get the
                    ' errcfgmissing message.
                    If Not fieldConfigs.Where(Function(f) f.Identifier.Equals(node.Id)).Select(Function(f) f).FirstOrDefault() Is Nothing Then Continue For
                    compilerReturn.AddMessage(String.Format(MngGlossary.GetText("errcfgmissing"), node.Id), CompilerReturn.CompileMessage.MessageType.Error)
                Next

                ' Duplicate aliases are found case-insensitively, and one error is reported per
                ' group in lower case; for example "Name" and "NAME" give one error for "name".
                For Each item In fieldConfigs.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Apelido)).Select(Function(f) f.Apelido.ToLower()).Distinct()
                    If fieldConfigs.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Apelido) AndAlso f.Apelido.Equals(item, StringComparison.InvariantCultureIgnoreCase)).Select(Function(f) f.Apelido).Count() <> 1 Then
                        compilerReturn.AddMessage(String.Format(MngGlossary.GetText("erraliasdup"), item), CompilerReturn.CompileMessage.MessageType.Error)
                    End If
                Next

                For Each item In fieldConfigs
                    ' A field whose module cannot be found is reported and skipped, because
                    ' ValidateConfig needs the module.
                    Dim moduleCfg As Providers.ControlProviderBase = Forms.Management.FormModule.GetModule(item.ModuleIdentifier)
                    If moduleCfg Is Nothing Then
                        compilerReturn.AddMessage(String.Format(MngGlossary.GetText("errctrltype"), item.ModuleName, item.ModuleIdentifier), CompilerReturn.CompileMessage.MessageType.Error)
                        Continue For
                    Else
                        If Not moduleCfg.ValidateConfig(item) Then compilerReturn.AddMessage(String.Format(MngGlossary.GetText("errctrlcfg"), item.Apelido, item.Identifier), CompilerReturn.CompileMessage.MessageType.Error)
                    End If
                Next

                Dim datasources = ConfigurationManager.GetDataSourcesConfig(formConfig)

                ' A null or empty data source list skips all data source checks.
                If datasources IsNot Nothing AndAlso datasources.Any Then
                    For Each element In datasources
                        Dim dsProvider = FormsDataSources.GetProvider(element.Provider)
                        If dsProvider Is Nothing Then
                            compilerReturn.AddMessage(String.Format(MngGlossary.GetText("errdatasource"), element.Title), CompilerReturn.CompileMessage.MessageType.Error)
                        ElseIf element.FieldDependencies IsNot Nothing AndAlso element.FieldDependencies.Keys.Count > 0 Then
                            For Each dependency In element.FieldDependencies.Keys
                                Dim dependencyName As String = dependency
                                ' A dependency key ending in "|TXT" refers to the field named
                                ' before the last pipe; for example, "City|TXT" is checked as
                                ' "City".
                                If dependencyName.EndsWith("|TXT") Then dependencyName = dependencyName.Substring(0, dependencyName.LastIndexOf("|"))
                                If Not fieldConfigs.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Apelido) AndAlso f.Apelido.Equals(dependencyName, StringComparison.InvariantCultureIgnoreCase)).Select(Function(f) f).Any Then
                                    compilerReturn.AddMessage(String.Format(MngGlossary.GetText("errdsdep"), element.Title, dependencyName), CompilerReturn.CompileMessage.MessageType.Error)
                                End If
                            Next
                        End If

                        ' An unused data source is a warning, not an error, so it does not make
                        ' IsSuccess false.
                        If Not IsInUse(element.Identifier, fieldConfigs) Then
                            compilerReturn.AddMessage(String.Format(MngGlossary.GetText("msgnodsuse"), element.Title), CompilerReturn.CompileMessage.MessageType.Warning)
                        End If
                    Next
                End If

                ' Only forms with a publish date are compared with their last published version,
                ' and an identical configuration gives a warning only.
                If formConfig.DataPublicacao.HasValue Then
                    Dim lastPublished As Forms.Objects.PublishedForm = Forms.Management.PublishedForm.GetLastPublished(formConfig.Apelido)
                    If lastPublished IsNot Nothing Then
                        If IsEqual(formConfig.FormLayout, lastPublished.FormLayout) AndAlso IsEqual(formConfig.Configuration, lastPublished.Configuration) AndAlso IsEqual(formConfig.DataSources, lastPublished.DataSources) AndAlso IsEqual(formConfig.ExecConfig, lastPublished.ExecConfig) Then
                            compilerReturn.AddMessage(String.Format(MngGlossary.GetText("noconfigchanges"), lastPublished.Version), CompilerReturn.CompileMessage.MessageType.Warning)
                        End If
                    End If
                End If

                ' The save happens whether or not errors were recorded; it is skipped only when an
                ' exception was thrown first.
                Forms.Management.FormConfigManager.Save(formConfig)
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Forms.Validation", ex.ToString, 111000, Nothing)
                compilerReturn.AddMessage(MngGlossary.GetText("errformvalidation"), CompilerReturn.CompileMessage.MessageType.Error)
            End Try

            ' The success message is added only when no error has been recorded.
            If compilerReturn.IsSuccess Then
                compilerReturn.AddMessage(MngGlossary.GetText("msgvalidationsuccess"), CompilerReturn.CompileMessage.MessageType.Success)
            End If

            Return compilerReturn
        End Function

        ''' <summary>
        ''' Two blank values are treated as equal, so Nothing and "  " match, while one blank and
        ''' one non-blank value never do. Otherwise, the strings' hash codes are compared.
        ''' </summary>
        Private Function IsEqual(ByVal value1 As String, ByVal value2 As String) As Boolean
            If String.IsNullOrWhiteSpace(value1) AndAlso String.IsNullOrWhiteSpace(value2) Then
                Return True
            ElseIf String.IsNullOrWhiteSpace(value1) OrElse String.IsNullOrWhiteSpace(value2) Then
                Return False
            Else
                Return value1.GetHashCode = value2.GetHashCode
            End If
        End Function

        ''' <summary>
        ''' A data source counts as used when any dependency property of any field contains its
        ''' identifier between pipes; for example, "DS1" matches "|DS1|" but not "|DS10|".
        ''' </summary>
        Private Function IsInUse(ByVal dsIdentifier As String, ByVal fieldConfigs As IEnumerable(Of ControlConfig)) As Boolean
            For Each field In fieldConfigs
                For Each fldName In Constantes.DependencyFieldNames
                    If field.GetPropertyValue(Of String)(fldName, String.Empty).Contains(String.Format("|{0}|", dsIdentifier)) Then Return True
                Next
            Next

            Return False
        End Function

        ''' <summary>
        ''' Example: alias "Orders" with version 3 gives the base "FOrders_V003", which becomes
        ''' "OBJ_FOrders_V003" or "CRUD_FOrders_V003" for those types. The "000" format pads to at
        ''' least three digits, so version 1234 gives "V1234".
        ''' </summary>
        Friend Function GetClassName(ByVal tablename As String, ByVal version As Integer, Optional ByVal cntype As ClassNameType = ClassNameType.Generic) As String
            Dim baseName As String = String.Format("F{0}_V{1}", tablename, version.ToString("000"))
            Select Case cntype
                Case ClassNameType.Object
                    Return String.Format("OBJ_{0}", baseName)
                Case ClassNameType.CRUD
                    Return String.Format("CRUD_{0}", baseName)
                Case ClassNameType.Control
                    Return String.Format("CONTROL_{0}", baseName)
                Case ClassNameType.GridControl
                    Return String.Format("{0}_GRID", baseName)
                Case Else
                    Return baseName
            End Select
        End Function

        ''' <summary>
        ''' Fills the CRUDSource.res template. The ID, user ID, GUID and parent GUID fields are
        ''' written into their own placeholders and taken out of the list, and every remaining field
        ''' that is a database field becomes a property declaration.
        ''' </summary>
        Friend Function GenerateCRUDSource(ByVal formConfig As FormularioConfig, ByVal versionId As Integer) As String
            Dim crudSrc As String = ResourceReader.ReadResourceContent("CRUDSource.res")

            crudSrc = crudSrc.Replace("##TABLENAME##", formConfig.Apelido)
            crudSrc = crudSrc.Replace("##OBJCLASSNAME##", GetClassName(formConfig.Apelido, versionId, CompilerTools.ClassNameType.Object))
            crudSrc = crudSrc.Replace("##CRUDCLASSNAME##", GetClassName(formConfig.Apelido, versionId, CompilerTools.ClassNameType.CRUD))

            Dim fieldInfos = ConfigurationManager.GetFieldsConfiguration(formConfig, False).ToList()

            ' Each special field is removed from the working list after its placeholder is filled,
            ' so the loop below does not declare it a second time.
            Dim idField = fieldInfos.GetIdConfig()
            crudSrc = crudSrc.Replace("##PKFIELDNAME##", idField.Apelido)
            fieldInfos.Remove(idField)

            Dim userIdField = fieldInfos.GetUserIdConfig
            crudSrc = crudSrc.Replace("##USERFIELDNAME##", userIdField.Apelido)
            fieldInfos.Remove(userIdField)

            Dim guidField = fieldInfos.GetGUIDConfig()
            crudSrc = crudSrc.Replace("##GUIDFIELDNAME##", guidField.Apelido)
            fieldInfos.Remove(guidField)

            Dim parentGUIDField = fieldInfos.GetParentGUIDConfig()
            crudSrc = crudSrc.Replace("##PARENTGUIDFIELDNAME##", parentGUIDField.Apelido)
            fieldInfos.Remove(parentGUIDField)

            ' Declarations and the OnModelCreating override are built separately because they fill
            ' different placeholders in the template.
            Dim fldDeclarations As New StringBuilder
            Dim fldOverrides As New StringBuilder
            For Each fldInfo In fieldInfos
                Dim moduleSource As Providers.ControlProviderBase = Forms.Management.FormModule.GetModule(fldInfo.ModuleIdentifier)
                Dim typeBase = GetTypeProperty(fldInfo)
                ' Fields whose module is not a database field produce no property at all.
                If moduleSource.IsDBField Then
                    ' String properties stay non-nullable; other types get "?" so that an empty
                    ' database value can be held.
                    If fldInfo.IsIdField OrElse fldInfo.IsGUIDField OrElse fldInfo.IsParentGUIDField OrElse fldInfo.IsUserIdField OrElse typeBase = "String" Then
                        fldDeclarations.AppendLine(String.Format("    <Column(""{0}"")> Public Property {1}() As {2}", fldInfo.Apelido, fldInfo.Apelido, typeBase))
                    Else
                        fldDeclarations.AppendLine(String.Format("    <Column(""{0}"")> Public Property {1}() As {2}?", fldInfo.Apelido, fldInfo.Apelido, typeBase))

                        ' A Decimal with precision p other than 0 gets HasPrecision(18, p). When
                        ' the Precisao property is absent, p defaults to 2; for example, Precisao
                        ' 4 gives HasPrecision(18, 4).
                        If typeBase.Equals("Decimal") And fldInfo.GetPropertyValue(Of Integer)("Precisao", 2) <> 0 Then
                            ' The method header is written only before the first precision line,
                            ' so there is at most one override.
                            If fldOverrides.Length = 0 Then
                                fldOverrides.AppendLine("    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)")
                            End If
                            fldOverrides.AppendLine(String.Format("        modelBuilder.Entity(Of {0})().Property(Function(x) x.{1}).HasPrecision(18, {2})", GetClassName(formConfig.Apelido, versionId, CompilerTools.ClassNameType.Object), fldInfo.Apelido, fldInfo.GetPropertyValue(Of Integer)("Precisao", 2)))
                        End If
                    End If
                End If
            Next

            ' The body is closed only if it was opened; with no decimal precision, the placeholder
            ' becomes empty.
            If fldOverrides.Length > 0 Then
                fldOverrides.AppendLine("        MyBase.OnModelCreating(modelBuilder)")
                fldOverrides.AppendLine("    End Sub")
            End If

            crudSrc = crudSrc.Replace("##FORMFIELDS##", fldDeclarations.ToString())
            crudSrc = crudSrc.Replace("##CRUDCREATIONOVERRIDE##", fldOverrides.ToString())

            Return UpdateCFLR(crudSrc)
        End Function

        ''' <summary>
        ''' Maps a field's DBType to the VB type name used in the generated property.
        ''' </summary>
        Private Function GetTypeProperty(ByVal fldInfo As ControlConfig) As String
            ' A field flagged Sensivel is always declared as String, whatever its DBType. A
            ' missing DBType or an unknown one also falls back to String.
            If fldInfo.Sensivel OrElse String.IsNullOrEmpty(fldInfo.DBType) Then Return "String"

            Select Case fldInfo.DBType.ToLower
                Case "int"
                    Return "Int32"
                Case "decimal"
                    Return "Decimal"
                Case "bit"
                    Return "Boolean"
                Case "datetime", "smalldatetime", "datetimefull"
                    Return "System.DateTime"
                Case Else
                    Return "String"
            End Select
        End Function

        ''' <summary>
        ''' Builds the form's .ascx text from CONTROLUI.res. The layout goes through several steps
        ''' in turn: base layout, field image tags turned into control tags, section divs wrapped as
        ''' controls, tag and whitespace clean-up, hidden fields placed in front, and validators
        ''' last.
        ''' </summary>
        Friend Function GenerateControlUI(ByVal formConfig As FormularioConfig, ByVal versionId As Integer) As String
            Dim fieldInfos = ConfigurationManager.GetFieldsConfiguration(formConfig, False)

            ' Each module's declarations are added once; duplicates are compared
            ' case-insensitively, and the first spelling and order are kept.
            Dim distinctModuleIdentifiers As IEnumerable(Of String) = fieldInfos.Select(Function(c) c.ModuleIdentifier).Distinct()
            Dim distinctControlDeclarations As New List(Of String)
            For Each [module] In distinctModuleIdentifiers
                Dim ctrlCfg As Providers.ControlProviderBase = Forms.Management.FormModule.GetModule([module])
                For Each declaration In ctrlCfg.ControlDeclarations
                    If Not distinctControlDeclarations.Contains(declaration, StringComparer.InvariantCultureIgnoreCase) Then distinctControlDeclarations.Add(declaration)
                Next
            Next

            Dim controlUI As String = ResourceReader.ReadResourceContent("CONTROLUI.res")

            controlUI = controlUI.Replace("##FORMID##", formConfig.Id.ToString())
            controlUI = controlUI.Replace("##VERSION##", versionId.ToString())
            controlUI = controlUI.Replace("##CONTROLDECLARATIONS##", String.Join(vbCrLf, distinctControlDeclarations))

            ' ReplaceModuleTags must run before ReplaceSectionTags because a section's closing tag
            ' is placed by counting divs in the text as it then stands.
            Dim controls = GetBaseLayout(formConfig.FormLayout)
            controls = ReplaceModuleTags(controls, fieldInfos)
            controls = ReplaceSectionTags(controls, fieldInfos, 1)

            ' Converts "<br>" to "<br />" so that the two patterns below find it.
            controls = controls.Replace("<br>", "<br />")
            ' An &nbsp; followed only by whitespace before a <br /> is dropped, along with that
            ' whitespace.
            controls = Regex.Replace(controls, "(&nbsp;)\s*(<br \/>)", "<br />", RegexOptions.Multiline)
            ' Removes a trailing &nbsp; at the end of a line, together with the line breaks that
            ' follow it.
            controls = Regex.Replace(controls, "(&nbsp;)\s*$[\r\n]*", String.Empty, RegexOptions.Multiline)

            ' Hidden fields sit ahead of the layout inside the CONTROLS placeholder, because the
            ' layout contains no positions for them.
            controls = GetHiddenFieldTags(fieldInfos) & vbCrLf & UpdateCFLR(controls)
            controlUI = controlUI.Replace("##CONTROLS##", controls)

            ' Validators go into the finished template, which must therefore contain the
            ' VALIDATORS placeholder.
            controlUI = ReplaceValidators(fieldInfos, controlUI, formConfig.Id)

            ' Any lone CR left over becomes CRLF before UpdateCFLR collapses the repeated breaks.
            controlUI = controlUI.Replace(vbCr, vbCrLf)
            Return UpdateCFLR(controlUI)
        End Function

        ''' <summary>
        ''' Builds the grid-view .ascx from GRIDCONTROLUI.res. It has the same declarations and
        ''' validators as the form control, but the fields fill three placeholders instead of a
        ''' layout.
        ''' </summary>
        Friend Function GenerateGridControlUI(ByVal formConfig As FormularioConfig, ByVal versionId As Integer) As String
            Dim fieldInfos = ConfigurationManager.GetFieldsConfiguration(formConfig, False)

            Dim distinctModuleIdentifiers As IEnumerable(Of String) = fieldInfos.Select(Function(c) c.ModuleIdentifier).Distinct()
            Dim distinctControlDeclarations As New List(Of String)
            For Each [module] In distinctModuleIdentifiers
                Dim ctrlCfg As Providers.ControlProviderBase = Forms.Management.FormModule.GetModule([module])
                For Each declaration In ctrlCfg.ControlDeclarations
                    If Not distinctControlDeclarations.Contains(declaration, StringComparer.InvariantCultureIgnoreCase) Then distinctControlDeclarations.Add(declaration)
                Next
            Next

            Dim controlUI As String = ResourceReader.ReadResourceContent("GRIDCONTROLUI.res")

            controlUI = controlUI.Replace("##FORMID##", formConfig.Id.ToString())
            controlUI = controlUI.Replace("##VERSION##", versionId.ToString())
            controlUI = controlUI.Replace("##CONTROLDECLARATIONS##", String.Join(vbCrLf, distinctControlDeclarations))

            ' Hidden fields, grid-shown fields and the remaining fields go to separate
            ' placeholders, so each non-hidden field appears in exactly one of CONTROLS or
            ' UNUSEDCONTROLS.
            controlUI = controlUI.Replace("##HIDDENCONTROLS##", GetHiddenFieldTags(fieldInfos))
            controlUI = controlUI.Replace("##CONTROLS##", GetGridModuleTags(fieldInfos))
            controlUI = controlUI.Replace("##UNUSEDCONTROLS##", GetGridUnusedModuleTags(fieldInfos))

            controlUI = ReplaceValidators(fieldInfos, controlUI, formConfig.Id)

            Return UpdateCFLR(controlUI)
        End Function

        ''' <summary>
        ''' Emits one GRIDMODULE.res block per field whose module has ShowOnFormGrid set, in
        ''' ascending Order, with its title and control tag filled in.
        ''' </summary>
        Private Function GetGridModuleTags(ByVal fieldConfigs As IEnumerable(Of ControlConfig)) As String
            Dim moduleTags As StringBuilder = New StringBuilder
            Dim moduleDivStr As String = ResourceReader.ReadResourceContent("GRIDMODULE.res")
            ' Fields using the module identifier that GetHiddenFieldTags handles are left out
            ' here, because they are emitted through the HIDDENCONTROLS placeholder.
            For Each element In fieldConfigs.Where(Function(f) Not f.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).OrderBy(Function(f) f.Order)
                Dim mdlCfg = Forms.Management.FormModule.GetModule(element.ModuleIdentifier)
                If Not mdlCfg.ShowOnFormGrid Then Continue For

                Dim currDiv As String = moduleDivStr.Replace("##MODULEID##", element.Identifier)
                currDiv = currDiv.Replace("##CONTROLTITLE##", element.TituloOuApelido)

                Dim ctrlToolTag As String = mdlCfg.ControlTag
                ' A module can name a different module to render it in the grid, and only that
                ' module's ControlTag is used then.
                If Not String.IsNullOrWhiteSpace(mdlCfg.GridModuleIdentifier) Then
                    mdlCfg = Forms.Management.FormModule.GetModule(mdlCfg.GridModuleIdentifier)
                    ctrlToolTag = mdlCfg.ControlTag
                End If

                ' ControlTag is a format string whose {0} takes the field Identifier.
                currDiv = currDiv.Replace("##CONTROLTAG##", String.Format(ctrlToolTag, element.Identifier))

                moduleTags.AppendLine(currDiv)
            Next

            Return UpdateCFLR(moduleTags.ToString())
        End Function

        ''' <summary>
        ''' The complement of GetGridModuleTags: fields whose module is not shown on the grid still
        ''' get their opening and closing tags, indented by 16 spaces.
        ''' </summary>
        Private Function GetGridUnusedModuleTags(ByVal fieldConfigs As IEnumerable(Of ControlConfig)) As String
            Dim moduleTags As StringBuilder = New StringBuilder
            For Each element In fieldConfigs.Where(Function(f) Not f.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).OrderBy(Function(f) f.Order)
                Dim mdlCfg = Forms.Management.FormModule.GetModule(element.ModuleIdentifier)
                If mdlCfg.ShowOnFormGrid Then Continue For

                moduleTags.AppendLine(String.Format("{0}{1}{2}", Space(16), String.Format(mdlCfg.ControlTag, element.Identifier), mdlCfg.ClosingTag))
            Next

            Return UpdateCFLR(moduleTags.ToString())
        End Function

#Region " HTML Tags Methods "

        ''' <summary>
        ''' Turns the stored layout into the indented body of the control. Empty lines, lines that
        ''' hold only "&amp;nbsp;", and trailing "&lt;br /&gt;" lines are dropped.
        ''' </summary>
        Private Function GetBaseLayout(ByVal formLayout As String) As String
            formLayout = HTMLTools.FixHTMLContent(formLayout)
            ' When the layout is wrapped in this div, the opening tag is removed and the text is
            ' cut at the last "</div>", which also drops anything after it.
            If formLayout.Contains("<div class=""new-form-ux"" xmlns=""http://www.w3.org/1999/xhtml"">") Then
                formLayout = formLayout.Replace("<div class=""new-form-ux"" xmlns=""http://www.w3.org/1999/xhtml"">", String.Empty)
                Dim lsPos As Integer = formLayout.LastIndexOf("</div>")
                formLayout = formLayout.Substring(0, lsPos)
            End If

            ' Splitting on LF alone works for both LF and CRLF input, because any CR left on a
            ' line is stripped below.
            Dim linhas() As String = formLayout.Split(vbLf)
            Dim templateStarted As Boolean = False
            Dim templateItems As New List(Of String)
            ' The lines are scanned from the end so that line breaks at the bottom can be dropped
            ' until the first real content line appears.
            For i = linhas.Count - 1 To 0 Step -1
                Dim item = linhas(i).Replace(vbCr, String.Empty).Replace(vbCrLf, String.Empty)

                If String.IsNullOrWhiteSpace(item) OrElse item.ToLower() = "&nbsp;" Then Continue For
                ' Once content has been seen, "<br />" lines are kept; for example, lines "a",
                ' "<br />", "b", "<br />" keep the first break and drop the last.
                If Not templateStarted AndAlso item.ToLower().Replace("&nbsp;", String.Empty) = "<br />" Then Continue For

                templateStarted = True
                ' Sixteen spaces of indent match the indentation used for the hidden and grid
                ' tags.
                templateItems.Add(String.Format("{0}{1}", Space(16), item))
            Next

            Dim formTemplate As New StringBuilder

            ' The lines were collected in reverse, so they are appended from the end to restore
            ' document order.
            For i = templateItems.Count - 1 To 0 Step -1
                formTemplate.AppendLine(templateItems(i))
            Next

            Return UpdateCFLR(formTemplate.ToString())
        End Function

        ''' <summary>
        ''' Emits one indented tag per field that uses the hidden-field module identifier, in the
        ''' order the fields are listed.
        ''' </summary>
        Private Function GetHiddenFieldTags(ByVal fieldConfigs As IEnumerable(Of ControlConfig)) As String
            Dim hiddenTagInfo = Forms.Management.FormModule.GetModule("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6")
            Dim hiddenTags As New StringBuilder
            For Each element In fieldConfigs.Where(Function(f) f.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase)).Select(Function(c) c)
                hiddenTags.AppendLine(String.Format("{0}{1}", Space(16), String.Format(hiddenTagInfo.ControlTag, element.Identifier)))
            Next

            Return UpdateCFLR(hiddenTags.ToString())
        End Function

        ''' <summary>
        ''' Replaces each img element carrying a moditemid attribute with the control tag of the
        ''' field whose Identifier equals the img's id, and keeps its inline style.
        ''' </summary>
        Private Function ReplaceModuleTags(ByVal content As String, ByVal fieldConfigs As IEnumerable(Of ControlConfig)) As String
            Dim LayoutHTML = HTMLTools.NewAgilityEditor(True)
            LayoutHTML.LoadHtml(content)

            Dim nodes = LayoutHTML.DocumentNode.Descendants().Where(Function(n) n.Name.ToLower.Trim = "img" AndAlso Not String.IsNullOrWhiteSpace(n.GetAttributeValue("moditemid", ""))).ToArray()
            For Each node In nodes
                Dim ctrlInfo = fieldConfigs.Where(Function(f) f.Identifier.Equals(node.Id)).Select(Function(f) f).FirstOrDefault()
                Dim ctrlCfg = Forms.Management.FormModule.GetModule(ctrlInfo.ModuleIdentifier)
                Dim prevCtrlDefinition As String = node.OuterHtml
                Dim newCtrlDefinition As String = String.Format(ctrlCfg.ControlTag, ctrlInfo.Identifier)
                ' A non-empty style is inserted just before "/>", so this works only for a
                ' ControlTag that ends in a self-closing "/>".
                If node.Attributes("style") IsNot Nothing Then
                    Dim ctrlStyle As String = node.Attributes("style").Value
                    If Not String.IsNullOrWhiteSpace(ctrlStyle) Then
                        newCtrlDefinition = newCtrlDefinition.Replace("/>", String.Format("style=""{0}"" />", ctrlStyle))
                    End If
                End If

                ' The img's OuterHtml is escaped so that it matches as literal text, and "$" in
                ' the new tag is doubled so that Regex.Replace does not read it as a group
                ' reference. The match is case-insensitive and replaces every occurrence of that
                ' text.
                content = Regex.Replace(content, Regex.Escape(prevCtrlDefinition), newCtrlDefinition.Replace("$", "$$"), RegexOptions.IgnoreCase)
            Next

            Return UpdateCFLR(content)
        End Function

        ''' <summary>
        ''' Wraps one moditemid div per call in its section control and then calls itself on the
        ''' result until no such div remains. loopcount starts at 1, so at most 300 sections are
        ''' replaced.
        ''' </summary>
        Private Function ReplaceSectionTags(ByVal content As String, ByVal fieldConfigs As IEnumerable(Of ControlConfig), ByVal loopcount As Integer) As String
            Dim lastSection As HtmlAgilityPack.HtmlNode = Nothing

            If loopcount > 300 Then Return content

            Dim LayoutHTML = HTMLTools.NewAgilityEditor(False)
            LayoutHTML.LoadHtml(content)
            ' The layout is parsed again on every call, so each call sees the markup left by the
            ' replacement before it.
            lastSection = LayoutHTML.DocumentNode.Descendants().Where(Function(n) n.Name.ToLower.Trim = "div" AndAlso Not String.IsNullOrWhiteSpace(n.GetAttributeValue("moditemid", ""))).FirstOrDefault()

            ' With no section div left, the recursion ends and the text is returned with its line
            ' breaks normalised.
            If lastSection Is Nothing Then Return UpdateCFLR(content)

            Dim ctrlInfo = fieldConfigs.Where(Function(f) f.Identifier.Equals(lastSection.Id)).Select(Function(f) f).FirstOrDefault()
            Dim ctrlCfg = Forms.Management.FormModule.GetModule(ctrlInfo.ModuleIdentifier)
            Dim newCtrlDefinition As String = String.Format(ctrlCfg.ControlTag, ctrlInfo.Identifier)

            ' The section's opening tag is taken from its outer HTML so that it can be found and
            ' replaced as plain text in content.
            Dim prevCtrlOpening As String = DrataVia.Library.Text.GetEnclosedContent(lastSection.OuterHtml, "<", ">", 0, True)
            Dim prevCtrlLength As Integer = content.IndexOf(prevCtrlOpening) + prevCtrlOpening.Length
            ' With n nested divs, the loop skips past n+1 "</div>" tags after the opening tag,
            ' ending just after the section's own closing tag. For example, one inner div means
            ' two tags are skipped. The search is case-insensitive.
            Dim whileCount = lastSection.Descendants.Where(Function(n) n.Name.ToLower.Trim = "div").Count()
            For i = 0 To whileCount
                prevCtrlLength = content.ToLower.IndexOf("</div>", prevCtrlLength) + 6
            Next

            ' If a search finds no "</div>", IndexOf returns -1 and the position becomes 5, so the
            ' closing tag is appended at the end instead.
            If prevCtrlLength = 5 Then
                content = content & ctrlCfg.ClosingTag
            ElseIf content.Length > prevCtrlLength Then
                content = content.Substring(0, prevCtrlLength - 6) & ctrlCfg.ClosingTag & content.Substring(prevCtrlLength)
            Else
                content = content.Substring(0, prevCtrlLength - 6) & ctrlCfg.ClosingTag
            End If
            ' The opening tag is replaced only after the closing position has been used, because
            ' changing its length earlier would shift that position.
            content = content.Replace(prevCtrlOpening, newCtrlDefinition)

            Return ReplaceSectionTags(content, fieldConfigs, loopcount + 1)
        End Function

        ''' <summary>
        ''' Builds validator markup from the validators each field's module returns and inserts it
        ''' at the VALIDATORS placeholder. All of them share one validation group per form.
        ''' </summary>
        Private Function ReplaceValidators(ByVal fieldConfigs As IEnumerable(Of ControlConfig), ByVal sourceCode As String, ByVal formId As Integer) As String
            Dim validatorTags As New StringBuilder
            For Each item In fieldConfigs
                Dim ctrlCfg = Forms.Management.FormModule.GetModule(item.ModuleIdentifier)
                Dim validations = ctrlCfg.GetValidators(item)
                If validations Is Nothing OrElse Not validations.Any Then Continue For
                ' For form 12, the group is "ZFV_12", which ties these validators to that form's
                ' controls.
                Dim validationGroup As String = String.Format("ValidationGroup=""ZFV_{0}""", formId)
                For Each validBase In validations
                    Dim validationControlId As String = validBase.ValidationControlId
                    ' A validator without its own target control validates the field's own
                    ' control.
                    If String.IsNullOrWhiteSpace(validationControlId) Then validationControlId = item.Identifier
                    ' Each type gets a fixed ID prefix in front of the field Identifier (REQ_,
                    ' RNG_, RGX_, CVL_); a validation type not listed here produces no markup.
                    Select Case validBase.ValidationType
                        Case Structs.ValidationTypes.RequiredField
                            validatorTags.Append(String.Format("<asp:RequiredFieldValidator ID=""REQ_{0}"" runat=""server"" {1} ControlToValidate=""{2}"" ", item.Identifier, validationGroup, validationControlId))
                            validatorTags.AppendLine(String.Format("EnableClientScript=""true"" ErrorMessage=""{0}"" Display=""None"" />", validBase.ErrorMessage))
                        Case Structs.ValidationTypes.RangeValidator
                            validatorTags.Append(String.Format("<twu:ZRangeValidator ID=""RNG_{0}"" runat=""server"" {1} ControlToValidate=""{2}"" ", item.Identifier, validationGroup, validationControlId))
                            validatorTags.Append(String.Format("EnableClientScript=""true"" ErrorMessage=""{0}"" Display=""None"" ", validBase.ErrorMessage))
                            validatorTags.AppendLine(String.Format("Type=""{0}"" MinValue=""{1}"" MaxValue=""{2}"" />", validBase.DataType, validBase.RangeMinimum, validBase.RangeMaximum))
                        Case Structs.ValidationTypes.RegularExpressionValidator
                            validatorTags.Append(String.Format("<asp:RegularExpressionValidator ID=""RGX_{0}"" runat=""server"" {1} ControlToValidate=""{2}"" ", item.Identifier, validationGroup, validationControlId))
                            validatorTags.AppendLine(String.Format("EnableClientScript=""true"" ErrorMessage=""{0}"" Display=""None"" ValidationExpression=""{1}"" />", validBase.ErrorMessage, validBase.ValidationExpression))
                        Case Structs.ValidationTypes.CustomValidator
                            Dim emptyTextValid As String = String.Empty
                            ' ValidateEmptyText is written only when requested, so by default the
                            ' custom validator skips empty input.
                            If validBase.ValidateEmpty Then emptyTextValid = "ValidateEmptyText=""true"" "
                            validatorTags.Append(String.Format("<asp:CustomValidator ID=""CVL_{0}"" runat=""server"" {1} ControlToValidate=""{2}"" {3}", item.Identifier, validationGroup, validationControlId, emptyTextValid))
                            validatorTags.AppendLine(String.Format("EnableClientScript=""true"" ErrorMessage=""{0}"" Display=""None"" OnServerValidate=""CustomValidators_ServerValidate"" />", validBase.ErrorMessage))
                    End Select
                Next
            Next

            Return UpdateCFLR( _
                              sourceCode.Replace("##VALIDATORS##", validatorTags.ToString()) _
                             )
        End Function

        ''' <summary>
        ''' Turns any mix of CR, LF and CRLF into single CRLF breaks, removes blank lines, and drops
        ''' one trailing break. For example, "a\r\n\r\nb\n" becomes "a\r\nb", while a leading break
        ''' is kept as one CRLF.
        ''' </summary>
        Private Function UpdateCFLR(ByVal basestr As String) As String
            ' Every break character is first mapped to the one-character marker "þ" so that runs
            ' of breaks can be collapsed in a loop.
            basestr = basestr.Replace(vbCr, "þ").Replace(vbLf, "þ").Replace(vbCrLf, "þ")
            Do While basestr.Contains("þþ")
                basestr = basestr.Replace("þþ", "þ")
            Loop
            ' Only one trailing marker can remain after collapsing, so removing a single character
            ' is enough.
            If basestr.EndsWith("þ") Then basestr = basestr.Substring(0, basestr.Length - 1)
            Return basestr.Replace("þ", vbCrLf)
        End Function

#End Region

#End Region

    End Module
End Namespace
