' Backs file lists with WFFile database records tied to a module's content id, plus files kept in
' a folder under the current page area's path. List and Read wrap the records in CustomFile, which
' keeps the module settings so that its Url, Save and Delete can resolve that folder. Save writes
' the uploaded stream to disk before adding or updating the record. Delete removes the record and,
' when SyncDelete is set, the disk file as well.
Imports System.Web.Hosting
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Base
Imports DrataVia.ValdaRex.PortalCore.Handlers

Friend Class FilesCustom
    Inherits Files.FilesBase

    Public Overrides Function List(settings As Files.FilesSettings) As IEnumerable(Of Files.FileItem)
        ' Records are matched on ContentId equal to the settings Id, so each module instance lists
        ' only its own files; settings is dereferenced here without a Nothing check.
        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("ContentId", DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, settings.Id))
        Dim lst = DBContext.ListItems(Of WFFile)(Sort.CreateSortList("Title"), listFilter, Nothing, , , Nothing, True, CacheType.Site)
        If lst Is Nothing Then lst = New List(Of WFFile)
        ' ToArray builds all the wrappers at once rather than lazily.
        Return (From WFFile As WFFile In lst Select New CustomFile(WFFile, settings)).ToArray
    End Function


    <Serializable>
    Private Class CustomFile
        Inherits Files.FileItem

        Public Sub New()
        End Sub

        Public Sub New([file] As WFFile, settings As Files.FilesSettings)
            Me.ModuleSettings = settings

            If Not [file] Is Nothing Then
                Me.Id = [file].Id
                Me.Name = [file].Title
                Me.Creator = [file].Creator
                Me.Creation = [file].CreationDate
                Me.Description = [file].Description
                Me.Category = [file].Category
                Me.FileName = [file].Filename
            End If

        End Sub

        Private Property ModuleSettings As Files.FilesSettings

        Public Overrides ReadOnly Property Url As String
            Get
                Dim result As String
                ' The location is built from the current request's area path, so the Url depends
                ' on the page being served. With UseDirectLink it is the plain folder path;
                ' otherwise DownloadHandler issues a link that expires one hour from now.
                Dim location As String = $"{GetDestinationPath(ModuleSettings)}/{Me.FileName}"
                If If(ModuleSettings?.UseDirectLink, False) Then
                    result = location
                Else
                    result = DownloadHandler.GetLink(location, Now.AddHours(1), "")
                End If
                Return result
            End Get
        End Property

        Friend Overrides Sub Save([file] As IO.Stream)
            ' An Id with no stored record, including the Id 0 of items from Create, gets a new
            ' WFFile, which then takes the add branch below.
            Dim item As WFFile = If(DBContext.GetItem(Of WFFile)(Me.Id, Nothing, Nothing, CacheType.Site), New WFFile)
            If Not [file] Is Nothing AndAlso [file].Length > 0 Then
                ' The base name is passed through Library.Text.ClearString and the whole name is
                ' lowercased. FileName keeps this new value, and that value is what the record
                ' stores.
                Me.FileName = $"{Library.Text.ClearString(IO.Path.GetFileNameWithoutExtension(Me.FileName))}{IO.Path.GetExtension(Me.FileName)}".ToLowerInvariant
                SaveFile(IO.Path.Combine(HostingEnvironment.MapPath(GetDestinationPath(ModuleSettings)), Me.FileName), [file])
            End If

            item.Title = Me.Name
            item.Description = Me.Description
            item.Category = Me.Category
            item.Filename = Me.FileName
            item.ContentId = ModuleSettings.Id

            ' Free fields left as Nothing are stored as empty strings.
            item.Free1 = If(item.Free1, String.Empty)
            item.Free2 = If(item.Free2, String.Empty)
            item.Free3 = If(item.Free3, String.Empty)
            If item.Id > 0 Then
                DBContext.UpdateItem(Of WFFile)(item, Nothing)
            Else
                ' Creator and creation date are set only on insert, so updates keep the stored
                ' values. A Nothing Creator falls back to the current user.
                item.Creator = If(Me.Creator, Settings.CurrentUser.ToString)
                item.CreationDate = Now
                DBContext.AddItem(Of WFFile)(item, Nothing)
            End If
        End Sub

        Friend Overrides Sub Delete()
            ' The record is deleted by its Id as a string before the disk file is touched, so if
            ' deleting the file throws, the record is already gone.
            DBContext.DeleteItem(Of WFFile)(Me.Id.ToString, Nothing, False)
            If If(ModuleSettings?.SyncDelete, False) Then
                DeleteFile(IO.Path.Combine(HostingEnvironment.MapPath(GetDestinationPath(ModuleSettings)), Me.FileName))
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Joins the area path and FolderName with no separator, so any slash must come from one of the
    ''' two.
    ''' </summary>
    Private Shared Function GetDestinationPath(fileSettings As Files.FilesSettings) As String
        Return Area.GetPath(Settings.Request.CurrentPage.Area.Id) + fileSettings.FolderName
    End Function

    ''' <summary>
    ''' Returns Nothing when the folder does not exist. Otherwise it returns the lowercased bare
    ''' names of the top-level files, which can be compared with the lowercased names that Save
    ''' writes.
    ''' </summary>
    Friend Shared Function ListDiskFiles(settings As Files.FilesSettings) As IEnumerable(Of String)
        Dim folder As String = HostingEnvironment.MapPath(GetDestinationPath(settings))
        If Not IO.Directory.Exists(folder) Then Return Nothing
        Return (From f As String In IO.Directory.GetFiles(folder, "*.*", IO.SearchOption.TopDirectoryOnly) Select IO.Path.GetFileName(f).ToLowerInvariant).ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing for an id with no record.
    ''' </summary>
    Friend Shared Function Read(itemid As Integer, settings As Files.FilesSettings) As Files.FileItem
        Dim result As Files.FileItem = Nothing
        Dim item As WFFile = DBContext.GetItem(Of WFFile)(itemid, Nothing, Nothing, CacheType.Site)
        If Not item Is Nothing Then result = New CustomFile(item, settings)
        Return result
    End Function

    ''' <summary>
    ''' The new item has Id 0, so its Save adds a record.
    ''' </summary>
    Friend Shared Function Create(settings As Files.FilesSettings) As Files.FileItem
        Return New CustomFile(Nothing, settings)
    End Function
End Class
