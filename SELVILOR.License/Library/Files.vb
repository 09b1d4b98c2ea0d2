' Wraps file writes, renames, appends and deletes in an impersonation started from the
' "WFFramework.Security.Credentials" setting, ending it only when a context id came back. An empty
' setting gives an empty id, so the work runs under the process's own identity. WriteFile,
' AppendtoFile and DeleteFile report failure through a Boolean and an ErrInfo message; ReadFile
' returns empty text and does not impersonate; RenameFile lets errors from the move reach the
' caller.
Imports System.IO
Imports System.Security.Permissions

Namespace Global.DrataVia.Library
Public Class Files

    Public Shared Function WriteFile(fileName As String, fileContent As String, Optional ByRef ErrInfo As String = Nothing, Optional Encoding As System.Text.Encoding = Nothing) As Boolean
        Try
            ' Started before the delete so both delete and write run under the configured account;
            ' the inner Finally ends it even when the write fails, and the outer Catch then
            ' returns False.
            Dim impersonationContext As String = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
            Try
            ' Deleting first means the writer always creates the file anew.
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If

            Dim fileWriter As StreamWriter
            If Not Encoding Is Nothing Then
                fileWriter = New StreamWriter(fileName, False, Encoding)
            Else
                ' Without an encoding the StreamWriter default, UTF-8 without a byte order mark,
                ' is used.
                fileWriter = New StreamWriter(fileName)
            End If
            Try
                fileWriter.Write(fileContent)
            Finally
                fileWriter.Close()
            End Try
            Finally
                If Not String.IsNullOrWhiteSpace(impersonationContext) Then
                    Impersonation.EndImpersonation(impersonationContext)
                End If
            End Try
            ' Reached only after the whole write succeeded; ErrInfo is cleared so a reused
            ' variable holds no stale message.
            ErrInfo = String.Empty
            Return True
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False
        End Try
    End Function

    Public Shared Function FileExists(fileName As String) As Boolean
        Return File.Exists(fileName)
    End Function

    Public Shared Function RenameFile(oldfileName As String, newFileName As String) As Boolean
        ' A missing source returns False without impersonating; an exception from Move propagates
        ' after the impersonation has ended.
        If File.Exists(oldfileName) Then
            Dim impersonationContext As String = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
            Try
                File.Move(oldfileName, newFileName)
            Finally
                If Not String.IsNullOrWhiteSpace(impersonationContext) Then
                    Impersonation.EndImpersonation(impersonationContext)
                End If
            End Try
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function ReadFile(fileName As String, Optional ByRef ErrInfo As String = Nothing, Optional Encoding As System.Text.Encoding = Nothing) As String
        ' On any failure the empty string comes back with the message in ErrInfo, so empty content
        ' and failure are told apart only by ErrInfo.
        Dim result As String = String.Empty
        Try
            Dim fileReader As StreamReader
            If Not Encoding Is Nothing Then
                fileReader = New StreamReader(fileName, Encoding)
            Else
                fileReader = New StreamReader(fileName)
            End If
            result = fileReader.ReadToEnd()
            fileReader.Close()
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
        Return result
    End Function

    Public Shared Function AppendtoFile(fileName As String, Message As String, Optional ByRef ErrInfo As String = Nothing) As Boolean
        ' The lock covers bytes 0 to 255 of the file, not the appended region, and is held from
        ' before the write until after the flush.
        Dim Count As Integer = 256
        Dim Offset As Integer = 0

        Try

            Dim impersonationContext As String = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
            Dim fs As FileStream = Nothing
            Try
            ' An existing file is opened for appending; otherwise the folder is created first,
            ' which does nothing if it exists, so a file in a new folder can be made.
            If File.Exists(fileName) Then
                fs = New FileStream(fileName, FileMode.Append, FileAccess.Write)
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(fileName))
                fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
            End If
            fs.Lock(CType(Offset, System.Int32), CType(Count, System.Int32))
            Dim sw As New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.Current)
            sw.Write(Message)
            sw.Flush()
            fs.Unlock(CType(Offset, System.Int32), CType(Count, System.Int32))
            sw.Close()
            Finally
                ' Releases the file when Lock or Write throws before sw.Close is reached.
                If fs IsNot Nothing Then fs.Close()
                If Not String.IsNullOrWhiteSpace(impersonationContext) Then
                    Impersonation.EndImpersonation(impersonationContext)
                End If
            End Try
            ErrInfo = String.Empty
            Return True
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False
        End Try
    End Function

    Public Shared Function DeleteFile(fileName As String, Optional ByRef ErrInfo As String = Nothing) As Boolean
        ' Started outside the Try, so a failure here reaches the caller; inside, the context is
        ' ended on both the success and the failure path. A missing file counts as success.
        Dim impersonationContext As String = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
            If Not String.IsNullOrWhiteSpace(impersonationContext) Then
                Impersonation.EndImpersonation(impersonationContext)
            End If
            ErrInfo = String.Empty
        Catch ex As Exception
            ErrInfo = ex.Message
            If Not String.IsNullOrWhiteSpace(impersonationContext) Then
                Impersonation.EndImpersonation(impersonationContext)
            End If
            Return False
        End Try
        Return True
    End Function

End Class
End Namespace
