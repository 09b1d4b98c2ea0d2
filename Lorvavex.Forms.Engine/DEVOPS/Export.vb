' Packages a form's configuration into a password-protected .fex zip in the form's Export folder
' and returns a web path to it. ExportConfiguration checks the form, then uses the development
' export for version 0 and the published-version export for any other value. Both exporters write
' the configuration as a JSON text file. CheckAddRole collects the roles named in each field's
' AC_EDIT, AC_VIEW and AC_DELETE lists into a dictionary keyed by Guid, which is written as a
' _roles.txt file only when it is not empty. Both files go to the archive root, and Import reads
' the archive with the same password.
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Library
Imports System.IO

Namespace DEVOPS
    Public Module Export
        ''' <summary>
        ''' Both checks throw before any file is written, so a form that is missing or has a blank
        ''' Configuration never reaches either exporter.
        ''' </summary>
        Public Function ExportConfiguration(formId As Integer, formVersion As Integer) As String

            Dim config = Lorvavex.Forms.Management.FormConfigManager.GetInfo(formId)
            If config Is Nothing Then Throw New Exception(String.Format("EXPORT ERROR:Form {0} was not found!", formId))
            If String.IsNullOrWhiteSpace(config.Configuration) Then Throw New Exception(String.Format("EXPORT ERROR:Form {0} needs to be migrated before export!", formId))
            If formVersion = 0 Then
                Return ExportDevRelease(formId)
            Else
                Return ExportPublishedRelease(formId, formVersion)
            End If
        End Function

        ''' <summary>
        ''' Always rebuilds the archive: an existing archive with the same name is deleted first, so
        ''' each call reflects the form's current configuration.
        ''' </summary>
        Private Function ExportDevRelease(formId As Integer) As String
            Dim config = Lorvavex.Forms.Management.FormConfigManager.GetInfo(formId)
            If config Is Nothing Then Return String.Empty

            ' The tables prefix is removed only for the archive name. For example, prefix "tb_",
            ' alias "tb_Orders" and form 7 give "Orders_007_EXP.fex".
            Dim apelido As String = config.Apelido
            If Not String.IsNullOrWhiteSpace(Constantes.TablesPrefix) AndAlso apelido.StartsWith(Constantes.TablesPrefix) Then
                apelido = apelido.Substring(Constantes.TablesPrefix.Length)
            End If
            Dim zipfileName As String = String.Format("{0}_{1}_EXP.fex", apelido, formId.ToString("000"))
            ' GetFormPath with True gives the web form of the path, joined with "/". With False it
            ' gives the disk form, joined with "\". Both point at the same Export subfolder.
            Dim publicPath As String = String.Format("{0}Export/{1}", Lorvavex.Forms.Management.FormManagement.GetFormPath(formId, True), zipfileName)
            Dim physicalPath As String = String.Format("{0}Export\", Lorvavex.Forms.Management.FormManagement.GetFormPath(formId, False))

            Dim exportFilePath As String = Path.Combine(physicalPath, zipfileName)
            ' The EXPORTFORM_ prefix, without _VERSION_, is what Import uses to recognise a
            ' development package.
            Dim configFilePath As String = Path.Combine(physicalPath, String.Format("EXPORTFORM_{0}.txt", formId.ToString("000")))
            ' The roles file is named after the archive, for example Orders_007_EXP_roles.txt.
            Dim rolesFilePath As String = Path.Combine(physicalPath, zipfileName.Replace(".fex", "_roles.txt"))

            Folders.Create(physicalPath)
            If Files.FileExists(exportFilePath) Then Files.DeleteFile(exportFilePath)
            Dim configJson = JsonConvert.SerializeObject(config)

            Files.DeleteFile(configFilePath)
            Files.WriteFile(configFilePath, configJson)

            Dim roles As New Dictionary(Of String, String)
            Dim fields = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(config, False)
            If fields IsNot Nothing Then
                For Each cfg In fields
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_EDIT", ""))
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_VIEW", ""))
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_DELETE", ""))
                Next
            End If

            ' With no roles the path is blanked, so the zip step below adds only the configuration
            ' file.
            If roles.Keys.Any Then
                configJson = JsonConvert.SerializeObject(roles)
                Files.DeleteFile(rolesFilePath)
                Files.WriteFile(rolesFilePath, configJson)
            Else
                rolesFilePath = String.Empty
            End If

            ' Entries are added with "" as their folder, so they sit at the archive root and
            ' extract directly into the import folder. Save writes the archive to exportFilePath.
            Using zip1 As New ZipFile(exportFilePath)
                zip1.Password = "PACKAGE_PASSWORD_PLACEHOLDER"
                zip1.AddFile(configFilePath, "")
                If Not String.IsNullOrWhiteSpace(rolesFilePath) Then zip1.AddFile(rolesFilePath, "")
                zip1.Save()
            End Using

            Return publicPath
        End Function

        ''' <summary>
        ''' Published archives are built once: if the file for this form and version already exists,
        ''' its path is returned without rebuilding it. Returns Nothing when the version does not
        ''' exist.
        ''' </summary>
        Private Function ExportPublishedRelease(formId As Integer, versionId As Integer) As String
            ' Form 7, version 3 gives EXPORTFORM_007_VERSION_003.fex, and the text file
            ' EXPORTFORM_007_VERSION_003.txt. Import reads a file with _VERSION_ in its name as a
            ' PublishedForm.
            Dim zipfileName As String = String.Format("EXPORTFORM_{0}_VERSION_{1}.fex", formId.ToString("000"), versionId.ToString("000"))
            Dim publicPath As String = String.Format("{0}Export/{1}", Lorvavex.Forms.Management.FormManagement.GetFormPath(formId, True), zipfileName)
            Dim physicalPath As String = String.Format("{0}Export\", Lorvavex.Forms.Management.FormManagement.GetFormPath(formId, False))

            Dim exportFilePath As String = Path.Combine(physicalPath, zipfileName)
            Dim configFilePath As String = Path.Combine(physicalPath, zipfileName.Replace(".fex", ".txt"))
            Dim rolesFilePath As String = Path.Combine(physicalPath, zipfileName.Replace(".fex", "_roles.txt"))

            Folders.Create(physicalPath)

            If Files.FileExists(exportFilePath) Then Return publicPath

            Dim versionInfo As Lorvavex.Forms.Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetInfo(formId, versionId)
            If versionInfo Is Nothing Then Return Nothing
            Dim formInfo = Lorvavex.Forms.Management.FormManagement.GetInfo(formId)
            ' Title and workflow flag come from the current form record and travel inside the
            ' package, because Import reads FormTitle from it.
            versionInfo.FormTitle = formInfo.Titulo
            versionInfo.IsWorkflowForm = formInfo.IsWorkflowForm
            Dim configJson = JsonConvert.SerializeObject(versionInfo)

            Files.DeleteFile(configFilePath)
            Files.WriteFile(configFilePath, configJson)

            Dim roles As New Dictionary(Of String, String)
            Dim fields = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(versionInfo, False)
            If fields IsNot Nothing Then
                For Each cfg In fields
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_EDIT", ""))
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_VIEW", ""))
                    CheckAddRole(roles, cfg.GetPropertyValue(Of String)("AC_DELETE", ""))
                Next
            End If

            If roles.Keys.Any Then
                configJson = JsonConvert.SerializeObject(roles)
                Files.DeleteFile(rolesFilePath)
                Files.WriteFile(rolesFilePath, configJson)
            Else
                rolesFilePath = String.Empty
            End If

            Using zip1 As New ZipFile(exportFilePath)
                zip1.Password = "PACKAGE_PASSWORD_PLACEHOLDER"
                zip1.AddFile(configFilePath, "")
                If Not String.IsNullOrWhiteSpace(rolesFilePath) Then zip1.AddFile(rolesFilePath, "")
                zip1.Save()
            End Using

            Return publicPath
        End Function

        ''' <summary>
        ''' Parses a semicolon-separated list of role ids. Each role that exists is stored under its
        ''' Guid as "Id þ Name", joined by the þ character, which Import splits back apart. A list
        ''' containing %% is skipped entirely. Blank entries, non-numeric entries and ids with no
        ''' role are skipped, and an existing Guid key is never overwritten. For example, "4;x;;9"
        ''' looks up roles 4 and 9 only.
        ''' </summary>
        Public Sub CheckAddRole(ByRef roles As Dictionary(Of String, String), accList As String)
            If String.IsNullOrWhiteSpace(accList) OrElse accList.Contains("%%") Then Return
            For Each sId In accList.Split(";"c)
                If String.IsNullOrWhiteSpace(sId) OrElse Not IsNumeric(sId) Then Continue For

                Dim roleInfo = RoleManagement.GetRole(CInt(sId))
                If roleInfo Is Nothing Then Continue For
                If Not roles.ContainsKey(roleInfo.Guid) Then roles.Add(roleInfo.Guid, String.Format("{0}þ{1}", roleInfo.Id, roleInfo.Name))
            Next
        End Sub

    End Module
End Namespace
