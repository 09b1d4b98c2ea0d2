Imports System.Globalization
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Edit page of the events module (_Event): adds an event to the content (ID), or edits the one
''' whose encrypted id the module's edit link passes (ITEMID). Its image is one of the page's area
''' (where the module shows it from). It closes and refreshes the portal page
''' (EditorManager.CloseRefresh).
''' </summary>
Public Class EventEdit
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    Private ReadOnly Property ItemId As Integer
        Get
            If String.IsNullOrEmpty(Request("ITEMID")) Then Return 0
            Return Encryption.DecNumber(Request("ITEMID"))
        End Get
    End Property

    ''' <summary>
    ''' An event has a time of day: the pickers read and show it with the date.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Dim format As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        dtbegin.DateInput.DateFormat = format
        dtend.DateInput.DateFormat = format
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' As the module's other editing pages (ModuleConfig.aspx), for the content's editors only.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not IsPostBack Then
            TrataRegionalization()
            If Settings.Request.CurrentPage IsNot Nothing Then
                imgevent.DestinationPath = DrataVia.ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id)
            End If
            If ItemId > 0 Then RestoreValues()
        End If
        Page.Title = Glossary.GetText("title")
    End Sub

    Private Sub TrataRegionalization()
        lbltitle.Text = Glossary.GetText("title")
        lblbegin.Text = Glossary.GetText("startdate")
        lblend.Text = Glossary.GetText("enddate")
        lbldescription.Text = Glossary.GetText("description")
        lblimage.Text = Glossary.GetText("image")
        reqtitle.ErrorMessage = Glossary.GetText("required")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RestoreValues()
        Dim item As ValueObjects.Events = Management.Events.GetInfo(ItemId)
        If item Is Nothing Then Exit Sub
        With item
            txttitle.Text = .Title
            dtbegin.SelectedDate = .BeginDate
            dtend.SelectedDate = .EndDate
            txtlocal.Text = .Local
            txtdescription.Text = .Description
            imgevent.ImageName = .Image
        End With
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub

        Dim item As ValueObjects.Events = Nothing
        If ItemId > 0 Then item = Management.Events.GetInfo(ItemId)
        Dim isNew As Boolean = item Is Nothing
        If isNew Then item = New ValueObjects.Events With {.ContentId = ContentId}
        With item
            .Title = txttitle.Text
            .BeginDate = dtbegin.SelectedDate
            .EndDate = dtend.SelectedDate
            .Local = txtlocal.Text
            .Description = txtdescription.Text
            ' The module trims it: no image is an empty name.
            .Image = imgevent.ImageName
        End With

        Dim saved As Boolean
        If isNew Then
            saved = Management.Events.Create(item) > 0
        Else
            saved = Management.Events.Update(item)
        End If
        If Not saved Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If
        EditorManager1.CloseRefresh()
    End Sub

End Class
