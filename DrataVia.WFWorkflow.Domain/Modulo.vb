' Provides the data access for Modulo records: lookups by id, Guid or ASCXFile, sorted and
' filtered listing with paging, counts, and create, update and delete, all passed to DBContext
' with the application cache type. It also works out which modules used by a process's activities
' implement IWMessage, by loading the type named in AssemblyInfo through reflection, and returns
' their message configuration and presentation controls. Each of these message lookups caches its
' result per key, storing an empty string for negative answers. Module icons are loaded lazily
' into a module-wide dictionary under a lock. The folder they are read from is set by whichever
' GetImage call first triggers the load.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects
Imports System.IO
Imports System.Web
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports CacheManagement = DrataVia.Library.CacheManagement

Public Module Modulo

    ''' <summary>
    ''' Shared by every caller and keyed by the full icon path built by LoadImageSources. It is
    ''' swapped as a whole when loaded, never filled in place.
    ''' </summary>
    Private _gpsImageSources As New Dictionary(Of String, Drawing.Image)
    ''' <summary>
    ''' Serializes LoadImageSources so concurrent first calls do not each read every icon file.
    ''' </summary>
    Private ReadOnly _gpsImageSourcesLock As New Object

    '-------------- CRUD Methods
    Public Function GetInfo(itemId As Int32) As DrataVia.WFWorkflow.Objects.Modulo
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Modulo)(itemId, Nothing, Nothing, CacheManagement.CacheType.Application)
    End Function

    Public Function GetInfobyGuid(Guid As String) As DrataVia.WFWorkflow.Objects.Modulo
        ' Column names are passed as strings, so "Guid" must match the persisted property name.
        Return DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Modulo)("Guid", Guid, Nothing, Nothing, CacheManagement.CacheType.Application)
    End Function

    Public Function GetInfobyASCXName(ASCXName As String) As DrataVia.WFWorkflow.Objects.Modulo
        ' Looks up by the ASCXFile column. GetNewObject stores "-" there for modules with no
        ' control.
        Return DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Modulo)("ASCXFile", ASCXName, Nothing, Nothing, CacheManagement.CacheType.Application)
    End Function

    Public Sub Delete(ItemId As Int32)
        ' The id is passed to DeleteItem as text.
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.Modulo)(ItemId.ToString, String.Empty, False)
    End Sub

    Public Function ListCategorias() As IEnumerable
        Return DBContext.ListDistinctValues(Of DrataVia.WFWorkflow.Objects.Modulo)("Categoria", True, Nothing, CacheManagement.CacheType.Application)
    End Function

    ''' <summary>
    ''' Passing categoria filters on equality. Passing incluirBasicos False excludes rows whose
    ''' OwnerId is Constantes.ClassIds.ModulosBasicos, and both conditions are ANDed when both
    ''' apply.
    ''' </summary>
    Public Function List(Optional ByVal categoria As String = Nothing, Optional incluirBasicos As Boolean = True, Optional sortField As String = Nothing, Optional ascending As Boolean = True, Optional maximumRows As Int32 = 0, Optional startRowIndex As Int32 = 0) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Modulo)
        Dim sortCriterias As List(Of ISortCriteria)
        If Not String.IsNullOrWhiteSpace(sortField) Then
            sortCriterias = Sort.CreateSortList(sortField, ascending)
        Else
            ' With no sortField, rows are ordered by Order and then by Titulo, both ascending.
            sortCriterias = Sort.CreateSortList("Order", True)
            sortCriterias.Add(Sort.CreateSortCriteria("Titulo", True))
        End If

        Dim filter As FilterItem = Nothing
        If Not String.IsNullOrWhiteSpace(categoria) Then
            filter = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Categoria", IListFilter.CompareType.Equal, categoria, True))
        End If

        If Not incluirBasicos Then
            If filter Is Nothing Then
                filter = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("OwnerId", IListFilter.CompareType.DifferentFrom, Constantes.ClassIds.ModulosBasicos, True))
            Else
                ' A category filter already exists here, so the owner exclusion is ANDed onto it
                ' instead of replacing it.
                filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("OwnerId", IListFilter.CompareType.DifferentFrom, Constantes.ClassIds.ModulosBasicos, True)))
            End If
        End If


        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Modulo)(sortCriterias, filter, Nothing, maximumRows, startRowIndex, Nothing, True, CacheManagement.CacheType.Application)
    End Function

    ''' <summary>
    ''' Applies only the owner exclusion used by List and no category filter, so it does not match a
    ''' category-filtered List call.
    ''' </summary>
    Public Function ListCount(incluirBasicos As Boolean) As Int32

        Dim filter As FilterItem = Nothing
        If Not incluirBasicos Then
            filter = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("OwnerId", IListFilter.CompareType.DifferentFrom, Constantes.ClassIds.ModulosBasicos, True))
        End If


        Return DBContext.CountItems(Of DrataVia.WFWorkflow.Objects.Modulo)(filter, True, CacheManagement.CacheType.Application)
    End Function

    ''' <summary>
    ''' Builds an unsaved object to hand to Create. For example, an empty moduleControl gives
    ''' ASCXFile "-" and Interativo False, while "x.ascx" gives ASCXFile "x.ascx" and Interativo
    ''' True.
    ''' </summary>
    Public Function GetNewObject(identifier As String, title As String, moduleControl As String, admURL As String, categKey As String, icon As String, order As Int16) As DrataVia.WFWorkflow.Objects.Modulo
        Dim newItem As New DrataVia.WFWorkflow.Objects.Modulo
        With newItem
            .ASCXFile = If(String.IsNullOrWhiteSpace(moduleControl), "-", moduleControl)
            .ASPXAdm = admURL
            .CanHaveMarker = True
            .CategoryKey = categKey
            .Guid = identifier
            .Icone = icon
            .Interativo = Not String.IsNullOrWhiteSpace(moduleControl)
            .Order = order
            .OwnerId = "9F34542D-C55B-4E52-8239-135B5C27B88E"
            .Titulo = title
            .GuidSucessor = String.Empty
            .GuidAntecessor = String.Empty
            .PopAdmWidth = 800
            .PopAdmHeight = 600
        End With

        Return newItem
    End Function

    ''' <summary>
    ''' The returned Id is read from ItemInfo after AddItem has run.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Modulo) As Int32
        DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.Modulo)(ItemInfo, Nothing)
        Return ItemInfo.Id
    End Function

    Public Sub Update(ItemInfo As DrataVia.WFWorkflow.Objects.Modulo)
        DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.Modulo)(ItemInfo, Nothing)
    End Sub

    '-- Mensagem: Obtém os módulos em execução em um processo cujas atividades que suportam mensagens
    Public Function ListModulosMensagem(processoId As Int32) As Dictionary(Of String, String)
        ' Maps each module's Titulo to its Guid for the modules whose type implements IWMessage.
        Dim liModulosMnsg As New Dictionary(Of String, String)
        Dim moduloInfo As DrataVia.WFWorkflow.Objects.Modulo
        Dim modulosProcesso() As Int32
        Dim mensagemGuid As String

        'Obter os módulos envvolvidos no processo
        modulosProcesso = (From m In Atividade.List(processoId, "", "", Nothing) Select m.ModuloId).Distinct.ToArray

        'Nota-se que os módulos estão em sequência, logo há possibilidade de ocorrência de repetições
        For Each moduloId In modulosProcesso
            ' A ModuloId of zero or less means the activity has no module, so it is skipped.
            If moduloId > 0 Then
                moduloInfo = Modulo.GetInfo(moduloId)
                If Not String.IsNullOrWhiteSpace(moduloInfo.AssemblyInfo) Then
                    ' AssemblyInfo holds "assembly file|type name". For "Mod.dll|Ns.Tipo", Mod.dll
                    ' is loaded and Ns.Tipo is inspected. The cache key is per AssemblyInfo, so
                    ' modules sharing it share the answer.
                    Dim cacheKey As String = String.Format("Lorvavex.ListModulosMensagem.{0}", moduloInfo.AssemblyInfo)
                    mensagemGuid = CacheManagement.GetFromCache(cacheKey)
                    ' Nothing means the key is not cached yet. A cached empty string means "no
                    ' IWMessage" and skips the reflection.
                    If mensagemGuid Is Nothing Then
                        Dim asmbly As System.Reflection.Assembly
                        ' Outside a web request the assembly is loaded from the
                        ' WFWorkflow.ModulesPath setting; inside one it comes from the site's bin
                        ' folder.
                        If HttpContext.Current Is Nothing Then
                            asmbly = System.Reflection.Assembly.LoadFrom(Path.Combine(DrataVia.Library.Settings.GetSetting(Of String)("WFWorkflow.ModulesPath", String.Empty), moduloInfo.AssemblyInfo.Split("|")(0).Trim))
                        Else
                            asmbly = System.Reflection.Assembly.LoadFrom(Settings.AppSettings.Paths.RootPhysical & "bin\" & moduloInfo.AssemblyInfo.Split("|")(0).Trim)
                        End If

                        ' The interface is matched by name only.
                        If asmbly.GetType(moduloInfo.AssemblyInfo.Split("|")(1).Trim).GetInterface("IWMessage") IsNot Nothing Then
                            mensagemGuid = moduloInfo.Guid
                        Else
                            mensagemGuid = String.Empty
                        End If
                        ' Negative results are cached as an empty string too, so the assembly is
                        ' probed once per key.
                        CacheManagement.SaveToCache(cacheKey, mensagemGuid)
                    End If
                    If Not String.IsNullOrWhiteSpace(mensagemGuid) Then
                        liModulosMnsg.Add(moduloInfo.Titulo, mensagemGuid)
                    End If
                End If
            End If
        Next
        Return liModulosMnsg
    End Function

    ''' <summary>
    ''' Caches the IWMessage MessageConfigurationControl per module Guid. An empty string is cached
    ''' when the module has no AssemblyInfo or lacks the interface.
    ''' </summary>
    Public Function GetControleConfigMensagem(moduloGuid As String) As String
        Dim retVal As String
        Dim cacheKey As String = String.Format("Lorvavex.GetControleConfigMensagem.{0}", moduloGuid)
        retVal = CacheManagement.GetFromCache(cacheKey)
        If retVal IsNot Nothing Then Return retVal
        retVal = String.Empty
        Dim moduloInfo = Modulo.GetInfobyGuid(moduloGuid)
        If Not String.IsNullOrWhiteSpace(moduloInfo.AssemblyInfo) AndAlso Tools.Assemblies.HasModuleInterface(moduloInfo.Id, "IWMessage") Then
            Dim msgContext As IWMessage = CType(Tools.Assemblies.GetModuleInstance(moduloInfo.Id), IWMessage)
            retVal = msgContext.MessageConfigurationControl
        End If

        CacheManagement.SaveToCache(cacheKey, retVal)

        Return retVal
    End Function

    ''' <summary>
    ''' Same as GetControleConfigMensagem but returns MessagePresentationControl, under its own
    ''' cache key so both values are cached independently.
    ''' </summary>
    Public Function GetControleMostraMensagem(moduloGuid As String) As String
        Dim retVal As String
        Dim cacheKey As String = String.Format("Lorvavex.GetControleMostraMensagem.{0}", moduloGuid)
        retVal = CacheManagement.GetFromCache(cacheKey)
        If retVal IsNot Nothing Then Return retVal
        retVal = String.Empty
        Dim moduloInfo = Modulo.GetInfobyGuid(moduloGuid)
        If Not String.IsNullOrWhiteSpace(moduloInfo.AssemblyInfo) AndAlso Tools.Assemblies.HasModuleInterface(moduloInfo.Id, "IWMessage") Then
            Dim msgContext As IWMessage = CType(Tools.Assemblies.GetModuleInstance(moduloInfo.Id), IWMessage)
            retVal = msgContext.MessagePresentationControl
        End If

        CacheManagement.SaveToCache(cacheKey, retVal)

        Return retVal
    End Function


    ''' <summary>
    ''' Set by GetImage. When it is empty, icons resolve against the root content path.
    ''' </summary>
    Private _rootPath As String

    Private ReadOnly Property RootPath As String
        Get
            If Not String.IsNullOrWhiteSpace(_rootPath) Then
                Return _rootPath
            Else
                Return Settings.AppSettings.Paths.RootContentPhysical
            End If
        End Get
    End Property

    Public ReadOnly Property gpsImageSources As Dictionary(Of String, Drawing.Image)
        Get
            ' An empty dictionary triggers a load on each access, including when no icon file
            ' could be read.
            If _gpsImageSources IsNot Nothing AndAlso _gpsImageSources.Count > 0 Then Return _gpsImageSources
            LoadImageSources()
            Return _gpsImageSources
        End Get
    End Property

    Public Function GetImage(imagePath As String) As System.Drawing.Image
        Try
            ' Takes the folder part of imagePath as the icon root before any load happens. For
            ' "C:\c\i\a.png", _rootPath becomes "C:\c\i" and the lookup key stays "C:\c\i\a.png",
            ' which matches only if some module's Icone is "a.png". A Nothing path throws on
            ' Contains and falls into the catch, returning Nothing.
            If imagePath.Contains("\") Then _rootPath = imagePath.Substring(0, imagePath.LastIndexOf("\"))
            If gpsImageSources.ContainsKey(imagePath) Then
                Return gpsImageSources(imagePath)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub LoadImageSources()
        SyncLock (_gpsImageSourcesLock)
            ' Checked again inside the lock because another thread may have finished loading while
            ' this one waited.
            If _gpsImageSources.Count > 0 Then Return
            ' Built locally and assigned at the end, so readers of the shared field never see a
            ' half-filled dictionary.
            Dim loaded As New Dictionary(Of String, Drawing.Image)
            ' Includes the basic modules, so their icons are loaded as well.
            For Each moduleInfo In List(, True)
                Dim fileName As String = Path.Combine(RootPath, moduleInfo.Icone)
                ' Modules sharing an icon file cause it to be read only once.
                If Not loaded.ContainsKey(fileName) Then
                    Dim icon = LoadImage(fileName)
                    ' Missing or unreadable files are left out rather than stored as Nothing.
                    If icon IsNot Nothing Then
                        loaded.Add(fileName, icon)
                    End If
                End If
            Next
            _gpsImageSources = loaded
        End SyncLock
    End Sub

    Private Function LoadImage(filename As String) As System.Drawing.Image
        Try
            Dim bfileArray As Byte()
            ' The Bitmap is made from an in-memory copy, so the image file itself is not kept open
            ' while the Bitmap lives.
            bfileArray = System.IO.File.ReadAllBytes(filename)
            Dim ms As New System.IO.MemoryStream(bfileArray)
            ms.Position = 0
            Return New System.Drawing.Bitmap(ms)
        Catch ex As Exception
            ' Any read or decode failure yields Nothing, which LoadImageSources skips.
            Return Nothing
        End Try
    End Function

End Module
