' Lists the file items of a module by choosing an implementation from its settings: UseGallery
' selects FilesGallery, anything else selects FilesCustom, and Nothing settings yield Nothing.
' FilesSettings stores its display and storage options in a hashtable under short lowercase keys,
' and OnLoad reads them back with defaults. FileItem is the shared item shape. Subclasses override
' Url, Save and Delete and call the protected SaveFile and DeleteFile helpers, which write and
' remove files on disk under impersonation.
Imports System.Text.RegularExpressions
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Base

Public Class Files
    Public Shared Function List(settings As FilesSettings) As IEnumerable(Of FileItem)
        ' The null-conditional call returns Nothing when settings is Nothing, so callers must
        ' handle a Nothing sequence.
        Return GetImplementation(settings)?.List(settings)
    End Function

    Private Shared Function GetImplementation(settings As FilesSettings) As FilesBase
        If settings Is Nothing Then Return Nothing
        If settings.UseGallery Then
            Return New FilesGallery
        Else
            Return New FilesCustom
        End If
    End Function



    <Serializable>
    Public Class FilesSettings
        Inherits ModuleSettingsBase(Of FilesSettings)

        ''' <summary>
        ''' Each key must match the one written in Save. A missing boolean key falls back to False
        ''' and galleryid to 0, while folder is read without an explicit default.
        ''' </summary>
        Protected Overrides Sub OnLoad(values As Hashtable)
            ShowCreator = ReadValue(values, "showcreator", False)
            ShowDate = ReadValue(values, "showcreatedate", False)
            ShowDescription = ReadValue(values, "showdescription", False)
            ShowCategory = ReadValue(values, "showcategory", False)
            UseDirectLink = ReadValue(values, "directlink", False)
            SyncDelete = ReadValue(values, "syncdelete", False)
            FolderName = ReadValue(values, "folder")


            UseGallery = ReadValue(values, "usegallery", False)
            GalleryId = ReadValue(values, "galleryid", 0)
        End Sub

        ''' <summary>
        ''' Writes the same keys that OnLoad reads, so renaming a key on only one side loses that
        ''' setting on the next load.
        ''' </summary>
        Public Overrides Function Save() As Boolean
            Dim values As New Hashtable
            values.Add("showcreator", ShowCreator)
            values.Add("showcreatedate", ShowDate)
            values.Add("showdescription", ShowDescription)
            values.Add("showcategory", ShowCategory)
            values.Add("directlink", UseDirectLink)
            values.Add("syncdelete", SyncDelete)
            values.Add("folder", FolderName)

            values.Add("usegallery", UseGallery)
            values.Add("galleryid", GalleryId)
            Return Save(Id, values)
        End Function

        Public Property ShowCreator As Boolean
        Public Property ShowDate As Boolean
        Public Property ShowDescription As Boolean
        Public Property ShowCategory As Boolean
        Public Property UseDirectLink As Boolean
        Public Property UseGallery As Boolean
        Public Property GalleryId As Integer
        Public Property SyncDelete As Boolean
        Public Property FolderName As String

    End Class

    Friend MustInherit Class FilesBase
        Public MustOverride Function List(settings As FilesSettings) As IEnumerable(Of FileItem)
    End Class


    <Serializable>
    Public Class FileItem
        Public Overridable Property Id As Integer
        Public Overridable Property Name As String
        Public Overridable Property Creator As String
        Public Overridable Property Creation As Date?
        Public Overridable Property Description As String
        Public Overridable Property Category As String
        Public Overridable ReadOnly Property Url As String
        Friend Overridable Property FileName As String
        ''' <summary>
        ''' Derives the lowercase extension from the trimmed FileName. For example, " Report.PDF "
        ''' gives "pdf", and "archive.tar.gz" gives "gz". Only letters and digits after the last dot
        ''' count, so "notes.v-2" or a name with no dot gives an empty string.
        ''' </summary>
        Public Overridable ReadOnly Property FileType As String
            Get
                Dim result As String = String.Empty
                If Not String.IsNullOrWhiteSpace(FileName) Then
                    Dim m As Match = Regex.Match(FileName.Trim, "(?is)\.(?<ext>[a-z0-9]+)$")
                    If m.Success Then
                        result = m.Groups("ext").Value.ToLowerInvariant
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Does nothing for a Nothing or empty stream. A name that fails IsExtentionValid raises
        ''' NotSupportedException with the glossary text before anything is written. The directory
        ''' is created first, the stream is rewound so any data already read is still copied in
        ''' full, and File.Create overwrites an existing file of the same name.
        ''' </summary>
        Protected Sub SaveFile(fullname As String, content As IO.Stream)
            If Not content Is Nothing AndAlso content.Length > 0 Then
                If Settings.Readers.IsExtentionValid(fullname) Then
                    ' The token from StartImpersonation is ended in the Finally block, so the
                    ' identity reverts even if creating the folder or copying the stream throws.
                    Dim imp As String = Library.Impersonation.StartImpersonation(Library.Settings.GetSetting("WFFramework.Security.Credentials", ""))
                    Try
                    Library.Folders.Create(IO.Path.GetDirectoryName(fullname), Nothing)
                    Using fout As IO.FileStream = IO.File.Create(fullname)
                        content.Seek(0, IO.SeekOrigin.Begin)
                        content.CopyTo(fout)
                    End Using
                    Finally
                    Library.Impersonation.EndImpersonation(imp)
                    End Try
                Else
                    Throw New NotSupportedException(MngGlossary.GetText("illegalfile"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' A blank or missing path is ignored, so deleting a file that is already gone does
        ''' nothing.
        ''' </summary>
        Protected Sub DeleteFile(fullname As String)
            If String.IsNullOrWhiteSpace(fullname) OrElse Not IO.File.Exists(fullname) Then Return
            Dim imp As String = Library.Impersonation.StartImpersonation(Library.Settings.GetSetting("WFFramework.Security.Credentials", ""))
            Try
            IO.File.Delete(fullname)
            Finally
            Library.Impersonation.EndImpersonation(imp)
            End Try
        End Sub

        ''' <summary>
        ''' The base Save and Delete do nothing; only subclasses that override them store or remove
        ''' anything.
        ''' </summary>
        Friend Overridable Sub Save(file As IO.Stream)
        End Sub
        Friend Overridable Sub Delete()
        End Sub
    End Class

End Class
