' Exports a published process version as a zip of its Wex text under the area's physical Workflow
' folder, and restores a process by exporting the chosen version and handing the zip to
' Domain.Restore.RestoreProcess. ExportToDisk stages the .wex file in a temporary folder named
' after the process alias and version, zips that folder, and removes the folder afterwards in
' every case. Restore then deletes the zip whether or not the import succeeded.
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects

Namespace Versioning
    Public Class ProcessVersioning

        ''' <summary>
        ''' Pega o caminho para a pasta fisica onde o processo será exportado para o disco
        ''' </summary>
        ''' <param name="processInfo">Objeto contendo os dados do processo a ser exportado</param>
        ''' <returns>Caminho físico da pasta de exportação do processo</returns>
        Private Shared Function GetExportPath(processInfo As WFWorkflow.Objects.Processo) As String
            Return Path.Combine(ValdaRex.Management.Area.GetDataPhysicalPath(processInfo.AreaId), "Workflow")
        End Function

        Private Shared Function GetRelativeExportPath(ByVal processId As Integer, ByVal version As Integer) As String
            Dim processInfo As WFWorkflow.Objects.Processo = Processo.GetInfo(processId)
            Dim exportPath As String = $"{ValdaRex.Management.Area.GetDataPath(processInfo.AreaId)}Workflow/"
            ' The address is the area's relative data path plus Workflow/, then the alias and
            ' version, so alias Compras at version 2 ends in Compras.v2.zip.
            Return exportPath & "/" & processInfo.Alias & ".v" & CStr(version) & ".zip"
        End Function

        Public Shared Function Export(id As Integer) As String
            Dim frm As WFWorkflow.Objects.Published.PublishedProcess = Published.PublishedProcess.GetById(id)
            ExportToDisk(frm.ProccessId, frm.Version)
            Return GetRelativeExportPath(frm.ProccessId, frm.Version)
        End Function

        Public Shared Function ExportToDisk(ByVal processId As Integer, version As Integer) As String

            Dim publishedVersion As WFWorkflow.Objects.Published.PublishedProcess = Published.PublishedProcess.GetByVersion(processId, version)
            Dim processInfo As WFWorkflow.Objects.Processo = Processo.GetInfo(processId)

            ' For alias Compras and version 2 the staging folder is Compras.v2 holding
            ' Compras.v2.wex, and the archive Compras.v2.zip sits beside that folder, not inside
            ' it, so zipping the folder cannot pick up the archive.
            Dim folderPath As String = GetExportPath(processInfo) & "\\" & processInfo.Alias & ".v" & CStr(version)
            Dim filePath As String = folderPath & "\\" & processInfo.Alias & ".v" & CStr(version) & ".wex"
            Dim zipFilePath As String = GetExportPath(processInfo) & "\\" & processInfo.Alias & ".v" & CStr(version) & ".zip"

            Try
                ' An older archive is deleted first because ZipFile.CreateFromDirectory throws
                ' when the destination file already exists.
                If IO.File.Exists(zipFilePath) Then
                    IO.File.Delete(zipFilePath)
                End If

                If Not IO.Directory.Exists(folderPath) Then
                    IO.Directory.CreateDirectory(folderPath)
                End If

                IO.File.AppendAllText(filePath, publishedVersion.Wex)

                ' CreateFromDirectory stores the folder's contents without the folder itself, so
                ' the .wex sits at the archive root. Any exception yields an empty string, which
                ' Restore treats as failure.
                ZipFile.CreateFromDirectory(folderPath, zipFilePath)
                Return zipFilePath
            Catch ex As Exception
                Return String.Empty
            Finally
                ' The staging folder is removed on success and on failure alike, leaving only the
                ' zip.
                If IO.Directory.Exists(folderPath) Then
                    IO.Directory.Delete(folderPath, True)
                End If
            End Try

        End Function

        Public Shared Function Restore(processId As Integer, version As Integer) As Boolean

            Dim exportedFilePath As String = String.Empty

            Try

                exportedFilePath = ExportToDisk(processId, version)
                If Not String.IsNullOrWhiteSpace(exportedFilePath) Then
                    ' Any result type other than Errors counts as a successful restore.
                    Return Domain.Restore.RestoreProcess(exportedFilePath, processId).Result <> WFWorkflow.Objects.ImportResult.ResultType.Errors
                End If
                Return False
            Catch ex As Exception
                Return False
            Finally
                ' An empty path from a failed export makes File.Exists return False, so nothing is
                ' deleted; otherwise the zip is removed whether the restore succeeded, failed or
                ' threw.
                If File.Exists(exportedFilePath) Then

                    File.Delete(exportedFilePath)

                End If
            End Try

        End Function

    End Class
End Namespace
