' Describes the HTML content field to the form designer and runtime: fixed metadata, the page
' registration and tag that place the user control, which configuration panels to show, and how
' stored settings become a Configuration object and validators. SetupConfiguration reveals panels
' by key and, when both template drop-downs exist, fills them from HTML files on disk through
' LoadTemplates. GetFieldConfig turns the generic IControlConfig into the nested serializable
' Configuration, parsing the message board mode text into an enum. GetValidators adds a
' required-field rule only for mandatory fields, and Validate rejects blank input.
Option Strict On

Imports System.Collections.Generic
Imports System.Web.UI
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls

Namespace ControlDefinitions
  Public Class ZHTMLControl
    Inherits Lorvavex.Forms.Providers.ControlProviderBase

    Public Const MODULEID As String = "DD374049-07A9-4B86-BD35-7B94441B8EF6"
    ''' <summary>
    ''' Site-relative folders mapped with Server.MapPath in LoadTemplates; their .html files, minus
    ''' the default one, become the drop-down choices.
    ''' </summary>
    Public Const MBTemplatePath As String = "\WFResources\Templates\FormsWeb\MessageBoard\"
    Public Const MBContainerPath As String = "\WFResources\Templates\FormsWeb\MessageBoardContainer\"

    Public Overrides ReadOnly Property Identifier As String
      Get
        Return ZHTMLControl.MODULEID
      End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
      Get
        Return Management.MngGlossary.GetText("htmlcontent")
      End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
      Get
        Return "HTMLControl"
      End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
      Get
        Return "html.gif"
      End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
      Get
        Return "htmledit.png"
      End Get
    End Property

    Public Overrides ReadOnly Property Category As String
      Get
        Return "07-Misc"
      End Get
    End Property

    Public Overrides ReadOnly Property ItemOrder As Integer
      Get
        Return 1
      End Get
    End Property

    Public Overrides ReadOnly Property ShowOnFormGrid As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As IEnumerable(Of String)
      Get
        ' Register directive a page needs before ControlTag can be used; it maps the ffc prefix to
        ' the HTML user control file.
        Return New String() {"<%@ Register Src=""~/WFControls/LorvavexForms/ZFHTMLControl.ascx"" TagPrefix=""ffc"" TagName=""ZFHTMLControl"" %>"}
      End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
      Get
        ' The {0} placeholder takes the field's id when the tag is formatted.
        Return "<ffc:ZFHTMLControl id=""{0}"" runat=""server"" />"
      End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As ControlContextUsage
      Get
        Return ControlContextUsage.KeepOriginal
      End Get
    End Property

    ''' <summary>
    ''' Each panel is shown only if its key is present, so a designer page lacking a key is skipped
    ''' without error. The template lists load only when both drop-downs exist, and the CType casts
    ''' throw if either entry is not a DropDownList.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(ctrls As Dictionary(Of String, Control))
      If ctrls.ContainsKey("pnltooltip") Then
        ctrls("pnltooltip").Visible = True
      End If

      If ctrls.ContainsKey("pnlsensibledata") Then
        ctrls("pnlsensibledata").Visible = True
      End If

      If ctrls.ContainsKey("phcontentcontrols") Then
        ctrls("phcontentcontrols").Visible = True
      End If

      If ctrls.ContainsKey("pnlacessar") Then
        ctrls("pnlacessar").Visible = True
      End If

      If ctrls.ContainsKey("pnldefaultvisibility") Then
        ctrls("pnldefaultvisibility").Visible = True
      End If

      If ctrls.ContainsKey("pnldefaultvalue") Then
        ctrls("pnldefaultvalue").Visible = True
      End If

      If ctrls.ContainsKey("pnleditar") Then
        ctrls("pnleditar").Visible = True
      End If

      If ctrls.ContainsKey("phhtmlconfig") Then
        ctrls("phhtmlconfig").Visible = True
      End If

      If ctrls.ContainsKey("pnldbmaxlenght") Then
        ctrls("pnldbmaxlenght").Visible = True
      End If

      If ctrls.ContainsKey("ddltemplatemsgboard") AndAlso ctrls.ContainsKey("ddltemplatemsgboardcont") Then
        LoadTemplates(CType(ctrls("ddltemplatemsgboard"), DropDownList), CType(ctrls("ddltemplatemsgboardcont"), DropDownList))
      End If
    End Sub

    ''' <summary>
    ''' Both lists are emptied first so repeated calls don't stack duplicate items; outside a web
    ''' request, with no HttpContext, they are left empty.
    ''' </summary>
    Private Sub LoadTemplates(ddlTemplateMsgBoard As DropDownList, ddlTemplateMsgBoardCont As DropDownList)
      ddlTemplateMsgBoard.ClearSelection()
      ddlTemplateMsgBoard.Items.Clear()

      ddlTemplateMsgBoardCont.ClearSelection()
      ddlTemplateMsgBoardCont.Items.Clear()

      If (HttpContext.Current IsNot Nothing) Then
        Dim tempData As String = HttpContext.Current.Server.MapPath(MBTemplatePath)

        ' The folder is created when missing, so GetFiles never meets a missing path and simply
        ' returns nothing for a fresh site.
        If (Not Directory.Exists(tempData)) Then
          Directory.CreateDirectory(tempData)
        End If

        Dim tempItems As New List(Of ListItem)
        Dim tempFiles As String() = Directory.GetFiles(path:=tempData, searchPattern:="*.html")

        If (tempFiles IsNot Nothing AndAlso tempFiles.Length >= 1) Then
          For i As Integer = 0 To tempFiles.Length - 1
            ' The built-in default template is left out, compared case-insensitively, so
            ' defaultMsgBoardTemplate.html is skipped as well.
            If (Not Path.GetFileName(tempFiles(i)).ToUpperInvariant.Equals("DEFAULTMSGBOARDTEMPLATE.HTML")) Then
              Dim tempFN As String = tempFiles(i).Substring(tempFiles(i).LastIndexOf("\") + 1)
              tempItems.Add(New ListItem(tempFN, tempFN))
            End If
          Next

          ' Items are sorted by file name before being added.
          ddlTemplateMsgBoard.Items.AddRange((From l As ListItem In tempItems Order By l.Text Select l).ToArray)

          ' Still inside the check above: the container folder is read only when the template
          ' folder held at least one .html file, otherwise the container list stays empty.
          tempData = HttpContext.Current.Server.MapPath(MBContainerPath)

          If (Not Directory.Exists(tempData)) Then
            Directory.CreateDirectory(tempData)
          End If

          tempItems = New List(Of ListItem)
          tempFiles = Directory.GetFiles(path:=tempData, searchPattern:="*.html")

          If (tempFiles IsNot Nothing AndAlso tempFiles.Length >= 1) Then
            For i As Integer = 0 To tempFiles.Length - 1
              If (Not Path.GetFileName(tempFiles(i)).ToUpperInvariant.Equals("DEFAULTMSGBOARDCONTAINER.HTML")) Then
                Dim tempFN As String = tempFiles(i).Substring(tempFiles(i).LastIndexOf("\") + 1)
                tempItems.Add(New ListItem(tempFN, tempFN))
              End If
            Next

            ddlTemplateMsgBoardCont.Items.AddRange((From l As ListItem In tempItems Order By l.Text Select l).ToArray)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Copies the common field values, then reads each extra setting by name with a fallback so a
    ''' missing setting still yields a value: text settings default to empty, DefaultVisibility to
    ''' True and DisableAfterEdit to False.
    ''' </summary>
    Public Overrides Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object
      Dim tempResult As New Configuration With {
        .Apelido = configuration.Apelido,
        .DBMaxLenght = configuration.DBMaxLenght,
        .DBType = configuration.DBType,
        .DefaultValue = configuration.DefaultValue,
        .Enabled = configuration.Enabled,
        .Identifier = configuration.Identifier,
        .ModuleIdentifier = configuration.ModuleIdentifier,
        .Obrigatorio = configuration.Obrigatorio,
        .ParentIdentifier = configuration.ParentIdentifier,
        .Sensivel = configuration.Sensivel,
        .Titulo = configuration.Titulo,
        .ToolTip = configuration.GetPropertyValue(Of String)(propertyName:="ToolTip", defaultValue:=String.Empty),
        .TemplateMsgBoard = configuration.GetPropertyValue(Of String)(propertyName:="TemplateMsgBoard", defaultValue:=String.Empty),
        .TemplateMsgBoardCont = configuration.GetPropertyValue(Of String)(propertyName:="TemplateMsgBoardCont", defaultValue:=String.Empty),
        .DefaultVisibility = configuration.GetPropertyValue(Of Boolean)(propertyName:="DefaultVisibility", defaultValue:=True),
        .DisableAfterEdit = configuration.GetPropertyValue(Of Boolean)(propertyName:="DisableAfterEdit", defaultValue:=False),
        .ObrigatorioMsg = configuration.GetPropertyValue(Of String)(propertyName:="ObrigatorioMsg", defaultValue:=String.Empty),
        .AC_VIEW = configuration.GetPropertyValue(Of String)(propertyName:="AC_VIEW", defaultValue:=String.Empty),
        .AC_EDIT = configuration.GetPropertyValue(Of String)(propertyName:="AC_EDIT", defaultValue:=String.Empty)
      }

      ' Mode text is trimmed and compared ignoring case: " Desc " gives Descending, "ASC" gives
      ' Ascending, and anything else, including the default NORMAL, gives Normal.
      Dim tempMode As String = configuration.GetPropertyValue(Of String)(propertyName:="MsgBoardMode", defaultValue:="NORMAL")

      If tempMode.Trim.Equals("asc", StringComparison.OrdinalIgnoreCase) Then
        tempResult.MsgBoardMode = ZHTMLControl.Configuration.MSGBoardModes.Ascending
      ElseIf tempMode.Trim.Equals("desc", StringComparison.OrdinalIgnoreCase) Then
        tempResult.MsgBoardMode = ZHTMLControl.Configuration.MSGBoardModes.Descending
      Else
        tempResult.MsgBoardMode = ZHTMLControl.Configuration.MSGBoardModes.Normal
      End If

      Return tempResult
    End Function

    ''' <summary>
    ''' Returns an empty list unless the field is mandatory; then exactly one Required rule is
    ''' added.
    ''' </summary>
    Public Overrides Function GetValidators(configuration As IControlConfig) As IEnumerable(Of ValidationConfig)
      Dim tempResult As New List(Of ValidationConfig)

      If configuration.Obrigatorio Then
        Dim tempMsg As String = configuration.GetPropertyValue(Of String)(propertyName:="ObrigatorioMsg", defaultValue:=String.Empty)

        ' A blank custom message falls back to the glossary reqmsg format filled with the
        ' lower-cased field title.
        If String.IsNullOrWhiteSpace(tempMsg) Then
          tempMsg = String.Format(Management.MngGlossary.GetText("reqmsg"), Tools.GetFieldTitle(configuration).ToLower)
        End If

        ' The rule targets the inner edit control: for Identifier fld1 the control id becomes
        ' fld1$edtControl.
        tempResult.Add(New ValidationConfig With {.ValidationType = ValidationTypes.Required, .ErrorMessage = tempMsg, .ValidateEmpty = True, .ValidationControlId = String.Format("{0}$edtControl", configuration.Identifier)})
      End If

      Return tempResult
    End Function

    Public Overrides Function Validate(configuration As IControlConfig, value As String) As Boolean
      ' Null, empty or whitespace-only values fail; any other text passes, with no check of its
      ' HTML.
      Return Not String.IsNullOrWhiteSpace(value)
    End Function


    ''' <summary>
    ''' Snapshot of the field's settings built by GetFieldConfig; the Serializable attribute lets
    ''' the .NET serializers accept it.
    ''' </summary>
    <Serializable>
    Public Class Configuration
      Public Property Identifier As String
      Public Property ModuleIdentifier As String
      Public Property Apelido As String
      Public Property Titulo As String
      Public Property Sensivel As Boolean
      Public Property DefaultValue As String
      Public Property DBType As String
      Public Property DBMaxLenght As Integer
      Public Property Obrigatorio As Boolean
      Public Property Enabled As Boolean
      Public Property ParentIdentifier As String
      Public Property ToolTip As String
      Public Property MsgBoardMode As MSGBoardModes
      Public Property TemplateMsgBoard As String
      Public Property TemplateMsgBoardCont As String
      Public Property DefaultVisibility As Boolean
      Public Property DisableAfterEdit As Boolean
      Public Property ObrigatorioMsg As String
      Public Property AC_VIEW As String
      Public Property AC_EDIT As String


      ''' <summary>
      ''' Values 0 to 2 match the three cases parsed in GetFieldConfig; the extra names below share
      ''' those values rather than adding modes.
      ''' </summary>
      Public Enum MSGBoardModes As Integer
        Normal = 0
        Ascending = 1
        Descending = 2
        ' The message board control's names: no board, and the newest messages on top.
        Off = Normal
        Messages_On_Top = Descending
      End Enum

    End Class

  End Class
End Namespace
