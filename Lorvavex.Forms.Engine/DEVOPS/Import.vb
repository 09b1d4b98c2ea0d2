' Imports .fex form packages into an area in two steps. GetTempPath makes a uniquely named
' temporary folder for an uploaded package and deletes folders left from earlier days.
' CheckImportConfigs extracts the package there and returns an ImportConfigs with the alias,
' title, matching form id, role mappings and missing child forms. ImportConfiguration takes that
' ImportConfigs and either creates a new form or overwrites an existing form's configuration. Both
' paths remap role ids in the field access lists and strip host prefixes from layout links before
' saving. Packages without an EXPORTFORM_ file go to the compatibility reader and importer
' instead.
Imports Lorvavex.Forms.Management
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports System.IO
Imports System.Text
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement.RoleManager

Namespace DEVOPS
    Public Module Import

        ''' <summary>
        ''' Throws when the area has no data path. The folder is named IMP_, then a 14-digit
        ''' yyyyMMddHHmmss timestamp, then _ and a new Guid, so two imports in the same second still
        ''' get separate folders.
        ''' </summary>
        Public Function GetTempPath(areaId As Integer) As String
            If Area.GetDataPath(areaId) Is Nothing Then Throw New Exception(String.Format("Cannot import form. Area {0} does not exist!", areaId))
            Dim impId As String = Guid.NewGuid.ToString
            Dim phyDirPath As String = Path.Combine(Area.GetDataPhysicalPath(areaId), "Formulario\TMP\")
            Try
                ' The + 5 skips the five characters of "\IMP_". The next 8 characters are the
                ' yyyyMMdd part of the timestamp, and the length test rejects names too short to
                ' hold it.
                Dim clearTarget = "\IMP_"
                ' GetDirectories throws when the TMP folder does not exist yet. The catch swallows
                ' that and any delete failure, so cleanup is best effort and never stops a new
                ' import folder from being created.
                For Each dirName In Directory.GetDirectories(phyDirPath)
                    If dirName.Contains(clearTarget) Then
                        Dim dirDate = dirName.Substring(dirName.IndexOf(clearTarget) + 5)
                        If dirDate.Length > 8 Then
                            dirDate = dirDate.Substring(0, 8)
                            If IsNumeric(dirDate) Then
                                Dim oldestDate As New Date(CInt(dirDate.Substring(0, 4)), CInt(dirDate.Substring(4, 2)), CInt(dirDate.Substring(6, 2)), 23, 59, 59)
                                ' The folder date is set to 23:59:59 and compared with today at
                                ' midnight. Only folders from previous days are deleted; today's
                                ' are kept. Directory.Delete is recursive, so the extracted
                                ' files are removed with the folder.
                                If oldestDate < Now.Date Then Directory.Delete(dirName, True)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                'nada. Se conseguir, limpou a pasta
            End Try
            Dim tempPath As String = Path.Combine(phyDirPath, String.Format("IMP_{0}_{1}\", Now.ToString("yyyyMMddHHmmss"), impId))
            Folders.Create(tempPath)

            Return tempPath
        End Function

        ''' <summary>
        ''' Extracts the package into the folder that holds it. packagefilePath must contain "\" or "/".
        ''' Packages with an EXPORTFORM_ file are read as the current format; anything else goes to
        ''' the compatibility reader.
        ''' </summary>
        Public Function CheckImportConfigs(areaId As Integer, packagefilePath As String) As ImportConfigs
            ' Cuts at the last separator. For example, ...\TMP\IMP_x\pkg.fex gives ...\TMP\IMP_x.
            Dim tempPath As String = packagefilePath.Substring(0, packagefilePath.LastIndexOfAny({"\"c, "/"c}))
            Dim baseFullPath As String = Path.GetFullPath(tempPath)
            ' The trailing separator matters for the check below. Without it, a sibling folder
            ' whose name begins with the same text, such as IMP_x2, would pass StartsWith.
            If Not baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFullPath &= Path.DirectorySeparatorChar
            Using zip As ZipFile = ZipFile.Read(packagefilePath)
                zip.Password = "PACKAGE_PASSWORD_PLACEHOLDER"
                For Each entry As ZipEntry In zip
                    ' Each entry's resolved full path must stay inside the folder. An entry whose
                    ' name resolves elsewhere, for example through "..", throws before it is
                    ' written, but entries earlier in the loop are already extracted.
                    Dim targetPath As String = Path.GetFullPath(Path.Combine(baseFullPath, entry.FileName))
                    If Not targetPath.StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase) Then
                        Throw New Exception(String.Format("Cannot import package. Entry {0} is outside the import folder!", entry.FileName))
                    End If
                    ' Existing files are overwritten silently, so checking the same package again
                    ' in the same folder replaces earlier extracted files.
                    entry.Extract(tempPath, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

            ' Only top-level files are inspected, matching the root-level entries Export writes.
            ' The name test ignores case.
            Dim tempFiles = Directory.GetFiles(tempPath, "*.*", SearchOption.TopDirectoryOnly)
            If tempFiles.Where(Function(i) IO.Path.GetFileName(i).ToLower.StartsWith("exportform_")).Any Then
                Return ReadBasicFormInfo(areaId, tempPath)
            Else
                Return Lorvavex.Forms.Engine.Compatibility.ImportCompatible.ReadCompatibleFormInfo(areaId, tempPath)
            End If
        End Function

        ''' <summary>
        ''' ExistingId 0 means no form with this alias exists in the area, so a new form is created.
        ''' IsFormCopy forces a new form even when a match exists. Otherwise the matched form is
        ''' overwritten.
        ''' </summary>
        Public Function ImportConfiguration(configs As ImportConfigs) As ImportResult
            If configs.IsCompatibilityMode Then
                Return Lorvavex.Forms.Engine.Compatibility.ImportCompatible.ImportCompatibleConfiguration(configs)
            ElseIf configs.ExistingId = 0 OrElse configs.IsFormCopy Then
                Return AddNewForm(configs)
            End If
            Return UpdateFormConfigs(configs)
        End Function

        Private Function ReadBasicFormInfo(areaId As Integer, tempPath As String) As ImportConfigs
            Dim tempFiles = Directory.GetFiles(tempPath, "*.*", SearchOption.TopDirectoryOnly)
            ' Takes the first EXPORTFORM_*.txt that is not a roles file. Both the development name
            ' and the _VERSION_ name match.
            Dim filename As String = (From i In tempFiles
                                      Where IO.Path.GetFileName(i).ToLower.StartsWith("exportform_") AndAlso i.ToLower.EndsWith(".txt") AndAlso Not i.ToLower.EndsWith("_roles.txt")
                                      Select i).FirstOrDefault
            If filename Is Nothing Then Throw New Exception(String.Format("Cannot find for configuration file on {0}!", tempPath))
            Dim configJson = Files.ReadFile(filename)
            Dim title As String
            Dim alias1 As String
            Dim pendings As List(Of String)
            ' A published package holds a PublishedForm, which carries FormTitle. A development
            ' package holds a FormularioConfig, which carries Titulo.
            If filename.ToLower.Contains("_version_") Then
                Dim pub As Lorvavex.Forms.Objects.PublishedForm = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.PublishedForm)(configJson)
                If pub Is Nothing Then Throw New Exception(String.Format("Cannot read published configuration from file {0}", filename))
                title = pub.FormTitle
                alias1 = pub.Apelido
                pendings = GetPendencies(pub)
            Else
                Dim config As Lorvavex.Forms.Objects.FormularioConfig = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.FormularioConfig)(configJson)
                If config Is Nothing Then Throw New Exception(String.Format("Cannot read configuration from file {0}", filename))
                title = config.Titulo
                alias1 = config.Apelido
                pendings = GetPendencies(config)
            End If

            ' A form with the same alias in another area does not count, so ExistingId stays 0 and
            ' a new form would be created. AddNewForm then refuses the import if the alias is
            ' already used.
            Dim currentInfo = FormManagement.GetByAlias(alias1)
            Dim existingId As Integer = 0
            If (currentInfo IsNot Nothing) AndAlso (currentInfo.AreaId = areaId) Then existingId = currentInfo.Id

            Dim roleMaps As New List(Of RoleMappingInfo)
            Dim roleFileName As String = (From i In tempFiles
                                          Where IO.Path.GetFileName(i).ToLower.StartsWith("exportform_") AndAlso i.ToLower.EndsWith("_roles.txt")
                                          Select i).FirstOrDefault
            If roleFileName IsNot Nothing Then
                ' The key is the role Guid and the value is "Id þ Name", as Export.CheckAddRole
                ' writes it. A value without þ makes the index (1) throw. A role that already
                ' exists here with the same Guid records its local id as ExistingId.
                Dim roleData = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Files.ReadFile(roleFileName))
                For Each role In roleData
                    Dim impRole As New RoleMappingInfo(CInt(role.Value.Split("þ"c)(0)), role.Value.Split("þ"c)(1), role.Key)
                    Dim exRole = RoleManagement.GetRolebyGuid(impRole.RoleGUID)
                    If exRole IsNot Nothing Then impRole.ExistingId = exRole.Id
                    If Not roleMaps.Contains(impRole) Then roleMaps.Add(impRole)
                Next
            End If
            Return New ImportConfigs(areaId, tempPath, filename, existingId, FormItems.ExisteDBObject(alias1), roleMaps, pendings) With {
                .FormAlias = alias1, .FormTitle = title
            }
        End Function

        ''' <summary>
        ''' Collects the aliases of child forms named in ChildFormAlias by fields whose
        ''' ModuleIdentifier equals the fixed identifier below, compared without regard to case.
        ''' Only aliases with no form on this installation are kept, each once. Returns Nothing, not
        ''' an empty list, when the form has no configuration.
        ''' </summary>
        Private Function GetPendencies(formInfo As Lorvavex.Forms.Interfaces.IFormConfigInfo) As List(Of String)
            If String.IsNullOrWhiteSpace(formInfo.Configuration) Then Return Nothing
            Dim pendencies As New List(Of String)
            For Each cfg In Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(formInfo, False)
                If cfg.ModuleIdentifier.Equals("D7BBE01D-A427-42EA-9486-9E609E33C932", StringComparison.OrdinalIgnoreCase) Then
                    Dim childAlias As String = cfg.GetPropertyValue(Of String)("ChildFormAlias", String.Empty)
                    If String.IsNullOrWhiteSpace(childAlias) Then Continue For
                    Dim child = FormManagement.GetByAlias(childAlias)
                    If child IsNot Nothing Then Continue For
                    If Not pendencies.Contains(childAlias) Then pendencies.Add(childAlias)
                End If
            Next
            Return pendencies
        End Function

        ''' <summary>
        ''' An alias already in use returns a failure message without throwing. Any later exception
        ''' is logged as an error event and returned as a generic failure, so callers only ever see
        ''' IsSuccessImport and Message.
        ''' </summary>
        Private Function AddNewForm(configs As ImportConfigs) As ImportResult
            Try
                If FormItems.ExisteApelido(configs.FormAlias) Then Return New ImportResult With {.IsSuccessImport = False, .Message = String.Format(Management.MngGlossary.GetText("erraliasinuse"), configs.FormAlias)}

                Dim config As New Lorvavex.Forms.Objects.FormularioConfig
                Dim areaInfo = Area.GetInfo(configs.AreaId)
                Dim configJson = Files.ReadFile(configs.ImportFilename)
                ' From a published package, only configuration, layout, data sources, exec
                ' settings and the workflow flag are copied into a fresh FormularioConfig. A
                ' development package is deserialized whole.
                If configs.ImportFilename.ToLower.Contains("_version_") Then
                    Dim publishInfo As Lorvavex.Forms.Objects.PublishedForm = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.PublishedForm)(configJson)
                    config.Configuration = publishInfo.Configuration
                    config.FormLayout = publishInfo.FormLayout
                    config.DataSources = publishInfo.DataSources
                    config.ExecConfig = publishInfo.ExecConfig
                    config.Apelido = configs.FormAlias
                    config.Titulo = configs.FormTitle
                    config.IsWorkflowForm = publishInfo.IsWorkflowForm
                Else
                    config = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.FormularioConfig)(configJson)
                End If

                ' Identity, publication and ownership values from the source installation are
                ' replaced. The new form gets id 0, no publisher or publish date, the target area
                ' and its portal, and the current user as editor when one exists. The id read
                ' after Save is returned as the new form id.
                config.Id = 0
                config.Publicador = 0
                config.DataPublicacao = Nothing
                config.AreaId = areaInfo.Id
                config.PortalId = areaInfo.Portal.Id
                config.DataEdicao = Now
                config.Apelido = configs.FormAlias
                config.Titulo = configs.FormTitle
                If DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then config.Editor = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id

                ' Roles are remapped before Save so the stored Configuration carries the local
                ' role ids.
                FixImportMappedRoles(config, configs)
                FixImportLayout(config)

                FormConfigManager.Save(config)

                Return New ImportResult With {.FormId = config.Id, .IsSuccessImport = True}
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Forms Import", ex.ToString, EventCodes.Exceptions)
                Return New ImportResult With {.IsSuccessImport = False, .Message = Management.MngGlossary.GetText("E33")}
            End Try
        End Function

        ''' <summary>
        ''' Only Configuration, FormLayout, DataSources and ExecConfig are replaced. The existing
        ''' form's id, alias, title, area and publication fields are kept. Either package kind is
        ''' read through IFormConfigInfo, and failures are logged and returned as in AddNewForm.
        ''' </summary>
        Private Function UpdateFormConfigs(configs As ImportConfigs) As ImportResult
            Try
                Dim config = FormConfigManager.GetInfo(configs.ExistingId)
                Dim configJson = Files.ReadFile(configs.ImportFilename)
                Dim importConfig As Lorvavex.Forms.Interfaces.IFormConfigInfo = Nothing
                If configs.ImportFilename.ToLower.Contains("_version_") Then
                    importConfig = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.PublishedForm)(configJson)
                Else
                    importConfig = JsonConvert.DeserializeObject(Of Lorvavex.Forms.Objects.FormularioConfig)(configJson)
                End If

                config.Configuration = importConfig.Configuration
                config.FormLayout = importConfig.FormLayout
                config.DataSources = importConfig.DataSources
                config.ExecConfig = importConfig.ExecConfig
                FixImportMappedRoles(config, configs)
                FixImportLayout(config)

                FormConfigManager.Save(config)
                Return New ImportResult With {.FormId = config.Id, .IsSuccessImport = True}
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Forms Import", ex.ToString, EventCodes.Exceptions)
                Return New ImportResult With {.IsSuccessImport = False, .Message = Management.MngGlossary.GetText("E33")}
            End Try
        End Function

        ''' <summary>
        ''' Rewrites one semicolon-separated access list: entries equal to oldValue become newValue,
        ''' others keep their order, and blank entries are dropped. For example, "4;;9;4" with old 4
        ''' and new 12 gives "12;9;12". A missing or blank property is left unchanged.
        ''' </summary>
        Private Sub FixMapping(ByRef cfg As Lorvavex.Forms.Structs.ControlConfig, propertyName As String, oldValue As Integer, newValue As Integer)
            Dim roles As String = cfg.GetPropertyValue(Of String)(propertyName, "")
            If String.IsNullOrWhiteSpace(roles) Then Return

            Dim newList As New StringBuilder
            For Each roleId As String In roles.Split(";"c)
                If String.IsNullOrWhiteSpace(roleId) Then Continue For
                If newList.Length > 0 Then newList.Append(";")

                If IsNumeric(roleId) AndAlso CInt(roleId) = oldValue Then
                    newList.Append(newValue)
                Else
                    newList.Append(roleId)
                End If
            Next
            cfg.SetPropertyValue(propertyName, newList.ToString)
        End Sub

        ''' <summary>
        ''' Roles marked CreateNew are added under the imported Guid and owned by the area's portal.
        ''' The Guid must not exist yet, or the whole import fails; the role created is its mapped id.
        ''' Each role is remapped in every field's access lists when the mapped id differs. Configuration is reserialized
        ''' whenever any role is listed.
        ''' </summary>
        Friend Sub FixImportMappedRoles(ByRef cfgInfo As Lorvavex.Forms.Objects.FormularioConfig, configs As ImportConfigs)
            ' The controls are parsed once before the loop and serialized back into Configuration
            ' after every role is handled. With no roles, Configuration is left exactly as
            ' imported.
            If configs.Roles.Any Then
                Dim areaInfo = Area.GetInfo(configs.AreaId)
                Dim controls = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(cfgInfo, False)
                For Each roleInfo In configs.Roles
                    If roleInfo.CreateNew Then
                        Dim existingRole = RoleManagement.GetRolebyGuid(roleInfo.RoleGUID)
                        If existingRole IsNot Nothing Then Throw New Exception(String.Format("Cannot create {0}, the identifier is in use!", roleInfo.RoleName))
                        Dim newRole = RoleManagement.GetObject()
                        newRole.Guid = roleInfo.RoleGUID
                        newRole.Enabled = True
                        newRole.Name = roleInfo.RoleName
                        newRole.Owner = areaInfo.Portal.Id
                        RoleManagement.AddRole(newRole)
                        ' The package's role maps to the role just created.
                        roleInfo.MappedId = RoleManagement.GetRolebyGuid(roleInfo.RoleGUID).Id
                    End If
                    ' RoleId is the id from the source installation and MappedId the local one.
                    ' When they match, the access lists already hold the right id.
                    If roleInfo.RoleId <> roleInfo.MappedId Then
                        For Each cfg In controls
                            FixMapping(cfg, "AC_EDIT", roleInfo.RoleId, roleInfo.MappedId)
                            FixMapping(cfg, "AC_VIEW", roleInfo.RoleId, roleInfo.MappedId)
                            FixMapping(cfg, "AC_DELETE", roleInfo.RoleId, roleInfo.MappedId)
                        Next
                    End If
                Next
                cfgInfo.Configuration = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.SerializeControlsConfig(controls)
            End If
        End Sub

        ''' <summary>
        ''' Removes the scheme and host that come before /WFResources, so layout links become
        ''' relative to the importing site. For example, http, a server name and /WFResources/x
        ''' become /WFResources/x. The lookahead keeps /WFResources itself, and the match ignores
        ''' case.
        ''' </summary>
        Friend Sub FixImportLayout(ByRef cfgInfo As Lorvavex.Forms.Objects.FormularioConfig)
            Dim appPath = New System.Text.RegularExpressions.Regex("https?://[^/]+(?=/WFResources)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            cfgInfo.FormLayout = appPath.Replace(cfgInfo.FormLayout, "")
        End Sub

    End Module

    ''' <summary>
    ''' Carries what CheckImportConfigs found to ImportConfiguration. Values read from the package
    ''' are read-only. Alias, title and the compatibility and copy flags are settable, and
    ''' ReadBasicFormInfo fills alias and title after construction.
    ''' </summary>
    <Serializable()> Public Class ImportConfigs

        Public ReadOnly Property AreaId As Integer
        Public ReadOnly Property ImportPath As String
        Public ReadOnly Property ImportFilename As String
        ''' <summary>
        ''' 0 when no form with the package alias exists in the target area.
        ''' </summary>
        Public ReadOnly Property ExistingId As Integer
        Public ReadOnly Property ExistsOnDatabase As Boolean
        Public ReadOnly Property Roles As List(Of RoleMappingInfo)
        ''' <summary>
        ''' Aliases of child forms not found on this installation; Nothing when the form has no
        ''' configuration.
        ''' </summary>
        Public ReadOnly Property PendingForms As List(Of String)
        Public Property FormAlias As String
        Public Property FormTitle As String
        Public Property IsCompatibilityMode As Boolean
        Public Property IsFormCopy As Boolean
        Public Sub New(area As Integer, path As String, filename As String, currentId As Integer, dbExists As Boolean, roleMaps As List(Of RoleMappingInfo), pending As List(Of String))
            Me.AreaId = area
            Me.ImportPath = path
            Me.ImportFilename = filename
            Me.ExistingId = currentId
            Me.ExistsOnDatabase = dbExists
            Me.Roles = roleMaps
            Me.PendingForms = pending
            ' Every new instance starts in current-format mode. IsCompatibilityMode must be set
            ' afterwards to send ImportConfiguration to the compatibility importer.
            Me.IsCompatibilityMode = False
        End Sub
    End Class

End Namespace
