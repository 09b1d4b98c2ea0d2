Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' File field: shows the stored file as a link and takes a new one through a file input. The
''' generated code calls SaveFile when HasFile, and stores the path it returns.
''' </summary>
<DefaultProperty("Text")>
<ToolboxData("<{0}:AlvitixAttachment runat='server' />")>
Public Class AlvitixAttachment
    Inherits AlvitixControl

    Public Property Title As String

    ''' <summary>
    ''' The virtual path of the stored file.
    ''' </summary>
    Public Property Value As String

    Public Property KeepOriginalName As Boolean

    Public Property NewFileName As String

#Region "Serialization"
    <Serializable()>
    Private Class AttachmentState
        Public Property BaseState As Object
        Public Property Title As String
        Public Property Value As String
        Public Property KeepOriginalName As Boolean
        Public Property NewFileName As String
    End Class

    Protected Overrides Function SaveControlState() As Object
        Return New AttachmentState With {
            .BaseState = MyBase.SaveControlState,
            .Title = Me.Title,
            .Value = Me.Value,
            .KeepOriginalName = Me.KeepOriginalName,
            .NewFileName = Me.NewFileName
        }
    End Function

    Protected Overrides Sub LoadControlState(savedState As Object)
        Dim state As AttachmentState = TryCast(savedState, AttachmentState)
        Dim basestate As Object = savedState

        If state IsNot Nothing Then
            basestate = state.BaseState

            Me.Title = state.Title
            Me.Value = state.Value
            Me.KeepOriginalName = state.KeepOriginalName
            Me.NewFileName = state.NewFileName
        End If

        MyBase.LoadControlState(basestate)
    End Sub
#End Region

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        ' Files are posted only by a multipart form.
        If Me.Page.Form IsNot Nothing Then Me.Page.Form.Enctype = "multipart/form-data"
    End Sub

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, String.Format("nfm-field nfm-file {0}", If(Me.IsRequired, "required", String.Empty)).Trim)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.RenderBeginTag("span")
        writer.WriteEncodedText(If(Me.Title, String.Empty))
        writer.RenderEndTag()

        If Not String.IsNullOrWhiteSpace(Me.Value) Then
            writer.AddAttribute("href", ResolveClientUrl(Me.Value))
            writer.AddAttribute("target", "_blank")
            writer.RenderBeginTag("a")
            writer.WriteEncodedText(IO.Path.GetFileName(Me.Value))
            writer.RenderEndTag()
        End If

        If Not Me.IsReadOnly Then
            writer.AddAttribute("type", "file")
            ' A stored file already answers a required field.
            If Me.IsRequired AndAlso String.IsNullOrWhiteSpace(Me.Value) Then writer.AddAttribute("required", "required")
            If Not String.IsNullOrWhiteSpace(Me.ValidationGroup) Then writer.AddAttribute("data-validationgroup", Me.ValidationGroup)
            writer.AddAttribute("name", Me.UniqueID)
            writer.AddAttribute("id", Me.ClientID)
            writer.AddAttribute("data-field", Me.ID)
            writer.RenderBeginTag("input")
            writer.RenderEndTag()
        End If
    End Sub

    Private ReadOnly Property PostedFile As HttpPostedFile
        Get
            If Me.Page Is Nothing OrElse Me.IsReadOnly Then Return Nothing
            Return Me.Page.Request.Files(Me.UniqueID)
        End Get
    End Property

    ''' <summary>
    ''' True when a file was posted through this field.
    ''' </summary>
    Public ReadOnly Property HasFile As Boolean
        Get
            Return PostedFile IsNot Nothing AndAlso PostedFile.ContentLength > 0
        End Get
    End Property

    ''' <summary>
    ''' Saves the posted file into the virtual folder, named as the attachment field names it, and
    ''' returns its virtual path, which also becomes Value. Without a file Value is returned as is.
    ''' </summary>
    Public Function SaveFile(ByVal folder As String) As String
        If Not HasFile Then Return Me.Value
        Dim fileName As String = AttachmentField.GetFileName(IO.Path.GetFileName(PostedFile.FileName), Me.KeepOriginalName, Me.NewFileName, Me.ID)
        If Not folder.EndsWith("/") Then folder &= "/"
        Dim physicalFolder As String = Me.Page.Server.MapPath(folder)
        IO.Directory.CreateDirectory(physicalFolder)
        PostedFile.SaveAs(IO.Path.Combine(physicalFolder, fileName))
        Me.Value = folder & fileName
        Return Me.Value
    End Function

    ''' <summary>
    ''' With no AttachmentField matching this control's ID, every property keeps its value.
    ''' </summary>
    Public Overrides Sub LoadField(fields As IEnumerable(Of FormField))
        Dim field As AttachmentField = FindFormField(Of AttachmentField)(Me.ID, fields)
        If field IsNot Nothing Then
            Me.Value = field.DefaultValue
            Me.IsReadOnly = field.IsReadOnly
            Me.IsRequired = field.IsRequired
        End If
    End Sub

End Class
