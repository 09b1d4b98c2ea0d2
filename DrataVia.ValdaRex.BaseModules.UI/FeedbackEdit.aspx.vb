' Adds or edits one feedback subject and its e-mail, for editors of the content only. Load checks
' the editor rights on every request; the first load sets the labels and, when ITEMID is given,
' fills the fields from the stored subject. The OK click validates, loads that same subject or
' starts a new one under ContentId, then calls Create or Update. It closes only when the save
' succeeds, and otherwise shows an alert and stays open.
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Edit page of the feedback module (Feedback.ascx): adds a subject to the content (ID), or edits
''' the one whose encrypted id the module's edit link passes (ITEMID), with the e-mail its
''' messages are sent to. It closes and refreshes the portal page (EditorManager.CloseRefresh).
''' </summary>
Public Class FeedbackEdit
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    Private ReadOnly Property ItemId As Integer
        Get
            ' A missing ITEMID means a new subject, so nothing is decoded.
            If String.IsNullOrEmpty(Request("ITEMID")) Then Return 0
            Return Encryption.DecNumber(Request("ITEMID"))
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' As the module's other editing pages (ModuleConfig.aspx), for the content's editors only.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            ' Response.Redirect with one argument ends the response, so a non-editor runs nothing
            ' below.
            Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not IsPostBack Then
            TrataRegionalization()
            If ItemId > 0 Then RestoreValues()
        End If
        Page.Title = MngGlossary.GetText("subject")
    End Sub

    Private Sub TrataRegionalization()
        lblsubject.Text = MngGlossary.GetText("subject")
        lblemail.Text = Glossary.GetText("email")
        reqsubject.ErrorMessage = Glossary.GetText("required")
        reqemail.ErrorMessage = Glossary.GetText("required")
        ' The errformat text is a format string that gets the e-mail label as its {0}.
        vlemail.ErrorMessage = String.Format(Glossary.GetText("errformat"), Glossary.GetText("email"))
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RestoreValues()
        Dim item As ValueObjects.Feedback = Management.Feedback.GetInfo(ItemId)
        ' An ITEMID that matches no subject leaves the fields empty.
        If item Is Nothing Then Exit Sub
        txtsubject.Text = item.Subject
        txtemail.Text = item.Email
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub

        Dim item As ValueObjects.Feedback = Nothing
        If ItemId > 0 Then item = Management.Feedback.GetInfo(ItemId)
        ' Such an ITEMID also saves as a new subject in this content rather than failing.
        Dim isNew As Boolean = item Is Nothing
        If isNew Then item = New ValueObjects.Feedback With {.ContentId = ContentId}
        item.Subject = txtsubject.Text
        item.Email = txtemail.Text

        Dim saved As Boolean
        If isNew Then
            ' Create counts as a success only when it returns more than 0, while Update returns
            ' its own Boolean.
            saved = Management.Feedback.Create(item) > 0
        Else
            saved = Management.Feedback.Update(item)
        End If
        If Not saved Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If
        EditorManager1.CloseRefresh()
    End Sub

End Class
