' Wraps one piece of page content in a Telerik dockable frame and, for users who may edit that
' content, adds toolbar commands that open modal configuration pages. Either constructor supplies
' the container control and sets _ContentId, _ConfigData and AllowConfig, and OnInit later reads
' that state to choose between an editable frame and a fixed one. The config, edit and settings
' builders call AddURLParam, which writes encrypted ID, page and action values, plus any query of
' the configured page, onto the frame's attributes for the client script.
Imports System.Drawing
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.WebControls
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports FileInfo = DrataVia.ValdaRex.Management.FileInfo
Imports Glossary = DrataVia.Globalization.Glossary

Namespace Content
  Public Class Loader
    Inherits RadDockableObject

    ''' <summary>
    ''' Stays Nothing when the ContentConfig constructor's LoadContent fails, and OnInit then treats
    ''' the frame as not configurable.
    ''' </summary>
    Private _ConfigData As Container.ConfigData
    Private _ContentId As Integer = 0
    ''' <summary>
    ''' Set by both constructors: False while content is published and approval is not bypassed.
    ''' </summary>
    Private AllowConfig As Boolean = True

#Region "Events  "
    Protected Overrides Sub OnInit(ByVal e As EventArgs)

      Me.DockingMode = RadDockingModeFlags.Undocked
      Me.Behavior = RadDockableObjectBehaviorFlags.Close Or RadDockableObjectBehaviorFlags.Reload
      Me.DockedObjectEnabledGrips = RadDockableObjectGripFlags.Top

      Me.BorderWidth = 2
      Me.BorderStyle = BorderStyle.Dashed
      Me.OnClientDock = "TagUpdate"

      ' Commands and the Command handler are attached before MyBase.OnInit, and only for content
      ' editors when AllowConfig holds and config data was loaded; every other case sets
      ' DockingMode to None.
      If PortalCore.Security.User.IsContentEditor(_ContentId) Then
        If AllowConfig AndAlso _ConfigData IsNot Nothing Then
          AddConfigControl()
          AddEditControl()
          AddSettingsControl()
          AddConfirmClose()
          AddHandler Me.Command, AddressOf Me.CommandClicked
        Else
          Me.DockingMode = RadDockingModeFlags.None
        End If
      Else
        Me.DockingMode = RadDockingModeFlags.None
      End If
      Me.OnClientDock = "UpdateConfig"
      Me.ShowTitleBarWhenDisabled = False
      MyBase.OnInit(e)

    End Sub
#End Region
#Region "PABuilder"
    ''' <summary>
    ''' Takes a container that is already built and loaded, and reuses its config data as it is.
    ''' </summary>
    Public Sub New(ByVal ContainerControl As Container)
      Me.Container.Controls.Add(ContainerControl)
      If ContainerControl.ContentConfig.ContentInfo.Published And Not ContainerControl.ContentConfig.BypassApproval Then
        AllowConfig = False
      Else
        AllowConfig = True
      End If
      _ConfigData = ContainerControl.ConfigInfo
      _ContentId = ContainerControl.ContentConfig.ContentId
    End Sub


#End Region
#Region "FrameworksGeneration"
    Public Sub New(ByVal ContentConfig As ContentConfig)

      'Initialize Container
      Dim p As System.Web.UI.Page = If(TryCast(System.Web.HttpContext.Current?.Handler, System.Web.UI.Page), New System.Web.UI.Page())
      ' Container metadata for ContainerId, whose Filename names the user control loaded below.
      Dim ci As ValueObjects.Container = Management.Container.GetInfo(ContentConfig.ContainerId)

      ' The page being served (else a separate Page) loads the container's user control: on Mono
      ' a control keeps the page that loaded it, whose form its inputs render in. Its path is the
      ' containers folder plus the file name stored for ContainerId.
      Dim c As Container = CType(p.LoadControl(AppSettings.Paths.Containers & ci.Filename), Container)
      c.ContainerInfo = ci
      c.ContentConfig = ContentConfig
      _ContentId = ContentConfig.ContentId

      'Set ID to ensure uniqueness
      c.ID = "CONTAINER_" & ContentConfig.ContentId

      'Don't allow config if content is awaiting approval
      If ContentConfig.ContentInfo.Published And Not ContentConfig.BypassApproval Then
        AllowConfig = False
      Else
        AllowConfig = True
      End If

      ' The container is cached and added only when it loads its content; on failure the frame
      ' stays empty and _ConfigData stays Nothing.
      If c.LoadContent(ContentConfig.ContentId) Then
        'Cache config data so that control does not need to be reconstituted during request
        _ConfigData = c.ConfigInfo

        ' A blank or whitespace colour string keeps the default colour; anything else is resolved
        ' as a colour name.
        If ContentConfig.BorderColor.Trim() <> "" Then
          Me.BorderColor = Color.FromName(ContentConfig.BorderColor)
        End If

        If ContentConfig.BgColor.Trim() <> "" Then
          Me.BackColor = Color.FromName(ContentConfig.BgColor)
        End If

        Me.Container.Controls.Add(c)

      End If

    End Sub
#End Region
#Region "  General"
    ''' <summary>
    ''' Skipped when PageURL is blank. The command's Name is the module path without its query
    ''' string; the query travels through the URLParam attribute that AddURLParam builds.
    ''' </summary>
    Public Sub AddConfigControl()
      If Not String.IsNullOrWhiteSpace(_ConfigData.PageURL) Then
        Dim config_Renamed As New RadDockableObjectCommand
        config_Renamed.OnClientCommand = "OpenModal"
        config_Renamed.ToolTip = _ConfigData.ConfigText
        config_Renamed.Image = "contconfig.gif"
        AddURLParam()
        If _ConfigData.PageURL.IndexOf("?") <> -1 Then
          config_Renamed.Name = AppSettings.Paths.Modules & _ConfigData.PageURL.Substring(0, _ConfigData.PageURL.IndexOf("?"))
        Else
          config_Renamed.Name = AppSettings.Paths.Modules & _ConfigData.PageURL
        End If
        ' Collapses a doubled slash: if the modules path ends with "/" and PageURL is
        ' "/Edit.aspx?a=1", the name ends in one "/" before "Edit.aspx".
        config_Renamed.Name = config_Renamed.Name.Replace("//", "/")
        Me.Commands.Add(config_Renamed)
      End If
    End Sub

    Public Sub AddEditControl()
      Dim edit_Renamed As New RadDockableObjectCommand
      edit_Renamed.OnClientCommand = "OpenModal"
      ' The glossary text is formatted with an empty argument and then trimmed.
      edit_Renamed.ToolTip = String.Format(Glossary.GetText("edit", Nothing), "").Trim
      edit_Renamed.Image = "contedit.gif"
      AddURLParam()
      edit_Renamed.Name = AppSettings.Paths.Modules & "ModuleConfig.aspx"
      Me.Commands.Add(edit_Renamed)
    End Sub

    ''' <summary>
    ''' Added only when the config data reports metadata.
    ''' </summary>
    Public Sub AddSettingsControl()
      If _ConfigData.HasMetaData Then
        Dim settings As New RadDockableObjectCommand
        settings.OnClientCommand = "OpenModal"
        settings.ToolTip = Glossary.GetText("settings", Nothing)
        settings.Image = "contsettings.gif"
        AddURLParam()
        settings.Name = AppSettings.Paths.Modules & "ModuleMetaData.aspx"
        Me.Commands.Add(settings)
      End If
    End Sub

    ''' <summary>
    ''' Me.ID must be "LOADER_" followed by an integer, so "LOADER_42" yields 42; any other ID makes
    ''' the CType conversion throw.
    ''' </summary>
    Private Sub AddURLParam()
      ' With no query in PageURL, only the three encrypted values are written.
      If _ConfigData.PageURL = "" OrElse _ConfigData.PageURL.IndexOf("?") = -1 Then
        Me.Attributes.Add("URLParam", "ID" & "=" & Encryption.EncNumber(CType(Me.ID.Replace("LOADER_", ""), Integer)) & _
                                       "&PAGEID" & "=" & Encryption.EncNumber(Management.Settings.Request.CurrentPage.Id) & _
                                       "&ACTION" & "=" & Encryption.EncNumber(Management.Settings.Request.Action))
      Else
        ' The three encrypted values come first, followed by the PageURL query pairs in order, so
        ' "Edit.aspx?mode=1&x=2" gives "ID=…&PAGEID=…&ACTION=…&mode=1&x=2".
        Dim paramCol As New ArrayList
        paramCol.Add("ID" & "=" & Encryption.EncNumber(CType(Me.ID.Replace("LOADER_", ""), Integer)))
        paramCol.Add("PAGEID" & "=" & Encryption.EncNumber(Management.Settings.Request.CurrentPage.Id))
        paramCol.Add("ACTION" & "=" & Encryption.EncNumber(Management.Settings.Request.Action))

        Dim cURL As String = _ConfigData.PageURL.Substring(_ConfigData.PageURL.IndexOf("?") + 1)

        ' A PageURL that ends in "?" adds no extra pairs.
        If cURL <> "" Then
          Dim params() As String = cURL.Split("&"c)
          For i As Integer = 0 To UBound(params)
            paramCol.Add(params(i))
          Next
        End If

        cURL = ""
        For i As Integer = 0 To paramCol.Count - 1
          If i > 0 Then
            cURL &= "&"
          End If
          cURL &= paramCol(i)
        Next

        Me.Attributes.Add("URLParam", cURL)

      End If

      ' Zero means unset, so no size attribute is written.
      If _ConfigData.PageHeight <> 0 Then
        Me.Attributes.Add("PageHeight", CStr(_ConfigData.PageHeight))
      End If

      If _ConfigData.PageWidth <> 0 Then
        Me.Attributes.Add("PageWidth", CStr(_ConfigData.PageWidth))
      End If

    End Sub
    ''' <summary>
    ''' Its client handler is CloseItem, and unlike the other commands it sets no URL attribute.
    ''' </summary>
    Public Sub AddConfirmClose()
      Dim close As New RadDockableObjectCommand
      close.OnClientCommand = "CloseItem"
      close.ToolTip = String.Format(Glossary.GetText("delete", Nothing), "").Trim
      close.Image = "close.gif"
      close.Name = "Close"
      Me.Commands.Add(close)
    End Sub

    Private Sub CommandClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim docableObject As RadDockableObject = CType(sender, RadDockableObject)
      Dim Name As String = CType(e, RadDockableObjectCommandEventArgs).Command.Name
      Dim ID As String = docableObject.ID
    End Sub

#End Region
  End Class
End Namespace
