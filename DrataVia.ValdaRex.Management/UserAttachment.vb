' Maps a user Id to a per-user attachment folder, both as a physical path and as a web-style path.
' Every lookup first passes the physical path to Folders.Create.
Imports DrataVia.Library

Public Class UserAttachment
    Public Sub DeleteAttachmentFolder(ByVal UserId As Integer)
        Dim folder As String = GetAttachmentPhysicalFolder(UserId)
        Folders.Delete(folder, Nothing)

    End Sub

    Public Function GetAttachmentFolder(ByVal UserId As Integer) As String
        Dim folder As String = GetAttachmentPhysicalFolder(UserId)
        Return Settings.AppSettings.Paths.Users & UserId.ToString() & "/"
    End Function
    Public Function GetAttachmentPhysicalFolder(ByVal UserId As Integer) As String
        ' For UserId 7 this gives UsersPhysical & "7/".
        Dim folder As String = Settings.AppSettings.Paths.UsersPhysical & UserId.ToString() & "/"
        DrataVia.Library.Folders.Create(folder, Nothing)
        Return folder
    End Function
End Class
