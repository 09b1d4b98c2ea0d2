' Hosts one piece of portal content: it looks up the content configuration and module record,
' loads the module's user control into the WFContent placeholder, and either renders it or turns
' its output into published content. AddContent creates a new content record and LoadContent reads
' an existing one. Both run the same checks in order: the CheckContentLoad gate, the container id,
' the placeholder, then the module or content lookups. Only after those checks do they call
' LoadPortalControl. UpdateContent and RemoveContent recover their content id from the control ID,
' which AddContent sets to CONTAINER_<id>. During publish requests, Render captures the markup and
' passes it to PublishContent, which wraps, encodes and stores it.
Imports DrataVia.ValdaRex.PortalCore
Imports System.ComponentModel
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports System.Web
Imports System.Web.UI

Public Class Container
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Assigned by callers through ContainerInfo; its Id must be nonzero for AddContent and
    ''' LoadContent to proceed, and AddContent copies it into the new config's ContainerId.
    ''' </summary>
    Private _ContainerInfo As ValueObjects.Container
    ''' <summary>
    ''' Cached module record; LoadModuleInfo reuses it while its Id matches the requested module.
    ''' </summary>
    Private _ModuleInfo As DrataVia.ValdaRex.ValueObjects.PortalModule
    ''' <summary>
    ''' Cached configuration; replaced by LoadContentInfo, AddContent and UpdateContent.
    ''' </summary>
    Private _ContentConfig As ContentConfig


#Region " Portal Content Persistence "
    ''' <summary>
    ''' Backed by view state; reads as an empty string when never stored.
    ''' </summary>
    Private Property LoadedControl() As String
        Get
            If ViewState("LoadedControl") Is Nothing Then
                Return ""
            Else
                Return ViewState("LoadedControl")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("LoadedControl", Value)
        End Set
    End Property
    ''' <summary>
    ''' Reads as 0 when never stored; Page_Init only reloads a control when this is above 0.
    ''' </summary>
    Private Property LoadedControlId() As Integer
        Get
            If ViewState("LoadedControlId") Is Nothing Then
                Return 0
            Else
                Return ViewState("LoadedControlId")
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("LoadedControlId", Value)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Placeholder with ID WFContent in the container markup; it is Nothing when the markup lacks
    ''' it, which CheckContentPH reports.
    ''' </summary>
    Public Overridable ReadOnly Property MyContent() As System.Web.UI.WebControls.PlaceHolder
        Get
            Return Me.FindControl("WFContent")
        End Get
    End Property

    ''' <summary>
    ''' Reads WFTitle either through ITextControl (such as a Label or Literal) or as an
    ''' HtmlGenericControl's InnerText; returns an empty string when the control is missing or is
    ''' neither type.
    ''' </summary>
    Public Property Title() As String
        Get
            Dim ctrl As System.Web.UI.Control = FindControl("WFTitle")
            If ctrl IsNot Nothing Then
                Dim control As System.Web.UI.ITextControl = TryCast(ctrl, System.Web.UI.ITextControl)
                If control IsNot Nothing Then
                    Return control.Text
                End If

                Dim control2 As System.Web.UI.HtmlControls.HtmlGenericControl = TryCast(ctrl, System.Web.UI.HtmlControls.HtmlGenericControl)
                If control2 IsNot Nothing Then
                    Return control2.InnerText
                End If
            End If
            Return String.Empty
        End Get
        Set
            Dim ctrl As System.Web.UI.Control = FindControl("WFTitle")
            If ctrl IsNot Nothing Then
                ' A blank or whitespace-only title hides WFTitle instead of writing empty text,
                ' and a non-blank title makes it visible again.
                If Not String.IsNullOrWhiteSpace(value) Then
                    ctrl.Visible = True

                    Dim control As System.Web.UI.ITextControl = TryCast(ctrl, System.Web.UI.ITextControl)
                    If control IsNot Nothing Then
                        control.Text = value
                    Else

                        Dim control2 As System.Web.UI.HtmlControls.HtmlGenericControl = TryCast(ctrl, System.Web.UI.HtmlControls.HtmlGenericControl)
                        If control2 IsNot Nothing Then
                            control2.InnerText = value
                        End If
                    End If
                Else
                    ctrl.Visible = False
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter creates and keeps a new Container when none was assigned, so this property never
    ''' returns Nothing.
    ''' </summary>
    Public Property ContainerInfo() As ValueObjects.Container
        Get
            If _ContainerInfo Is Nothing Then
                _ContainerInfo = New ValueObjects.Container
            End If
            Return _ContainerInfo
        End Get
        Set(ByVal Value As ValueObjects.Container)
            _ContainerInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike ContainerInfo, an unset value yields a fresh ContentConfig that is not stored, so
    ''' changes made to that fallback are lost.
    ''' </summary>
    Public Property ContentConfig() As ContentConfig
        Get
            If _ContentConfig Is Nothing Then
                Return New ContentConfig
            Else
                Return _ContentConfig
            End If
        End Get
        Set(ByVal Value As ContentConfig)
            _ContentConfig = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until LoadModuleInfo has run.
    ''' </summary>
    Public ReadOnly Property ModuleInfo() As DrataVia.ValdaRex.ValueObjects.PortalModule
        Get
            Return _ModuleInfo
        End Get
    End Property
#Region " Content Configuration "
    ''' <summary>
    ''' Prefixes # and collapses a doubled one, so "FF0000" and "#FF0000" both give "#FF0000"; a
    ''' blank value falls back to white.
    ''' </summary>
    Public ReadOnly Property BgColor() As String
        Get
            If ContentConfig.BgColor.Trim() <> "" Then
                Return Replace("#" + ContentConfig.BgColor, "##", "#")
            Else
                Return "#FFFFFF"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same normalisation as BgColor; a blank border also falls back to #FFFFFF.
    ''' </summary>
    Public ReadOnly Property BorderColor() As String
        Get
            If ContentConfig.BorderColor.Trim() <> "" Then
                Return Replace("#" + ContentConfig.BorderColor, "##", "#")
            Else
                Return "#FFFFFF"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds a table attribute, e.g. "abc" gives bgcolor = "#abc"; a blank border gives an empty
    ''' string so no attribute is emitted.
    ''' </summary>
    Public ReadOnly Property TBBorderColor() As String
        Get
            If ContentConfig.BorderColor.Trim() <> "" Then
                Return Replace("bgcolor = ""#" + ContentConfig.BorderColor + """", "##", "#")
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same as TBBorderColor but uses the background colour.
    ''' </summary>
    Public ReadOnly Property TBBgColor() As String
        Get
            If ContentConfig.BgColor.Trim() <> "" Then
                Return Replace("bgcolor = ""#" + ContentConfig.BgColor + """", "##", "#")
            Else
                Return ""
            End If
        End Get
    End Property

#End Region
    Public ReadOnly Property ModuleName() As String
        Get
            If _ModuleInfo Is Nothing Then
                Return ""
            Else
                Return _ModuleInfo.Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' Overridable gate; when a subclass returns False, AddContent and LoadContent stop before any
    ''' lookup or record is made.
    ''' </summary>
    Public Overridable Function CheckContentLoad() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' An Id of 0 means no container was assigned, so an error event is raised and loading stops.
    ''' </summary>
    Private Function CheckContainerInfo() As Boolean
        If _ContainerInfo.Id = 0 Then
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Container.CheckContainerInfo", "Container information not set!", DrataVia.Monitoring.EventCodes.ValdaRex, Nothing)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Queries Management.Modules only when no module is cached or a different id is asked for; a
    ''' Nothing result or an Id of 0 counts as not found and is logged.
    ''' </summary>
    Private Function LoadModuleInfo(ByVal ModuleId As Integer) As Boolean
        If _ModuleInfo Is Nothing OrElse _ModuleInfo.Id <> ModuleId Then
            _ModuleInfo = Management.Modules.GetInfo(ModuleId)
            If _ModuleInfo Is Nothing OrElse _ModuleInfo.Id = 0 Then
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Container.LoadModuleInfo", String.Format("Module {0} not found!", ModuleId), DrataVia.Monitoring.EventCodes.ValdaRex, Nothing)
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same caching as LoadModuleInfo, keyed by ContentId; a lookup returning Nothing or ContentId
    ''' 0 is logged and fails.
    ''' </summary>
    Private Function LoadContentInfo(ByVal ContentId As Integer) As Boolean
        If _ContentConfig IsNot Nothing AndAlso _ContentConfig.ContentId = ContentId Then
            Return True
        Else
            _ContentConfig = Management.Content.Config.GetInfo(ContentId)
            If _ContentConfig Is Nothing OrElse _ContentConfig.ContentId = 0 Then
                Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Container.LoadContentInfo", String.Format("Content {0} not found!", ContentId), DrataVia.Monitoring.EventCodes.ValdaRex, Nothing)
                Return False
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' The error names the container's title and id so the faulty container markup can be located.
    ''' </summary>
    Private Function CheckContentPH() As Boolean
        If MyContent Is Nothing Then
            If ContainerInfo Is Nothing Then
                ContainerInfo = New ValueObjects.Container
            End If
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Container.CheckContentPH", String.Format("Control with id WFContent missing for the container {0} [{1}]", ContainerInfo.Title, ContainerInfo.Id), DrataVia.Monitoring.EventCodes.ValdaRexContainers, Nothing)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Creates an unpublished content record, then a config with defaults: empty colours, auto
    ''' height, 100% width and BypassApproval set. It then titles the container, renames it and
    ''' loads the module control; it returns False if any check fails or Create returns 0 or less.
    ''' </summary>
    Public Function AddContent(ByVal PageId As Integer, ByVal ModuleId As Integer, ByVal Order As Integer, ByVal Area As String, ByVal Title As String) As Boolean
        If Not CheckContentLoad() Then
            Return False
        End If
        If Not CheckContainerInfo() Then Return False
        If Not CheckContentPH() Then Return False
        ' The module is resolved before Create, so an unknown module never leaves a content record
        ' behind.
        If Not LoadModuleInfo(ModuleId) Then Return False

        Dim NewContent As New ValueObjects.Content
        NewContent.ModuleId = ModuleId
        NewContent.PageId = PageId
        NewContent.Published = False
        If Management.Content.Create(NewContent) > 0 Then
            _ContentConfig = New ContentConfig
            With _ContentConfig
                .BgColor = ""
                .BorderColor = ""
                .BypassApproval = True
                .Changed = False
                .ContainerId = _ContainerInfo.Id
                .DeleteNextPublish = False
                .Editors = ""
                .LocalOnly = False
                .Order = Order
                .ParentArea = ""
                .Readers = ""
                .ContentIndex = ""
                .ShowinPrintMode = True
                .Title = Title
                .Height = "auto"
                .Width = "100%"
                .ContentArea = Area
                .ContentId = NewContent.Id
                .ContentInfo = NewContent
            End With
            Management.Content.Config.Create(_ContentConfig)
            Me.Title = Title
            ' UpdateContent and RemoveContent parse the content id back out of this ID, so this
            ' format must stay in step with them.
            Me.ID = "CONTAINER_" & NewContent.Id
            ' The module control path is the configured modules folder followed by the module's
            ' Component value.
            LoadPortalControl(Management.Settings.AppSettings.Paths.Modules & _ModuleInfo.Component, NewContent.Id)

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Opens existing content; the module id comes from the loaded config's ContentInfo, so
    ''' LoadContentInfo must succeed first.
    ''' </summary>
    Public Function LoadContent(ByVal ContentId As Integer) As Boolean
        If Not CheckContentLoad() Then
            Return False
        End If
        If Not CheckContainerInfo() Then Return False
        If Not CheckContentPH() Then Return False
        If Not LoadContentInfo(ContentId) Then Return False
        ' Uses the module recorded on the content rather than a caller-supplied one.
        If Not LoadModuleInfo(_ContentConfig.ContentInfo.ModuleId) Then Return False
        Title = _ContentConfig.Title
        LoadPortalControl(Management.Settings.AppSettings.Paths.Modules & _ModuleInfo.Component, _ContentConfig.ContentId)
        Return True
    End Function
    ''' <summary>
    ''' The content id comes from the control ID, e.g. "CONTAINER_42" gives "42", which converts
    ''' implicitly to the Integer parameter.
    ''' </summary>
    Public Function UpdateContent(ByVal Area As String, ByVal Order As Integer, ByVal Width As String, Height As String, Optional SkipDimentions As Boolean = False) As Boolean
        If LoadContentInfo(Me.ID.Replace("CONTAINER_", "")) Then
            ' Re-reads the config from the store so the update starts from saved values rather
            ' than the cached copy.
            _ContentConfig = Management.Content.Config.GetInfo(_ContentConfig.ContentId)
            With _ContentConfig
                .ContentArea = Area
                .Order = Order
                If Not SkipDimentions Then
                    ' A stored "auto" width or height is kept, e.g. a stored "auto" width stays
                    ' "auto" even when "300px" is passed; SkipDimentions leaves both untouched.
                    If Not _ContentConfig.Width.ToLower = "auto" Then
                        .Width = Width
                    End If
                    If Not _ContentConfig.Height.ToLower = "auto" Then
                        .Height = Height
                    End If
                End If
            End With
            Return Management.Content.Config.Update(_ContentConfig)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Content with no published copy is deleted at once; published content is only flagged
    ''' DeleteNextPublish, so the published page keeps it until the next publish.
    ''' </summary>
    Public Sub RemoveContent()
        If LoadContentInfo(Me.ID.Replace("CONTAINER_", "")) Then
            If Management.Content.Published.GetInfo(Me.ID.Replace("CONTAINER_", "")) Is Nothing Then
                Management.Content.Delete(Me.ID.Replace("CONTAINER_", ""))
            Else
                _ContentConfig.DeleteNextPublish = True
                Management.Content.Config.Update(_ContentConfig)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reloads a module control only when a positive LoadedControlId is held in view state.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        If LoadedControlId > 0 Then
            LoadPortalControl(LoadedControl, LoadedControlId)
        End If


    End Sub
    ''' <summary>
    ''' Loads the user control at the path, enforces its licence, and builds a ConfigData stored in
    ''' view state. It names the control after the content id and adds it to WFContent. In
    ''' editing-type actions a failure shows the errload text; otherwise the container is hidden,
    ''' and a warning is logged either way.
    ''' </summary>
    Private Sub LoadPortalControl(ByVal LoadControlPath As String, ByVal LoadControlId As Integer)
        Try
            Dim StrModule As System.Web.UI.UserControl
            Dim ModConfig As ConfigData


            ' ERRITEM holds semicolon-separated encrypted ids; if one decrypts to this control's
            ' ID, the error text is shown and the module is not loaded.
            If System.Web.HttpContext.Current.Request.Item("ERRITEM") IsNot Nothing Then
                Dim ErrorCtrls() As String = System.Web.HttpContext.Current.Request.Item("ERRITEM").ToString.Split(";")
                If ErrorCtrls IsNot Nothing Then
                    Dim Index As Int16
                    For Index = 0 To UBound(ErrorCtrls)
                        If Me.ID = Encryption.DecQueryStr(ErrorCtrls(Index)) Then
                            MyContent.Controls.Add(New LiteralControl("<b>" & Management.MngGlossary.GetText("errload") & "</b>"))
                            Return
                        End If
                    Next
                End If
            End If


            Library.Trace.Write("ValdaRex", String.Format("Start LoadControl {0} [{1}]", LoadControlPath, LoadControlId))

            StrModule = Me.LoadControl(LoadControlPath)

            ' Interfaces are detected by name through GetInterface before the cast is attempted.
            If StrModule.GetType().GetInterface("ILicensedModule") IsNot Nothing Then
                If Not CType(StrModule, ValueObjects.Modules.ILicensedModule).LicenseOK() Then
                    ' Thrown into the Catch below, so an unlicensed module gets the same
                    ' error-text or hidden handling as a load failure.
                    Throw New Exception("Module not licensed (" & LoadControlPath & ")!")
                End If
            End If

            ModConfig = New ConfigData

            If StrModule.GetType().GetInterface("IPortalModule") IsNot Nothing Then

                With CType(StrModule, ValueObjects.Modules.IPortalModule)
                    ' Stored meta values are deserialised from their binary string form into a
                    ' Hashtable only when the module declares metadata; the editor flag is set
                    ' unless the module hides it.
                    If .MetadataCollection IsNot Nothing AndAlso .MetadataCollection.Count > 0 Then
                        .MetaValues = Library.Objects.GetObjectFromString(GetType(Collections.Hashtable), System.Configuration.SettingsSerializeAs.Binary, ContentConfig.MetaValues)
                        If Not .HideMetadataEditor Then
                            ModConfig.HasMetaData = True
                        End If
                    End If


                    ModConfig.PageURL = .ConfigPage
                    ModConfig.PageHeight = .ConfigPageHeight
                    ModConfig.PageWidth = .ConfigPageWidth


                    ' A relative config page is resolved against the module's folder, e.g.
                    ' Component "news/list.ascx" with ConfigPage "edit.aspx" gives
                    ' "news/edit.aspx".
                    If Not String.IsNullOrWhiteSpace(ModConfig.PageURL) AndAlso ModuleInfo.Component.IndexOf("/") <> -1 Then
                        ModConfig.PageURL = ModuleInfo.Component.Substring(0, ModuleInfo.Component.LastIndexOf("/") + 1) & ModConfig.PageURL
                    End If
                    ' A Nothing URL becomes empty, and doubled slashes from the join are collapsed
                    ' to one.
                    ModConfig.PageURL = If(ModConfig.PageURL, String.Empty).Replace("//", "/")
                    ModConfig.ConfigText = .GetText(.EditText)
                    ' Falls back to the glossary text "configuration" when the module gives no
                    ' edit text.
                    If String.IsNullOrWhiteSpace(ModConfig.ConfigText) Then
                        ModConfig.ConfigText = DrataVia.Globalization.Glossary.GetText("configuration", Nothing)
                    End If

                End With
            End If
            ' Kept in view state so ConfigInfo can still read it on a later request.
            Me.ViewState.Add("ConfigInfo", ModConfig)
            ' The integer content id becomes the child control's ID.
            StrModule.ID = LoadControlId
            MyContent.Controls.Add(StrModule)
        Catch ex As Exception
            Select Case Management.Settings.Request.Action
                Case RequestSettings.RequestAction.Add, RequestSettings.RequestAction.Design, RequestSettings.RequestAction.PrintPreview, RequestSettings.RequestAction.ModalEditor
                    MyContent.Controls.Add(New LiteralControl("<b>" & Management.MngGlossary.GetText("errload") & "</b>"))
                Case Else
                    Me.Visible = False
            End Select
            Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, String.Format("LoadControl {0} [{1}]", LoadControlPath, LoadControlId), ex.ToString, DrataVia.Monitoring.EventCodes.ValdaRex, ex)
        Finally
            Library.Trace.Write("ValdaRex", String.Format("End LoadControl {0} [{1}]", LoadControlPath, LoadControlId))
        End Try
    End Sub
    ''' <summary>
    ''' Marked Serializable so LoadPortalControl can store it in view state.
    ''' </summary>
    <Serializable()>
    Public Class ConfigData
        Public PageURL As String
        Public PageHeight As Integer
        Public PageWidth As Integer
        Public ConfigText As String
        Public HasMetaData As Boolean = False
        Public Sub New()
            PageHeight = 0
            PageWidth = 0
            PageURL = String.Empty
        End Sub
    End Class
    ''' <summary>
    ''' Returns default values (empty URL, zero sizes, no metadata) when LoadPortalControl has not
    ''' stored one.
    ''' </summary>
    Public ReadOnly Property ConfigInfo() As ConfigData
        Get
            If ViewState("ConfigInfo") Is Nothing Then
                Return New ConfigData()
            Else
                Return ViewState("ConfigInfo")
            End If
        End Get
    End Property


    ''' <summary>
    ''' Renders through the base UserControl, bypassing this class's Render override and its action
    ''' switch, and returns the markup as a string.
    ''' </summary>
    Public Function BaseRender() As String
        Dim strWrite As New IO.StringWriter()
        Dim writer As New HtmlTextWriter(strWrite)
        MyBase.Render(writer)
        Return strWrite.ToString()
    End Function
    ''' <summary>
    ''' Wraps the output in a wfcontent div sized and coloured from the config, encodes everything
    ''' except script and select blocks, and builds a PublishedContent. On PageApproved that object
    ''' is saved and the content marked published; otherwise it is serialised to a file and listed
    ''' in a per-page index file.
    ''' </summary>
    Public Function PublishContent(ContentPrefix As String, OutputString As String) As String
        Dim Temp As String = ""
        Dim pt As Object = Me.Parent
        ' Walks up the parents to the first one whose type name contains "repository", matched
        ' case-insensitively.
        Do While pt IsNot Nothing AndAlso pt.GetType().ToString.ToLower().IndexOf("repository") = -1
            pt = pt.parent
        Loop
        Dim ContRepository As Content.Repository = pt

        Dim conthtml As New System.Text.StringBuilder(ContentPrefix)
        conthtml.AppendFormat("<div class=""wfcontent {1}"" style=""width:{0};", ContentConfig.Width, If(ContentConfig.CssClass, String.Empty))
        ' A numeric height above 50 is reduced by 50px, e.g. "300px" gives "height:250px;". "30px"
        ' or a non-numeric value such as "40%" is written as given.
        If ContentConfig.Height.ToLower.Trim <> "auto" Then
            If IsNumeric(ContentConfig.Height.Replace("px", "")) AndAlso CInt(ContentConfig.Height.Replace("px", "")) > 50 Then
                conthtml.AppendFormat("height:{0}px;", CInt(ContentConfig.Height.Replace("px", "")) - 50)
            Else
                conthtml.AppendFormat("height:{0};", ContentConfig.Height.Trim)
            End If
        End If
        ' position:relative is left out when the ValdaRex.UseResponsiveTags setting is true.
        If Not Library.Settings.GetSetting(Of Boolean)("ValdaRex.UseResponsiveTags", False) Then
            conthtml.Append("position:relative;")
        End If
        ' In a horizontal repository, content blocks float left so they sit side by side.
        If ContRepository.Horizontal Then conthtml.Append("float:left;")
        If Not String.IsNullOrWhiteSpace(ContentConfig.BgColor) Then
            conthtml.AppendFormat("background-color:{0};", ContentConfig.BgColor.Trim)
        End If
        If Not String.IsNullOrWhiteSpace(ContentConfig.BorderColor) Then
            conthtml.AppendFormat("border-style:solid;border-width:1px;border-color:{0};", ContentConfig.BorderColor.Trim)
        End If
        conthtml.Append(""">")

        conthtml.AppendFormat("{0}</div>", OutputString)


        'PrintHide
        If ContentConfig.ShowinPrintMode = False Then
            Temp = String.Format("<!--PRINTHIDE-->{0}<!--/PRINTHIDE-->", conthtml.ToString)
        Else
            Temp = conthtml.ToString
        End If

        ' Upper-case script tags are normalised so the lower-case search below finds them.
        Temp = Temp.Replace("<SCRIPT", "<script").Replace("</SCRIPT>", "</script>")

        ' Holds each protected block under its placeholder token until encoding is done.
        Dim tmpScripts As New SortedDictionary(Of String, String)
        Dim i As Integer = 1
        Dim auxScript As String

        ' Each script block is swapped for a W_SCRPT_n token; the counter i is shared with the
        ' select loop, so tokens from the two loops never get the same number.
        Do While Temp.IndexOf("<script") <> -1
            auxScript = Library.Text.GetEnclosedContent(Temp, "<script", "</script>", 0, True)
            tmpScripts.Add("W_SCRPT_" & i, auxScript)
            Temp = Temp.Replace(auxScript, "W_SCRPT_" & i)
            i += 1
            If i = 100 Then
                Exit Do
            End If
        Loop


        Temp = Temp.Replace("<SELECT ", "<select ")
        Do While Temp.IndexOf("<select") <> -1
            auxScript = Library.Text.GetEnclosedContent(Temp, "<select", "</select>", 0, True)
            tmpScripts.Add("P_SEL_" & i, auxScript)
            Temp = Temp.Replace(auxScript, "P_SEL_" & i)
            i += 1
            If i = 100 Then
                Exit Do
            End If
        Loop

        ' Only text outside the protected blocks is encoded; the tokens are then replaced by their
        ' original blocks.
        Temp = Library.Text.HTMLEncodeChars(Temp)

        For Each auxScript In tmpScripts.Keys
            Temp = Temp.Replace(auxScript, tmpScripts.Item(auxScript))
        Next

        Dim NewPublish As New PublishedContent
        With NewPublish
            .Content = Temp
            .ContentArea = ContentConfig.ContentArea
            .ContentId = ContentConfig.ContentId
            .ContentInfo = ContentConfig.ContentInfo
            .MetaValues = ContentConfig.MetaValues
            .Order = ContentConfig.Order
            .PageId = ContentConfig.ContentInfo.PageId
            .ParentArea = ContentConfig.ParentArea
            .StartDate = ContentConfig.StartDate
            .EndDate = ContentConfig.EndDate
            .Readers = ContentConfig.Readers
            .ContentIndex = ContentConfig.ContentIndex

            ' When a readers list is set, both the content and the list are encrypted before
            ' storage.
            If .Readers.Trim() <> "" Then
                .Content = Library.Encryption.Encrypt(.Content, True)
                .Readers = Library.Encryption.Encrypt(.Readers, True)
            End If
        End With

        If Management.Settings.Request.Action = RequestSettings.RequestAction.PageApproved Then
            'Save published content object
            Management.Content.Published.Create(NewPublish)
            ContentConfig.ContentInfo.Published = True
            Management.Content.Update(ContentConfig.ContentInfo)
        Else
            Dim ObjectAsString As String = Library.Objects.ConvertObjectToString(NewPublish, System.Configuration.SettingsSerializeAs.Binary)
            Dim PublishPath As String = Management.Settings.AppSettings.Paths.PagesPhysical & "Publish\"
            Library.Folders.Create(PublishPath, Nothing)

            ' E.g. page 7, order 2, content 15 gives "PAG_7OR_2CTT_15.APP", listed in a page file
            ' named after the content area without its first two characters.
            Dim ContentFileName As String = "PAG_" & Management.Settings.Request.CurrentPage.Id & "OR_" & ContentConfig.Order & "CTT_" & ContentConfig.ContentId & ".APP"
            Library.Files.AppendtoFile(PublishPath & "PAG_" & Management.Settings.Request.CurrentPage.Id & "REP" & NewPublish.ContentArea.Substring(2) & ".APP", ContentFileName & vbCrLf, Nothing)
            Library.Files.WriteFile(PublishPath & ContentFileName, ObjectAsString, Nothing, Nothing)
        End If
        Return Temp

    End Function
    ''' <summary>
    ''' In Design, output is wrapped in a wfcontent div. In Publish and PageApproved, output is
    ''' captured and passed to PublishContent, and nothing is written to the page writer. Otherwise
    ''' the control renders normally, and exceptions are logged instead of breaking the page.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        Select Case Management.Settings.Request.Action
            Case RequestSettings.RequestAction.Design
                writer.AddAttribute("class", "wfcontent " & If(ContentConfig?.CssClass, String.Empty))
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                MyBase.Render(writer)
                writer.RenderEndTag()
            Case RequestSettings.RequestAction.Publish, RequestSettings.RequestAction.PageApproved
                Dim strWrite As New IO.StringWriter()
                Dim newWriter As New HtmlTextWriter(strWrite)
                MyBase.Render(newWriter)
                PublishContent("", strWrite.ToString())
            Case Else
                Try
                    MyBase.Render(writer)
                Catch ex As Exception
                    Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Container Render", ex.ToString, DrataVia.Monitoring.EventCodes.ValdaRex, Nothing)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Stores the encrypted ID of the most recently loaded container in the request items under
    ''' StartLoad; each container overwrites the previous value.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If HttpContext.Current.Items("StartLoad") Is Nothing Then
            HttpContext.Current.Items.Add("StartLoad", Encryption.EncQueryStr(Me.ID))
        Else
            HttpContext.Current.Items.Item("StartLoad") = Encryption.EncQueryStr(Me.ID)
        End If

    End Sub


End Class
