' Exports a portal page to a downloadable file. On a button click it reads the page's settings and
' content configuration, serializes them to JSON, Base64-encodes the UTF-8 bytes and writes the
' text to a ".page" file under the area's data Pages folder. The area and page come from encrypted
' request parameters, decoded each time they are read. A startup script then gives the client a
' download link that lasts five minutes, and any failure is logged and shown as an alert.
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore

Public Class PageExport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A missing or blank parameter returns 0 and skips the decoder, and the value is read from the
    ''' current request on every access.
    ''' </summary>
    Private ReadOnly Property AreaId As Integer
        Get
            If String.IsNullOrWhiteSpace(HttpContext.Current.Request.Params.Get("AreaId")) Then Return 0
            Return Encryption.DecNumber(HttpContext.Current.Request.Params.Get("AreaId"))
        End Get
    End Property
    Private ReadOnly Property ExportId As Integer
        Get
            If String.IsNullOrWhiteSpace(HttpContext.Current.Request.Params.Get("ExportId")) Then Return 0
            Return Encryption.DecNumber(HttpContext.Current.Request.Params.Get("ExportId"))
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Labels are filled only on the first load because view state keeps them across postbacks,
        ' but the title is set on every request.
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        Page.Title = MngGlossary.GetText("pageexport")
    End Sub

    Private Sub TrataRegionalization()
        lblAtencao.Text = MngGlossary.GetText("attention")
        lblAlerta.Text = MngGlossary.GetText("pageexportalert")

        btnExport.Text = MngGlossary.GetText("export")
        btnCancel.Value = MngGlossary.GetText("cancel")
        btnCancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Try
            Dim mPage As ValueObjects.PortalPage = Management.PortalPage.GetInfo(ExportId)
            Dim mExportedPage As New ExportedPortalPage() With {
                .Title = mPage.Title,
                .Alias = mPage.Alias,
                .MetaTags = mPage.MetaTags,
                .Keywords = mPage.Keywords,
                .Readers = mPage.Readers,
                .Editors = mPage.Editors,
                .LocalOnly = mPage.LocalOnly,
                .SystemPage = mPage.SystemPage,
                .ContentConfigList = Management.Content.Config.List(ExportId, "")
            }

            ' Reading the file back takes two steps: Base64-decode, then UTF-8-decode to get the
            ' JSON.
            Dim strPage As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(mExportedPage)))
            Dim strAreaPagesPath As String = Path.Combine(Management.Area.GetDataPhysicalPath(AreaId), "Pages")
            ' The folder is created on the area's first export.
            If (Not System.IO.Directory.Exists(strAreaPagesPath)) Then Directory.CreateDirectory(strAreaPagesPath)

            'Create the export file on Area/Data/Pages folder 
            Dim strPageFile As String = mPage.Alias & ".page"
            ' The file name comes from the alias, so pages with the same alias write to the same
            ' file and the later export replaces the earlier one.
            Dim strAreaPagesFile As String = strAreaPagesPath & "\" & strPageFile
            If (System.IO.File.Exists(strAreaPagesFile)) Then System.IO.File.Delete(strAreaPagesFile)
            System.IO.File.WriteAllText(strAreaPagesFile, strPage)

            'Set link for download
            Dim strLink As String = Handlers.DownloadHandler.GetLink(String.Format("{0}", Management.Area.GetDataPath(AreaId)) & "Pages/" & strPageFile, Now.AddMinutes(5), "")
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Download", "Close('" & strLink & "');", True)

        Catch ex As Exception
            ' The full exception text is logged.
            Monitoring.Events.Raise(EventTypes.Error, "Lorvavex.PageExport", ex.ToString(), EventCodes.PageExport, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Lorvavex.PageExport", "alert('" & MngGlossary.GetText("pageexporterror") & "');CancelEdit();", True)
        End Try
    End Sub

End Class
