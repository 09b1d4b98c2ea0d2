' Imports a form exported in the legacy format from an unpacked folder. ReadCompatibleFormInfo
' reads FormStruct.xml and XMLConfig.xml from that folder and builds an ImportConfigs. It records
' the alias and title, the id of a same-alias form in the target area, the roles referenced by
' control access lists, and the facade forms missing from this portal.
' ImportCompatibleConfiguration takes that ImportConfigs and either creates a new form record or
' overwrites the existing one. Both paths copy the folder into the form's directory, import the
' XML files, remap roles, fix the layout and save again.
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Events
Imports Lorvavex.Forms.Management.Ferramentas
Imports Lorvavex.Forms.Structs
Imports DrataVia.ValdaRex
Imports System.Xml
Imports System.Collections.Generic
Imports DrataVia.Monitoring
Imports System.Text
Imports DrataVia.AccessManagement
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library
Imports Lorvavex.Forms.Engine.DEVOPS
Imports Lorvavex.Forms.Management

Namespace Compatibility
    ''' <summary>
    ''' Class that handles legacy form configuration import process.
    ''' </summary>
    Public Module ImportCompatible

#Region "Forms Import"

        Friend Function ReadCompatibleFormInfo(areaId As Integer, tempPath As String) As ImportConfigs
            Dim docFormStruct As New XmlDocument
            ' Both files are expected directly inside tempPath, joined with a backslash.
            ' XmlDocument.Load throws if either file is absent.
            docFormStruct.Load(String.Format("{0}\FormStruct.xml", tempPath))
            Dim nodeFS As XmlNode = docFormStruct.DocumentElement
            Dim existingId As Integer = 0
            Dim tmpFormInfo As Formulario
            Dim formAlias As String = String.Empty
            ' If Apelido is missing, the alias stays empty; if Titulo is missing, the title falls
            ' back to the alias.
            Dim nodeTarget As XmlNode = nodeFS.SelectSingleNode("Apelido")
            If (nodeTarget IsNot Nothing) Then
                formAlias = nodeTarget.InnerText
            End If
            Dim formTitle As String = formAlias
            nodeTarget = nodeFS.SelectSingleNode("Titulo")
            If (nodeTarget IsNot Nothing) Then
                formTitle = nodeTarget.InnerText
            End If
            tmpFormInfo = FormManagement.GetByAlias(formAlias)
            ' A form with the same alias counts as existing only in the same area. A match in
            ' another area leaves existingId at 0, which sends the import to AddNewForm, where
            ' ExisteApelido can reject the alias.
            If (tmpFormInfo IsNot Nothing) AndAlso (tmpFormInfo.AreaId = areaId) Then
                existingId = tmpFormInfo.Id
            End If
            Dim dataDoc As New XmlDocument
            dataDoc.Load(String.Format("{0}\XMLConfig.xml", tempPath))
            nodeFS = dataDoc.DocumentElement
            Dim roleMap As New List(Of RoleMappingInfo)
            Dim facadeList As New List(Of String)
            ' Only the children of the root's first child are scanned, and non-element nodes such
            ' as comments or whitespace are skipped.
            For Each ctlCfg As XmlNode In nodeFS.FirstChild.ChildNodes
                If ctlCfg.NodeType = XmlNodeType.Element Then
                    ' The prefix test ignores case, so a node named "FormGrid1" or
                    ' "formchildOrders" counts as a child or grid control.
                    If ctlCfg.Name.ToLower().StartsWith("formchild") OrElse ctlCfg.Name.ToLower().StartsWith("formgrid") Then
                        ' get facades that do not exists on target portal...
                        If ctlCfg.SelectSingleNode("Facade") IsNot Nothing AndAlso (FormManagement.GetByAlias(ctlCfg.SelectSingleNode("Facade").InnerText) Is Nothing) Then
                            facadeList.Add(ctlCfg.SelectSingleNode("Facade").InnerText)
                        End If
                    End If
                    ' Get the roles
                    Dim fieldNode = ctlCfg.SelectSingleNode("Acessa")
                    If (fieldNode IsNot Nothing) Then
                        ' Acessa and Edita hold role lists in the same encoded form, so both feed
                        ' one shared mapping list.
                        AppendRoleMapping(roleMap, fieldNode.InnerText)
                    End If
                    If (ctlCfg.SelectSingleNode("Edita") IsNot Nothing) Then
                        AppendRoleMapping(roleMap, ctlCfg.SelectSingleNode("Edita").InnerText)
                    End If
                End If
            Next
            ' The empty third argument and the result of ExisteDBObject for the alias are passed
            ' through as they are; the three properties set below complete the compatibility
            ' import settings.
            Dim retInfo As New ImportConfigs(areaId, tempPath, "", existingId, FormItems.ExisteDBObject(formAlias), roleMap, facadeList)
            retInfo.IsCompatibilityMode = True
            retInfo.FormAlias = formAlias
            retInfo.FormTitle = formTitle
            Return retInfo
        End Function

        Private Sub AppendRoleMapping(ByRef roleMap As List(Of RoleMappingInfo), accList As String)
            ' The list is decoded first and then split on ';'; entries that are not numeric,
            ' including empty ones, are skipped.
            For Each acc As String In Encryption.DecQueryStr(accList).Split(";"c)
                If IsNumeric(acc) Then
                    Dim currentRole As IRole = RoleManager.RoleManagement.GetRole(CInt(acc))
                    Dim currentMapping As RoleMappingInfo
                    If currentRole IsNot Nothing Then
                        ' A role found on this portal keeps its name and Guid, and ExistingId
                        ' points at it. An unknown id such as 7 gets the placeholder name "Grupo
                        ' [7]" and a newly generated Guid.
                        currentMapping = New RoleMappingInfo(CInt(acc), currentRole.Name, currentRole.Guid)
                        currentMapping.ExistingId = currentRole.Id
                    Else
                        currentMapping = New RoleMappingInfo(CInt(acc), $"Grupo [{acc}]", Guid.NewGuid.ToString)
                    End If
                    ' Whether a role listed in both Acessa and Edita is added once depends on how
                    ' RoleMappingInfo defines equality.
                    If Not roleMap.Contains(currentMapping) Then
                        roleMap.Add(currentMapping)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Imports the form configuration: creates a new form, or updates the existing one on the target site.
        ''' </summary>
        Friend Function ImportCompatibleConfiguration(configs As ImportConfigs) As ImportResult
            ' A copy always takes the new-form path, even when a form with this alias exists in
            ' the area.
            If configs.ExistingId = 0 OrElse configs.IsFormCopy Then
                Return AddNewForm(configs)
            Else
                Return UpdateFormConfigs(configs)
            End If
        End Function

        Private Function AddNewForm(configs As ImportConfigs) As ImportResult
            Try
                ' The alias must be unused across existing forms; otherwise the import stops
                ' before anything is saved.
                If FormItems.ExisteApelido(configs.FormAlias) Then
                    Return New ImportResult With {.IsSuccessImport = False, .Message = String.Format(MngGlossary.GetText("erraliasinuse"), configs.FormAlias)}
                End If
                ' If the area cannot be loaded, the exception is caught below and the generic E33
                ' message is returned.
                Dim areaInfo As DrataVia.ValdaRex.ValueObjects.Area = DrataVia.ValdaRex.Management.Area.GetInfo(configs.AreaId)
                Dim formInfo As New FormularioConfig With {
                        .AreaId = areaInfo.ID,
                        .PortalId = areaInfo.Portal.Id,
                        .DataEdicao = Now,
                        .Apelido = configs.FormAlias,
                        .Titulo = configs.FormTitle
                    }
                If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
                    formInfo.Editor = AdvancedManagement.UserInfoManager.CurrentUser.Id
                End If
                ' The first Save comes before GetPathName, which is given formInfo.Id.
                FormConfigManager.Save(formInfo)
                Dim formPath As String = Ferramentas.Diretorios.GetPathName(formInfo.Id, True)
                Folders.Create(formPath)
                Folders.Copy(configs.ImportPath, formPath)
                XMLFiles.ImportXMLFiles(formInfo)
                ' Ajusta os mapeamentos das funções
                Import.FixImportMappedRoles(formInfo, configs)
                ' Ajusta o layout...
                Import.FixImportLayout(formInfo)
                ' The second Save stores what the XML import, role remapping and layout fix
                ' changed on formInfo.
                FormConfigManager.Save(formInfo)
                Return New ImportResult With {.FormId = formInfo.Id, .IsSuccessImport = True}
            Catch ex As Exception
                ' The full exception text goes to the monitoring event, while the caller receives
                ' only the generic E33 message. A record or folder created before the failure is
                ' left as it is.
                DrataVia.Monitoring.Events.Raise(EventTypes.PortalApplicationWarning, "Forms Compatibility Import", ex.ToString)
                Return New ImportResult With {.IsSuccessImport = False, .Message = MngGlossary.GetText("E33")}
            End Try
        End Function

        Private Function UpdateFormConfigs(configs As ImportConfigs) As ImportResult
            Try
                Dim formInfo As FormularioConfig = FormConfigManager.GetInfo(configs.ExistingId)
                ' The stored execution config, configuration, layout and data sources are cleared
                ' and saved before the new files are copied and read, so the record holds none of
                ' the old values during the import.
                formInfo.ExecConfig = Nothing
                formInfo.Configuration = Nothing
                formInfo.FormLayout = Nothing
                formInfo.DataSources = Nothing
                formInfo.DataEdicao = Now
                If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
                    formInfo.Editor = AdvancedManagement.UserInfoManager.CurrentUser.Id
                End If
                FormConfigManager.Save(formInfo)
                Dim formPath As String = Ferramentas.Diretorios.GetPathName(formInfo.Id, True)
                Folders.Create(formPath)
                Folders.Copy(configs.ImportPath, formPath)
                XMLFiles.ImportXMLFiles(formInfo)
                ' Ajusta os mapeamentos das funções
                Import.FixImportMappedRoles(formInfo, configs)
                ' Ajusta o layout...
                Import.FixImportLayout(formInfo)
                FormConfigManager.Save(formInfo)
                Return New ImportResult With {.FormId = formInfo.Id, .IsSuccessImport = True}
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(EventTypes.PortalApplicationWarning, "Forms Compatibility Import", ex.ToString)
                Return New ImportResult With {.IsSuccessImport = False, .Message = MngGlossary.GetText("E33")}
            End Try
        End Function

        Private Sub FixMapping(ByRef cfg As ControlConfig, propertyName As String, oldValue As Integer, newValue As Integer)
            ' The property holds a ';'-separated list of ids; a blank value is left untouched.
            Dim propValue As String = cfg.GetPropertyValue(Of String)(propertyName, String.Empty)
            If Not String.IsNullOrWhiteSpace(propValue) Then
                Dim retValue As New StringBuilder
                ' Blank items are dropped and numeric items equal to oldValue are replaced. For
                ' example, "3;;5;3" with oldValue 3 and newValue 12 becomes "12;5;12".
                For Each item As String In propValue.Split(";"c)
                    If Not String.IsNullOrWhiteSpace(item) Then
                        If retValue.Length > 0 Then
                            retValue.Append(";")
                        End If
                        If IsNumeric(item) AndAlso CInt(item) = oldValue Then
                            retValue.Append(newValue)
                        Else
                            retValue.Append(item)
                        End If
                    End If
                Next
                cfg.SetPropertyValue(propertyName, retValue)
            End If
        End Sub

#End Region

    End Module


End Namespace
