' Restores and exports published form versions. Restore copies a stored version's layout, data
' sources and configuration back onto the live form record. Export maps a published-version id to
' its form and version, writes the export archive through ExportToDisk and returns the relative
' address, which GetRelativeExportPath builds the same way. Both addresses sit under the area's
' data folder in Formulario/{formId}/Export, one as a relative URL-style path and one as a
' physical disk path, both from GetFormPath.
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects

Namespace Versioning
    Public Class FormVersioning

        Public Shared Function Restore(formId As Integer, version As Integer) As Boolean
            Try
                Dim versionToRestore As WFWorkflow.Objects.Published.PublishedForm
                versionToRestore = Published.PublishedForm.GetByVersion(formId, version)
                ' The live form row is overwritten field by field and saved; publish date and
                ' publisher are reset to now and the current user, so the restore reads as a new
                ' publication. Any exception along the way returns False instead of propagating.
                Dim tempData As WFWorkflow.Objects.Published.Form = DataMapper.DBContext.GetItem(Of WFWorkflow.Objects.Published.Form)(formId, Nothing, Nothing)
                tempData.FormLayout = versionToRestore.Layout
                tempData.DataSources = versionToRestore.DataSources
                tempData.Configuration = versionToRestore.Configuration
                tempData.ExecConfig = versionToRestore.ExecConfig
                tempData.DataPublicacao = Date.Now
                tempData.Publicador = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
                DataMapper.DBContext.UpdateItem(Of WFWorkflow.Objects.Published.Form)(tempData, Nothing)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function Export(id As Integer) As String
            Dim frm As WFWorkflow.Objects.Published.PublishedForm = Published.PublishedForm.GetById(id)
            ExportToDisk(frm.FormId, frm.Version)
            Return GetRelativeExportPath(frm.FormId, frm.Version)
        End Function


#Region "Form Path"

        Public Shared Function GetFormPath(ByVal formId As Integer, ByVal getRelativeAddress As Boolean) As String
            Dim areaId As Integer = Published.PublishedForm.GetArea(formId)
            Dim path As String
            If getRelativeAddress Then
                Dim relativePath As String = Area.GetDataPath(areaId)
                ' A trailing slash is ensured, so a data path of "/dados/area" gives
                ' "/dados/area/Formulario/12/" for form 12.
                If Not relativePath.EndsWith("/") Then
                    relativePath = $"{relativePath}/"
                End If
                path = $"{relativePath}Formulario/{formId}/"
            Else
                Dim areaPath As String = Area.GetDataPhysicalPath(areaId)
                path = IO.Path.Combine(Area.GetDataPhysicalPath(areaId), $"Formulario\{formId}\")
            End If
            Return path
        End Function

#End Region

#Region "Export To Disk"

        Private Shared Function GetRelativeExportPath(ByVal formId As Integer, ByVal version As Integer) As String
            ' The "000" format pads to at least three digits: form 7, version 3 gives
            ' EXPORTFORM_007_VERSION_003.fex, while larger numbers keep all their digits.
            Return GetFormPath(formId, True) & $"Export/EXPORTFORM_{formId.ToString("000")}_VERSION_{version.ToString("000")}.fex"
        End Function

        Private Shared Function ExportToDisk(ByVal formId As Integer, versionId As Integer) As String

            Dim fileName As String = $"EXPORTFORM_{formId.ToString("000")}_VERSION_{versionId.ToString("000")}.fex"
            Dim relativePath As String = $"{GetFormPath(formId, True)}Export/{fileName}"
            Dim absolutePath As String = $"{GetFormPath(formId, False)}Export\"
            Dim filePath As String = IO.Path.Combine(absolutePath, fileName)
            Dim tempFilePath As String = IO.Path.Combine(absolutePath, fileName.Replace(".fex", ".txt"))

            ' The Export folder is created before any other check, so it exists even when the
            ' version turns out to be missing.
            Folders.Create(absolutePath, Nothing)

            ' An existing archive is returned as is, so each version is serialized only once per
            ' file name.
            If Files.FileExists(filePath) Then
                Return relativePath
            End If

            Dim publishedVersion As WFWorkflow.Objects.Published.PublishedForm = Published.PublishedForm.GetByVersion(formId, versionId)
            If publishedVersion Is Nothing Then
                ' No file is written when the version is not found, and the caller gets Nothing
                ' instead of a path.
                Return Nothing
            End If

            Dim serializedProcesso As String
            serializedProcesso = Newtonsoft.Json.JsonConvert.SerializeObject(publishedVersion)

            Files.WriteFile(tempFilePath, serializedProcesso, Nothing, Nothing)

            ' The JSON is staged as a .txt beside the archive, added at the archive root of a
            ' password-protected zip saved under the .fex name, and then deleted.
            Using zip As New Ionic.Zip.ZipFile(filePath)
                zip.Password = "WFFRMS!%PKG"
                zip.AddFile(tempFilePath, "")
                zip.Save()
            End Using
            IO.File.Delete(tempFilePath)

            Return relativePath

        End Function

#End Region

    End Class
End Namespace
