' Test page that renders an Alvitix form chosen by id. When the form is saved, the page writes the
' submitted data as XML to FormOutput.xml in the form's folder and shows a download link. The
' hidden field carries the id across postbacks, and OnInit builds the form early.
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Engine
Imports DrataVia.Library.Encryption
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports DrataVia.Library

Partial Class AlvitixTest
    Inherits System.Web.UI.Page

#Region "Alvitix Forms"

    ''' <summary>
    ''' Building the form in OnInit recreates its dynamic controls before postback data and events
    ''' are processed. At that point the hidden field's own value is not restored yet, so the posted
    ''' value is read straight from Request.Params.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        Dim param As String = "0"
        If Not String.IsNullOrWhiteSpace(Request("FORMID")) Then
            hidFormId.Value = DecNumber(Request("FORMID")).ToString
            param = hidFormId.Value
        ElseIf Not String.IsNullOrWhiteSpace(Request.Params(hidFormId.UniqueID)) Then
            param = Request.Params(hidFormId.UniqueID)
        End If
        ' The String is converted to the Integer parameter; the default "0" makes LoadForm do
        ' nothing.
        LoadForm(param)
        MyBase.OnInit(e)
    End Sub

    Public Sub LoadForm(ByVal formId As Integer)
        Try
            If formId < 1 Then Exit Sub
            hidFormId.Value = formId.ToString
            Dim frm As AlvitixForm = AlvitixForm.LoadForm(formId, 0)
            phForm.Controls.Clear()
            phForm.Controls.Add(frm)
            AddHandler frm.Saved, AddressOf OnWebFormSaved
            frm.LoadItem(0, 0, Nothing)
        Catch ex As Exception
            lblMessageTitle.Text = MngGlossary.GetText("errload")
            lblMessageTitle.CssClass = "errormsg"
            lblMessageContent.Text = ex.ToString
        End Try
    End Sub

    Private Sub OnWebFormSaved(ByVal sender As AlvitixForm, ByVal args As AlvitixForm.FormSavedEventArgs)
        Dim physicalPath As String = Management.Form.GetPhysicalPath(hidFormId.Value)

        ' Adds the separator before the file name; each save overwrites the same FormOutput.xml.
        If Not physicalPath.EndsWith("\") Then physicalPath &= "\"
        physicalPath &= "FormOutput.xml"

        Dim xmlString As String = args.Manager.GetXMLData(args.SavedObject)
        Files.WriteFile(physicalPath, xmlString, Nothing, Nothing)

        lblMessageTitle.Text = MngGlossary.GetText("msgsaveok")
        lblMessageTitle.CssClass = "successmsg"

        Dim virtualPath As String = Management.Form.GetPath(hidFormId.Value)
        If Not virtualPath.EndsWith("/") Then virtualPath &= "/"
        virtualPath = $"{virtualPath}FormOutput.xml"

        ' The link is requested with an expiry one hour after the save.
        Dim downloadLink As String = DownloadHandler.GetLink(virtualPath, DateAndTime.Now.AddHours(1), "")

        lblMessageContent.Text = $"<a href=javascript:DownloadFile('{downloadLink}');>Clique aqui para fazer o download do arquivo XML</a>"
    End Sub

#End Region

    Private Sub AlvitixTest_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' By now OnInit has set the hidden field whenever an id was supplied, so the title
        ' reflects the loaded form.
        If Not String.IsNullOrWhiteSpace(hidFormId.Value) Then
            Dim frm As Objects.Form = Management.Form.GetInfo(hidFormId.Value)
            If frm IsNot Nothing Then Me.Page.Title = $"Teste do formulário [{frm.Title}]"
        End If

    End Sub
End Class
