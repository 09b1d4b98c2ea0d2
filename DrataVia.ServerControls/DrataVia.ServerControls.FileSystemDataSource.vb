' Exposes a folder tree on disk as hierarchical data for ASP.NET data-bound controls.
' GetHierarchicalView creates and caches one view per view path. The view's Select turns BasePath
' plus that path into a physical folder and lists its entries, and each entry becomes a node that
' lists its own children only when asked. Every level applies the same search pattern, which may
' hold several patterns joined by semicolons, and the same case-insensitive exclusion text. Nodes
' keep a path built from their parent's path, so GetParent can step back up the tree.
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Demands at least Minimal ASP.NET hosting permission from callers under code access security.
''' </summary>
<System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal)> _
Public Class FileSystemDataSource
    Inherits HierarchicalDataSourceControl

#Region " Properties "

    ''' <summary>
    ''' Cache of views for this control instance, keyed by view path, with a blank path stored under
    ''' "ROOTITEM"; GetHierarchicalView creates it on first use.
    ''' </summary>
    Dim _View As System.Collections.Generic.Dictionary(Of String, FileSystemDataSourceView)
    ''' <summary>
    ''' Folder the tree starts from. It is read as a virtual path unless PhysicalAddress is set, and
    ''' GetHierarchicalView fills it with the application path when it is blank.
    ''' </summary>
    Private _BasePath As String
    Public Property BasePath() As String
        Get
            Return _BasePath
        End Get
        Set(ByVal Value As String)
            _BasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Any entry whose full physical name contains this text, ignoring case, is left out at every
    ''' level of the tree.
    ''' </summary>
    Private _ExcludePath As String
    Public Property ExcludePath As String
        Get
            Return _ExcludePath
        End Get
        Set(ByVal Value As String)
            _ExcludePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Either one pattern such as "*.aspx" or several joined by semicolons; an empty value lists
    ''' every entry.
    ''' </summary>
    Private _SearchPattern As String = String.Empty
    Public Property SearchPattern() As String
        Get
            Return _SearchPattern
        End Get
        Set(ByVal Value As String)
            _SearchPattern = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, the base and view paths are used as physical paths and node paths use
    ''' backslashes; otherwise they go through MapPath and use forward slashes.
    ''' </summary>
    Private _PhysicalAddress As Boolean = False
    Public Property PhysicalAddress() As Boolean
        Get
            Return _PhysicalAddress
        End Get
        Set(ByVal value As Boolean)
            _PhysicalAddress = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Unpacks the array built by SaveViewState: index 0 is the base state, and 1 to 3 hold the
    ''' base path, the physical flag and the exclude path, so both methods must keep the same order.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        Dim d() As Object = savedState
        Me._BasePath = d(1)
        Me._PhysicalAddress = d(2)
        Me._ExcludePath = d(3)
        MyBase.LoadViewState(d(0))

    End Sub

    Protected Overrides Function SaveViewState() As Object

        Return New Object() {MyBase.SaveViewState(), _BasePath, _PhysicalAddress, _ExcludePath}

    End Function

    ''' <summary>
    ''' Returns the cached view for the path and creates it on the first request. A view keeps the
    ''' settings it was built with, so changing BasePath or the filters after a view exists does not
    ''' change that view.
    ''' </summary>
    Protected Overrides Function GetHierarchicalView(ByVal viewPath As String) As System.Web.UI.HierarchicalDataSourceView

        Dim RetVal As FileSystemDataSourceView = Nothing
        ' The default is written through the property, so it is also kept in view state.
        If String.IsNullOrWhiteSpace(BasePath) Then BasePath = HttpContext.Current.Request.ApplicationPath

        If _View Is Nothing Then _View = New System.Collections.Generic.Dictionary(Of String, FileSystemDataSourceView)

        Dim viewpathkey As String = viewPath
        ' Nothing and blank paths share one key because both mean the root.
        If String.IsNullOrWhiteSpace(viewpathkey) Then viewpathkey = "ROOTITEM"
        If _View.ContainsKey(viewpathkey) Then
            RetVal = _View(viewpathkey)
        Else
            ' The original viewPath is passed on, not the key, so the root view appends an empty
            ' path to the base.
            RetVal = New FileSystemDataSourceView(_BasePath, viewPath, _PhysicalAddress, _SearchPattern, _ExcludePath)
            _View.Add(viewpathkey, RetVal)
        End If

        Return RetVal
    End Function

    Private Class FileSystemDataSourceView
        Inherits HierarchicalDataSourceView

        Private _viewPath As String
        Private _basePath As String
        Private _PhysicalAddress As Boolean = False
        Private _SearchPattern As String
        Private _ExcludePath As String

        Public Sub New(ByVal BasePath As String, ByVal viewPath As String, _
                       ByVal PhysicalAddress As Boolean, ByVal SearchPattern As String, _
                       ByVal ExcludePath As String)
            _viewPath = viewPath
            _basePath = BasePath
            _PhysicalAddress = PhysicalAddress
            _SearchPattern = SearchPattern
            _ExcludePath = ExcludePath
        End Sub

        ''' <summary>
        ''' Lists the folder at base path plus view path. For example, base "/app" and view "/img"
        ''' give "/app/img", which MapPath turns into a physical folder unless PhysicalAddress is
        ''' set. When Folders.Exists reports no such folder, the list comes back empty.
        ''' </summary>
        Public Overrides Function [Select]() As System.Web.UI.IHierarchicalEnumerable

            Dim Request As System.Web.HttpRequest = HttpContext.Current.Request
            Dim PhysicalPath As String = _basePath & _viewPath
            If Not _PhysicalAddress Then PhysicalPath = HttpContext.Current.Request.MapPath(PhysicalPath)

            Dim FileSystemDataContainer As New FileSystemHierarchicalEnumerable

            If DrataVia.Library.Folders.Exists(PhysicalPath) Then

                Dim di As New System.IO.DirectoryInfo(PhysicalPath)
                Dim fsi As System.IO.FileSystemInfo

                If String.IsNullOrWhiteSpace(_SearchPattern) Then
                    ' With no pattern, every file and subfolder is taken.
                    For Each fsi In (di).GetFileSystemInfos()
                        ' Both sides are lower-cased, so an exclude value of "Backup" hides any
                        ' entry whose full name contains "\backup\".
                        If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                            ' Root entries get the view path as their parent path, which Path and
                            ' GetParent build on.
                            FileSystemDataContainer.Add(New FileSystemHierarchyData(fsi, _viewPath, _PhysicalAddress, _SearchPattern, _ExcludePath))
                        End If
                    Next
                ElseIf _SearchPattern.IndexOf(";") = -1 Then
                    For Each fsi In (di).GetFileSystemInfos(_SearchPattern)
                        If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                            FileSystemDataContainer.Add(New FileSystemHierarchyData(fsi, _viewPath, _PhysicalAddress, _SearchPattern, _ExcludePath))
                        End If
                    Next
                Else
                    ' Each pattern is enumerated in turn and its results are appended in pattern
                    ' order. So "*.jpg;*.png" lists all jpg entries before the png ones, and an
                    ' entry that matches two patterns is added once for each.
                    Dim _patterns() As String = _SearchPattern.Split(";"c)
                    For _searchitem_ctr As Integer = 0 To UBound(_patterns)
                        For Each fsi In (di).GetFileSystemInfos(_patterns(_searchitem_ctr))
                            If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                                ' The whole pattern string is handed on, not the single piece, so
                                ' each child splits it again.
                                FileSystemDataContainer.Add(New FileSystemHierarchyData(fsi, _viewPath, _PhysicalAddress, _SearchPattern, _ExcludePath))
                            End If
                        Next
                    Next
                End If
            End If

            Return FileSystemDataContainer

        End Function

        ''' <summary>
        ''' ArrayList whose elements are all FileSystemHierarchyData nodes, so GetHierarchyData
        ''' returns the element itself.
        ''' </summary>
        Private Class FileSystemHierarchicalEnumerable
            Inherits System.Collections.ArrayList
            Implements System.Web.UI.IHierarchicalEnumerable

            Public Overridable Function GetHierarchyData(ByVal enumeratedItem As Object) As System.Web.UI.IHierarchyData Implements System.Web.UI.IHierarchicalEnumerable.GetHierarchyData
                Return enumeratedItem
            End Function

        End Class

        ''' <summary>
        ''' One file or folder node. It stores its parent's path, not its own. Path appends its
        ''' name, and GetChildren passes that Path down as the children's parent path.
        ''' </summary>
        Private Class FileSystemHierarchyData
            Implements IHierarchyData

            Private fileSystemObject As System.IO.FileSystemInfo = Nothing
            Private _ParentPath As String
            Private _PhysicalAddress As Boolean = False
            Private _SearchPattern As String
            Private _ExcludePath As String

            Public Sub New(ByVal obj As System.IO.FileSystemInfo, ByVal ParentPath As String, _
                           ByVal PhysicalAddress As Boolean, ByVal SearchPattern As String, ByVal ExcludePath As String)
                fileSystemObject = obj
                _ParentPath = ParentPath
                _PhysicalAddress = PhysicalAddress
                _SearchPattern = SearchPattern
                _ExcludePath = ExcludePath
            End Sub

            Public Overrides Function ToString() As String
                Return fileSystemObject.Name
            End Function

            Public Overridable ReadOnly Property Type As String Implements System.Web.UI.IHierarchyData.Type
                Get
                    Return "FileSystemData"
                End Get
            End Property

            ''' <summary>
            ''' Only objects whose exact type is DirectoryInfo are expanded, and files return an
            ''' empty list. Folders use the same pattern and exclusion rules as Select.
            ''' </summary>
            Public Overridable Function GetChildren() As System.Web.UI.IHierarchicalEnumerable Implements System.Web.UI.IHierarchyData.GetChildren

                Dim dir As New FileSystemHierarchicalEnumerable

                If fileSystemObject.GetType Is GetType(IO.DirectoryInfo) Then

                    Dim di As IO.DirectoryInfo = CType(fileSystemObject, IO.DirectoryInfo)
                    Dim fsi As IO.FileSystemInfo

                    If String.IsNullOrWhiteSpace(_SearchPattern) Then
                        For Each fsi In di.GetFileSystemInfos()
                            If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                                ' Children receive this item's own path, extended by this
                                ' folder's name.
                                dir.Add(New FileSystemHierarchyData(fsi, Me.Path, _PhysicalAddress, _SearchPattern, _ExcludePath))
                            End If
                        Next
                    ElseIf _SearchPattern.IndexOf(";") = -1 Then
                        For Each fsi In di.GetFileSystemInfos(_SearchPattern)
                            If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                                dir.Add(New FileSystemHierarchyData(fsi, Me.Path, _PhysicalAddress, _SearchPattern, _ExcludePath))
                            End If
                        Next
                    Else
                        Dim _patterns() As String = _SearchPattern.Split(";"c)
                        For _searchitem_ctr As Integer = 0 To UBound(_patterns)
                            For Each fsi In di.GetFileSystemInfos(_patterns(_searchitem_ctr))
                                If String.IsNullOrWhiteSpace(_ExcludePath) OrElse Not fsi.FullName.ToLower.Contains(_ExcludePath.ToLower) Then
                                    dir.Add(New FileSystemHierarchyData(fsi, Me.Path, _PhysicalAddress, _SearchPattern, _ExcludePath))
                                End If
                            Next
                        Next
                    End If
                End If

                Return dir

            End Function

            ''' <summary>
            ''' Builds the parent node by cutting the last segment from the stored parent path to
            ''' get the grandparent's path. With forward slashes, a node whose parent path is
            ''' "/docs/reports" yields a parent whose own parent path is "/docs", and that parent's
            ''' Path is "/docs/" plus its name. A blank parent path means the node sits at the root
            ''' view, so Nothing is returned.
            ''' </summary>
            Public Overridable Function GetParent() As System.Web.UI.IHierarchyData Implements System.Web.UI.IHierarchyData.GetParent

                Dim dir As New FileSystemHierarchicalEnumerable

                If String.IsNullOrEmpty(_ParentPath) Then Return Nothing
                Dim sep As String = If(_PhysicalAddress, "\", "/")
                Dim sepIndex As Integer = _ParentPath.LastIndexOf(sep)
                ' With no separator the grandparent path is empty, so the rebuilt parent will
                ' itself report no parent.
                Dim grandParentPath As String = If(sepIndex < 0, String.Empty, _ParentPath.Substring(0, sepIndex))

                If fileSystemObject.GetType Is GetType(IO.DirectoryInfo) Then

                    ' Folders step up through DirectoryInfo.Parent and files through
                    ' FileInfo.Directory; any other FileSystemInfo type gets Nothing.
                    Return New FileSystemHierarchyData(CType(fileSystemObject, IO.DirectoryInfo).Parent, grandParentPath, _PhysicalAddress, _SearchPattern, _ExcludePath)

                ElseIf fileSystemObject.GetType Is GetType(IO.FileInfo) Then

                    Return New FileSystemHierarchyData(CType(fileSystemObject, IO.FileInfo).Directory, grandParentPath, _PhysicalAddress, _SearchPattern, _ExcludePath)

                End If

                Return Nothing

            End Function

            Public ReadOnly Property Item() As Object Implements System.Web.UI.IHierarchyData.Item
                Get
                    Return fileSystemObject
                End Get
            End Property

            ''' <summary>
            ''' Parent path, then separator, then the entry's ToString text. Entries of the root
            ''' view get a leading separator because their parent path is empty.
            ''' </summary>
            Public ReadOnly Property Path() As String Implements System.Web.UI.IHierarchyData.Path
                Get
                    If _PhysicalAddress Then
                        Return _ParentPath & "\" & fileSystemObject.ToString
                    Else
                        Return _ParentPath & "/" & fileSystemObject.ToString
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Answers without building child nodes. With several patterns, the search stops at the
            ''' first pattern that matches anything.
            ''' </summary>
            Public ReadOnly Property HasChildren() As Boolean Implements System.Web.UI.IHierarchyData.HasChildren
                Get
                    If fileSystemObject.GetType Is GetType(IO.DirectoryInfo) Then

                        Dim di As IO.DirectoryInfo = CType(fileSystemObject, IO.DirectoryInfo)

                        If String.IsNullOrWhiteSpace(_SearchPattern) Then
                            Return di.GetFileSystemInfos.Length > 0
                        ElseIf _SearchPattern.IndexOf(";") = -1 Then
                            Return di.GetFileSystemInfos(_SearchPattern).Length > 0
                        Else
                            Dim _patterns() As String = _SearchPattern.Split(";"c)
                            For _searchitem_ctr As Integer = 0 To UBound(_patterns)
                                If di.GetFileSystemInfos(_patterns(_searchitem_ctr)).Length > 0 Then Return True
                            Next
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End Get
            End Property

        End Class

    End Class

End Class
