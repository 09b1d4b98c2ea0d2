' Four ASP.NET server controls that extend stock web controls. ExtendedRepeater appends items one
' at a time after normal binding, keeping a running count that sets each new item's index and
' alternation. ExtendedUpdatePanel stores its CssClass and Tag in control state and wraps its
' children in a configurable element on full page renders. GroupPicker is a drop-down that fills
' itself with enabled roles filtered by owner, caches the role list per control and hides listed
' group ids. ImageUpload saves an uploaded gif, jpg or png, can shrink it to size limits and
' writes a thumbnail, optionally under impersonation.
Imports Telerik.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes


<ParseChildren(True)> _
<PersistChildren(False)> _
Public Class ExtendedRepeater
    Inherits Repeater
    ''' <summary>
    ''' View-state key that the ItemsCount setter writes each time the count is advanced.
    ''' </summary>
    Private Const ItemCountViewStateKey As String = "_!ItemCount"
    ''' <summary>
    ''' Empty until first read or set; the getter then seeds it.
    ''' </summary>
    Private _ItemsCount As Integer?


    Private Property ItemsCount() As Integer
        Get
            ' The first read seeds the count from Items.Count, so items made by ordinary DataBind
            ' are counted before AddItem appends. With 3 bound items, the first AddItem gets index
            ' 3.
            If Not _ItemsCount.HasValue Then
                _ItemsCount = Items.Count
            End If
            Return _ItemsCount.Value
        End Get
        Set(ByVal value As Integer)
            _ItemsCount = value
            ViewState(ItemCountViewStateKey) = value
        End Set
    End Property


    ''' <summary>
    ''' Builds one item by hand in the same order Repeater uses: templates, then ItemCreated, then
    ''' add to the control tree, then bind, then ItemDataBound.
    ''' </summary>
    Public Sub AddItem(ByVal dataItem As Object)
        Dim index As Integer = Me.ItemsCount
        ' Even indexes are Item and odd ones AlternatingItem, so appended rows keep the
        ' alternation of bound rows. Index 3 gives AlternatingItem.
        Dim type As ListItemType = If(index Mod 2 = 0, ListItemType.Item, ListItemType.AlternatingItem)

        Dim item As New RepeaterItem(index, type)
        Dim args As New RepeaterItemEventArgs(item)

        ' InitializeItem instantiates the item's template into it. This must happen before
        ' DataBind so the template's binding expressions exist to be evaluated.
        Me.InitializeItem(item)
        item.DataItem = dataItem

        Me.OnItemCreated(args)
        ' The item joins Controls before DataBind, so binding expressions run with the item
        ' already in the page's control tree.
        Me.Controls.Add(item)

        item.DataBind()

        Me.OnItemDataBound(args)

        ' The count advances only after binding and the ItemDataBound event succeed, so the next
        ' call gets the next index.
        Me.ItemsCount = index + 1
    End Sub
End Class
<DefaultProperty("ContentTemplate")>
<ToolboxData("<{0}:ExtendedUpdatePanel runat='server'><ContentTemplate></ContentTemplate></{0}:ExtendedUpdatePanel>")>
<ParseChildren(True)>
<PersistChildren(False)>
Public Class ExtendedUpdatePanel
    Inherits UpdatePanel
    ''' <summary>
    ''' Wraps the base panel's control state together with CssClass and Tag. It is marked
    ''' Serializable so the whole object can be written into page state.
    ''' </summary>
    <Serializable>
    Private Class ExtendedUpdatePanelState
        Public Property State As Object
        Public Property CssClass As String
        Public Property Tag As String
    End Class

    ''' <summary>
    ''' Control state is used so CssClass and Tag survive postbacks even when view state is turned
    ''' off.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New ExtendedUpdatePanelState() With {.State = MyBase.SaveControlState(), .CssClass = Me.CssClass, .Tag = Me.Tag}
    End Function

    Protected Overrides Sub LoadControlState(ByVal savedState As Object)
        Dim myState As Object = savedState
        ' State that is not the wrapper type is handed to the base class unchanged, so plain
        ' UpdatePanel state still loads.
        Dim s As ExtendedUpdatePanelState = TryCast(savedState, ExtendedUpdatePanelState)
        If s IsNot Nothing Then
            myState = s.State
            Me.CssClass = s.CssClass
            Me.Tag = s.Tag
        End If
        MyBase.LoadControlState(myState)
    End Sub

    Private _CssClass As String
    <DefaultValue("")>
    Public Property CssClass As String
        Get
            Return _CssClass
        End Get
        Set(ByVal value As String)
            _CssClass = value
        End Set
    End Property
    Private _Tag As String
    <DefaultValue("div")>
    <System.ComponentModel.Description("The tag to render for the UpdatePanel. The Default tag is 'div'")>
    Public Property Tag As String
        Get
            Return _Tag
        End Get
        Set(ByVal value As String)
            _Tag = value
        End Set
    End Property

    ''' <summary>
    ''' RenderMode is hidden from the designer, serialization and IntelliSense because the Tag
    ''' property decides which element is rendered. The property only passes through to the base
    ''' class.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Overloads Property RenderMode As UpdatePanelRenderMode
        Get
            Return MyBase.RenderMode
        End Get
        Set(ByVal value As UpdatePanelRenderMode)
            MyBase.RenderMode = value
        End Set
    End Property

    ''' <summary>
    ''' In an asynchronous postback only the children are rendered. The wrapper element with its id
    ''' is written on full renders only, and the client locates that element by ClientID for later
    ''' partial updates.
    ''' </summary>
    Protected Overrides Sub RenderChildren(ByVal writer As HtmlTextWriter)
        If Me.IsInPartialRendering Then
            MyBase.RenderChildren(writer)
            Exit Sub
        Else
            ' AddAttribute queues attributes for the next RenderBeginTag, so they must be added
            ' before the tag is opened.
            writer.AddAttribute(HtmlTextWriterAttribute.Id, Me.ClientID)
            If Not String.IsNullOrWhiteSpace(Me.CssClass) Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, Me.CssClass)
            End If
            ' A blank or whitespace Tag falls back to div.
            writer.RenderBeginTag(If(String.IsNullOrWhiteSpace(Me.Tag), "div", Me.Tag))

            For Each c As Control In Me.Controls
                c.RenderControl(writer)
            Next
            writer.RenderEndTag()
        End If
    End Sub
End Class
Public Class GroupPicker
    Inherits DropDownList
    ''' <summary>
    ''' Parameterless constructor so the control can be created from markup.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub
    Private _Owner As Integer = 0
    <Category("GroupPicker"),
    DefaultValue("0"),
    Description("Filter by owner")>
    Public Property Owner As Integer
        Set(ByVal value As Integer)
            _Owner = value
            Me.CreateList(True)
        End Set
        Get
            Return _Owner
        End Get
    End Property
    ''' <summary>
    ''' When True, the intended first entry is a "Select" item with value 0.
    ''' </summary>
    Private _AddSelect As Boolean = True
    <Category("GroupPicker"),
    DefaultValue("True"),
    Description("Adds the Select item as the first item of the list with value 0")>
    Public Property AddSelect As Boolean
        Set(ByVal value As Boolean)
            _AddSelect = value
        End Set
        Get
            Return _AddSelect
        End Get
    End Property
    ''' <summary>
    ''' Semicolon-separated role ids to hide, such as "3;7".
    ''' </summary>
    Private _RemoveGroups As String = String.Empty
    <Category("GroupPicker"),
    DefaultValue(""),
    Description("List of groups that won't be shown on the control separated by ;")>
    Public Property RemoveGroups As String
        Set(ByVal value As String)
            _RemoveGroups = value
        End Set
        Get
            Return _RemoveGroups
        End Get
    End Property
    Private _IncludeGlobal As Boolean = True
    <Category("GroupPicker"),
    DefaultValue("True"),
    Description("Includes global groups (owner = -1)  to the collection")>
    Public Property IncludeGlobal As Boolean
        Set(ByVal value As Boolean)
            _IncludeGlobal = value
        End Set
        Get
            Return _IncludeGlobal
        End Get
    End Property
    ''' <summary>
    ''' Array layout: slot 0 is base state and slots 1 to 4 are Owner, IncludeGlobal, AddSelect and
    ''' RemoveGroups. It must match the order in SaveViewState. Fields are set directly so the Owner
    ''' setter does not rebuild the list during load.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim MyState As Object() = savedState
        _Owner = MyState(1)
        _IncludeGlobal = MyState(2)
        _AddSelect = MyState(3)
        _RemoveGroups = MyState(4)
        MyBase.LoadViewState(MyState(0))
    End Sub
    Protected Overrides Function SaveViewState() As Object
        ' The final Nothing slot is never read by LoadViewState.
        Return New Object() {MyBase.SaveViewState(), _Owner, _IncludeGlobal, _AddSelect, _RemoveGroups, Nothing}
    End Function
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
    End Sub
    ''' <summary>
    ''' Without Override, a list that already has items is left alone. With Override, the list is
    ''' always cleared and rebuilt from freshly loaded roles.
    ''' </summary>
    Private Sub CreateList(Optional ByVal [Override] As Boolean = False)
        If Me.Items.Count > 0 And Not [Override] Then
            Exit Sub
        Else
            ' Owner 0 means global (-1). Assigning through the property re-enters
            ' CreateList(True), which builds the list for -1; this call then clears the list and
            ' builds it again.
            If Owner = 0 Then
                Owner = -1
            End If

            Me.Items.Clear()
            ' The cache key is per control UniqueID, so two pickers on one page keep separate role
            ' lists.
            Dim rols As IEnumerable(Of DrataVia.Objects.Interfaces.IRole) = CType(Library.CacheManagement.GetFromCache("GRPLST" & Me.UniqueID), IEnumerable(Of DrataVia.Objects.Interfaces.IRole))
            If rols Is Nothing OrElse [Override] Then
                rols = Me.LoadItems
                Library.CacheManagement.SaveToCache("GRPLST" & Me.UniqueID, rols)
            End If
            Dim RemoveGroupsIds As New List(Of Integer)
            If Not String.IsNullOrWhiteSpace(_RemoveGroups) Then
                ' Blank and non-numeric entries are skipped. "3;x;;7" yields ids 3 and 7.
                Dim RemoveGroups As String() = _RemoveGroups.Split(";"c)
                For i As Integer = 0 To UBound(RemoveGroups)
                    If Not String.IsNullOrWhiteSpace(RemoveGroups(i)) AndAlso IsNumeric(RemoveGroups(i)) Then
                        RemoveGroupsIds.Add(CType(RemoveGroups(i), Integer))
                    End If
                Next
            End If

            For Each rol As DrataVia.Objects.Interfaces.IRole In rols
                ' Each role has its own Try. If looking up its owner fails, only that role is
                ' dropped and an error event is raised.
                Try
                    If Not RemoveGroupsIds.Contains(rol.Id) Then
                        ' The text is "RoleName [OwnerName]" and the value is the role id as a
                        ' string.
                        Me.Items.Add(New ListItem(rol.Name & " [" & DrataVia.AccessManagement.OwnerManager.GetOwner(rol.Owner).Name & "]", CStr(rol.Id)))
                    End If
                Catch ex As Exception
                    Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GroupPicker.CreateList", ex.ToString, Monitoring.EventCodes.UnhandledException, Nothing)
                End Try
            Next
        End If
    End Sub
    Private Function LoadItems() As IEnumerable(Of DrataVia.Objects.Interfaces.IRole)
        'cargo todos los grupos que sean globales
        Dim RoleFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Enabled", Interfaces.IListFilter.CompareType.Equal, True, True))
        ' For a specific owner with IncludeGlobal on, this matches owners -1 and that owner; owner
        ' 5 gives the IN list "-1;5". Otherwise only the exact owner matches, so owner -1 lists
        ' only global groups. Every result must also be Enabled and is sorted on Name.
        If _Owner <> -1 And _IncludeGlobal Then
            RoleFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("Owner", String.Format("{0};{1}", -1, _Owner), ";", False)))
        Else
            RoleFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Owner", Interfaces.IListFilter.CompareType.Equal, _Owner, True)))
        End If

        Return AccessManagement.RoleManager.RoleManagement.ListRoles(Sort.CreateSortList("Name", True), RoleFilter, 0, 0, Nothing)
    End Function
    Private Sub GroupPicker_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' The list is built at PreRender only when it is still empty and the control is not in the
        ' designer, so a list already filled by the Owner setter is kept.
        If Not Me.DesignMode AndAlso Me.Items.Count = 0 Then
            Me.CreateList()
        End If

    End Sub
End Class
Public Class ImageUpload
    Inherits FileUpload

    ''' <summary>
    ''' The three size limits use 0 to mean no limit.
    ''' </summary>
    Private _MaxFileSize As Long = 0
    Private _MaxWidth As Long = 0
    Private _MaxHeight As Long = 0
    ''' <summary>
    ''' Both paths are app-relative and resolved with ResolveUrl and MapPath at save time.
    ''' </summary>
    Private _DestinationPath As String = "~/images/"
    Private _SaveAsFileName As String = String.Empty
    ''' <summary>
    ''' A thumbnail is made only when ThumbWidth and ThumbHeight are both above 0.
    ''' </summary>
    Private _ThumbWidth As Long = 0
    Private _ThumbHeight As Long = 0
    Private _ThumbPath As String = "~/images/"
    Private _ThumbSuffix As String = "s"
    Private _ThumbFileSize As Long = 0

#Region "Properties"
    <Category("FileUpload"),
    DefaultValue("~/Images/"),
    Description("Path for uploading the images")>
    Public Property DestinationPath() As String
        Get
            Return _DestinationPath
        End Get
        Set(ByVal value As String)
            _DestinationPath = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Maximum file size in bytes. If the value is 0 then no limit is imposed to the file")>
    Public Property MaxFileSize() As Long
        Get
            Return _MaxFileSize
        End Get
        Set(ByVal value As Long)
            _MaxFileSize = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Maximum width for the uploaded image. If the value is 0 then no limit is imposed to the image.")>
    Public Property MaxWidth() As Long
        Get
            Return _MaxWidth
        End Get
        Set(ByVal value As Long)
            _MaxWidth = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Maximum height for the uploaded image. If the value is 0 then no limit is imposed to the image.")>
    Public Property MaxHeight() As Long
        Get
            Return _MaxHeight
        End Get
        Set(ByVal value As Long)
            _MaxHeight = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("~/Images/"),
     Description("Path for the image thumnails")>
    Public Property ThumbPath() As String
        Get
            Return _ThumbPath
        End Get
        Set(ByVal value As String)
            _ThumbPath = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue(""),
     Description("Name of the saved file")>
    Public Property SaveAsFileName() As String
        Get
            Return _SaveAsFileName
        End Get
        Set(ByVal value As String)
            _SaveAsFileName = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Width for the thumbnail of the uploaded image. If the value is 0 then no thumbnail is generated.")>
    Public Property ThumbWidth() As Long
        Get
            Return _ThumbWidth
        End Get
        Set(ByVal value As Long)
            _ThumbWidth = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Height for the thumbnail of the uploaded image. If the value is 0 then no thumbnail is generated.")>
    Public Property ThumbHeight() As Long
        Get
            Return _ThumbHeight
        End Get
        Set(ByVal value As Long)
            _ThumbHeight = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("~/Images/"),
     Description("Suffix to be added to thumbnail images")>
    Public Property ThumbSuffix() As String
        Get
            Return _ThumbSuffix
        End Get
        Set(ByVal value As String)
            _ThumbSuffix = value
        End Set
    End Property

    <Category("FileUpload"),
     DefaultValue("0"),
     Description("Maximum file size for the thumbnail in bytes. If the value is 0 then no limit is imposed to the file")>
    Public Property ThumbFileSize() As Long
        Get
            Return _ThumbFileSize
        End Get
        Set(ByVal value As Long)
            _ThumbFileSize = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Array layout: slot 0 is base state and slots 1 to 10 follow the field order used in
    ''' SaveViewState. The two methods must change together.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim MyState As Object() = savedState
        _MaxFileSize = MyState(1)
        _MaxWidth = MyState(2)
        _MaxHeight = MyState(3)
        _DestinationPath = MyState(4)
        _SaveAsFileName = MyState(5)
        _ThumbWidth = MyState(6)
        _ThumbHeight = MyState(7)
        _ThumbPath = MyState(8)
        _ThumbSuffix = MyState(9)
        _ThumbFileSize = MyState(10)
        MyBase.LoadViewState(MyState(0))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' The final Nothing slot is not read back.
        Return New Object() {MyBase.SaveViewState(), _MaxFileSize, _MaxWidth, _MaxHeight, _DestinationPath, _SaveAsFileName, _ThumbWidth, _ThumbHeight, _ThumbPath, _ThumbSuffix, _ThumbFileSize, Nothing}
    End Function
    ''' <summary>
    ''' The upload is written only if it is non-empty and ends in .gif, .jpg or .png, ignoring case.
    ''' Any other file is skipped without error.
    ''' </summary>
    Public Sub Save()
        ' When a credentials setting exists, all file work runs under impersonation, and the
        ' Finally block ends it even if saving throws.
        Dim Cred As String = DrataVia.Library.Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty)
        Dim ImpersonationContext As String = String.Empty
        If Not String.IsNullOrWhiteSpace(Cred) Then
            ImpersonationContext = DrataVia.Library.Impersonation.StartImpersonation(Cred)
        End If
        Try
        ' A zero-length upload skips all the work that follows.
        If Me.FileContent.Length Then
            If Me.FileName.ToLower.EndsWith(".gif") OrElse Me.FileName.ToLower.EndsWith(".jpg") OrElse Me.FileName.ToLower.EndsWith(".png") Then
                ' A trailing slash is needed because the file name is appended directly to the
                ' mapped folder.
                If Not Me._DestinationPath.EndsWith("/") Then
                    Me._DestinationPath &= "/"
                End If

                DrataVia.Library.Folders.Create(System.Web.HttpContext.Current.Server.MapPath(Me.ResolveUrl(Me._DestinationPath)), Nothing)
                Dim FilePath As String
                Dim SaveAsFile As String
                If Not String.IsNullOrWhiteSpace(Me._SaveAsFileName) Then
                    SaveAsFile = Me._SaveAsFileName
                    ' A SaveAsFileName with no dot takes the upload's extension. "photo" with
                    ' upload "Pic.PNG" becomes "photo.PNG".
                    If Me._SaveAsFileName.IndexOf(".") = -1 Then
                        SaveAsFile &= "." & Me.FileName.Substring(Me.FileName.LastIndexOf(".") + 1)
                    End If
                Else
                    ' GetFileName drops any client-side folder part that comes with the uploaded
                    ' name.
                    SaveAsFile = System.IO.Path.GetFileName(Me.FileName)
                End If
                FilePath = System.Web.HttpContext.Current.Server.MapPath(Me.ResolveUrl(Me._DestinationPath)) & SaveAsFile

                ' Raw bytes are saved unchanged unless both maximum dimensions are set or a
                ' maximum file size is set.
                If (Me._MaxWidth > 0 And Me._MaxHeight > 0) Or Me._MaxFileSize > 0 Then
                    'reduzco si corresponde
                    Dim Bmp As Bitmap = New Bitmap(Me.FileContent)
                    Dim ResizedBmp As Bitmap = Nothing
                    If Me._MaxWidth > 0 And Me._MaxHeight > 0 Then
                        ResizedBmp = DrataVia.Library.Imaging.ResizeImage(Bmp, CInt(Me._MaxWidth), CInt(Me._MaxHeight), System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic, System.Drawing.Drawing2D.PixelOffsetMode.HighQuality)
                        ' The original is disposed only if the helper returned a new bitmap. The
                        ' copy into a new Bitmap means the helper's result can then be disposed on
                        ' its own.
                        If ResizedBmp IsNot Bmp Then Bmp.Dispose()
                        Bmp = New Bitmap(ResizedBmp)
                        ResizedBmp.Dispose()
                    End If
                    If Me._MaxFileSize > 0 Then
                        ResizedBmp = DrataVia.Library.Imaging.ReduceImageToSize(Bmp, Me._MaxFileSize)
                        If ResizedBmp IsNot Bmp Then Bmp.Dispose()
                        Bmp = New Bitmap(ResizedBmp)
                    End If
                    ResizedBmp.Dispose()
                    ' The save format follows the final file name's extension, ignoring case, and
                    ' defaults to JPEG. "photo.PNG" is saved as PNG.
                    If SaveAsFile.ToLower.EndsWith("gif") Then
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Gif)
                    ElseIf SaveAsFile.ToLower.EndsWith("png") Then
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Png)
                    Else
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
                    End If
                    Bmp.Dispose()
                Else
                    Me.SaveAs(FilePath)
                End If

                ' The thumbnail is read back from the saved main file, so it reflects any resizing
                ' done above.
                If Me._ThumbWidth > 0 And Me._ThumbHeight > 0 Then
                    If Not Me._ThumbPath.EndsWith("/") Then
                        Me._ThumbPath &= "/"
                    End If

                    DrataVia.Library.Folders.Create(System.Web.HttpContext.Current.Server.MapPath(Me.ResolveUrl(Me._ThumbPath)), Nothing)
                    Dim Bmp As Bitmap = New Bitmap(FilePath)
                    ' The suffix goes before the extension. "photo.jpg" with suffix "s" becomes
                    ' "photos.jpg" in ThumbPath.
                    FilePath = System.Web.HttpContext.Current.Server.MapPath(Me.ResolveUrl(Me._ThumbPath)) & SaveAsFile.Substring(0, SaveAsFile.LastIndexOf(".")) & Me._ThumbSuffix & SaveAsFile.Substring(SaveAsFile.LastIndexOf("."))
                    Dim ResizedBmp As Bitmap = DrataVia.Library.Imaging.ResizeImage(Bmp, CInt(Me._ThumbWidth), CInt(Me._ThumbHeight), System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic, System.Drawing.Drawing2D.PixelOffsetMode.HighQuality)
                    If ResizedBmp IsNot Bmp Then Bmp.Dispose()
                    Bmp = New Bitmap(ResizedBmp)
                    ResizedBmp.Dispose()
                    If Me._ThumbFileSize > 0 Then
                        ResizedBmp = DrataVia.Library.Imaging.ReduceImageToSize(Bmp, Me._ThumbFileSize)
                        If ResizedBmp IsNot Bmp Then Bmp.Dispose()
                        Bmp = New Bitmap(ResizedBmp)
                    End If
                    ResizedBmp.Dispose()
                    If SaveAsFile.ToLower.EndsWith("gif") Then
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Gif)
                    ElseIf SaveAsFile.ToLower.EndsWith("png") Then
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Png)
                    Else
                        Bmp.Save(FilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
                    End If
                    Bmp.Dispose()
                End If
            End If
        End If
        Finally
        ' Impersonation is ended only if it was started.
        If Not String.IsNullOrWhiteSpace(ImpersonationContext) Then
            DrataVia.Library.Impersonation.EndImpersonation(ImpersonationContext)
        End If
        End Try
    End Sub
End Class
''' <summary>
''' Adds no members, so it behaves exactly like the glossary factory it inherits from.
''' </summary>
Public Class LocalGlossary
    Inherits DrataVia.Globalization.GlossaryFactory

End Class
