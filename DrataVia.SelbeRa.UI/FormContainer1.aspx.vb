' Edits the settings stored for one content item. On first load it decodes a numeric ID from the
' request and stores it through ContentId, whose setter immediately fills the form picker, e-mail
' and ending fields from the item's meta values. Labels are localized only on that first request.
' On OK, the handler checks that a content item and a form are selected. It then packs the field
' values into a hashtable under the same keys RestoreValues reads, serializes it into the content
' configuration and saves it, closing the editor on success or showing a browser alert on failure.
Imports System.Web.UI
Imports DrataVia.SelbeRa.Management
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.UI
Imports DrataVia.SelbeRa.UI

Namespace DrataVia.SelbeRa.UI
Public Class FormContainer1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in view state so it survives postbacks; it reads 0 when nothing has been stored, which
    ''' btnok_Click treats as no content selected.
    ''' </summary>
    Public Property ContentId() As Integer
        Get
            If ViewState("ContentId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("ContentId"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("ContentId", Value)
            ' Any assignment reloads the controls from the stored values, so it overwrites
            ' whatever the fields currently hold.
            RestoreValues()
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Header.Controls.Add(New LiteralControl("<link href=""" & DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/themes/styles/admin/admin.css""  rel=""stylesheet"" type=""text/css"" />"))
        Header.Title = MngGlossary.GetText("selbera")
        If Not IsPostBack Then
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ' Assigning goes through the property setter, so the controls are filled here,
                ' before TrataRegionalization sets the labels.
                ContentId = Library.Encryption.DecNumber(Request("ID"))
            End If
            TrataRegionalization()
        End If
    End Sub

    Private Sub TrataRegionalization()
        chksendemail.Text = MngGlossary.GetText("sendemail")
        lblemaildest.Text = MngGlossary.GetText("emaildest")
        lblmailtitle.Text = MngGlossary.GetText("emailtitle")
        lblemailfield.Text = MngGlossary.GetText("emailfield")
        lblEndingText.Text = MngGlossary.GetText("T55")
        lblUrlRedirect.Text = MngGlossary.GetText("T57")
        btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
    End Sub

    Private Sub RestoreValues()
        Dim metaValues As Hashtable
        ' An Integer used as a condition counts as true when it is nonzero, so an id of 0 leaves
        ' the controls untouched.
        If ContentId Then
            metaValues = ValdaRex.Management.Content.GetMetaValues(ContentId)
            ' A missing key in a Hashtable returns Nothing, which IsNullOrEmpty treats as empty,
            ' so absent settings keep the control's current state.
            If Not String.IsNullOrEmpty(metaValues.Item("formid")) Then
                fpkSelForm.Inicializa(metaValues.Item("formid"))
            End If
            If Not String.IsNullOrEmpty(metaValues.Item("sendemail")) Then
                chksendemail.Checked = CBool(metaValues.Item("sendemail"))
            End If
            ' If(x, "") substitutes an empty string when the key is absent, so the box is cleared
            ' instead of receiving Nothing.
            txtemaildest.Text = CStr(If(metaValues.Item("emaildest"), String.Empty))
            txtemailfield.Text = CStr(If(metaValues.Item("emailfield"), String.Empty))
            txtmailtitle.Text = CStr(If(metaValues.Item("emailtitle"), String.Empty))
            txtEndingText.Text = CStr(If(metaValues.Item("endingtextfield"), String.Empty))
            urlpkURL.PageURL = CStr(If(metaValues.Item("urlredirectfield"), String.Empty))
        End If
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        ' Zero means no id came with the request or it decoded to 0; saving is refused with the
        ' same update-failed alert used when the save fails.
        If ContentId = 0 Then
            ' When the page has an UpdatePanel named updateformAuto, the alert is registered
            ' through ScriptManager so it runs after a partial postback; otherwise it goes into
            ' the full-page startup scripts.
            Dim upModal As UpdatePanel = DirectCast(Me.FindControl("updateformAuto"), UpdatePanel)
            If upModal IsNot Nothing Then
                ScriptManager.RegisterStartupScript(upModal, upModal.GetType(), "ErrorMsg", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92").ToLower) & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92").ToLower) & "');", True)
            End If
            Return
        End If
        ' A FormSel below 1 is treated as no form chosen.
        If fpkSelForm.FormSel < 1 Then
            Dim upModal As UpdatePanel = DirectCast(Me.FindControl("updateformAuto"), UpdatePanel)
            If upModal IsNot Nothing Then
                ScriptManager.RegisterStartupScript(upModal, upModal.GetType(), "ErrorMsg", "alert('" & MngGlossary.GetText("errselform") & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errselform") & "');", True)
            End If
            Return
        End If
        Dim contentConfig As ValdaRex.ValueObjects.ContentConfig = ValdaRex.Management.Content.Config.GetInfo(ContentId)
        ' These keys must match the ones RestoreValues reads, or the saved values will not
        ' reappear when the editor is reopened.
        Dim metavalues As New Hashtable
        metavalues.Add("formid", fpkSelForm.FormSel)
        metavalues.Add("sendemail", chksendemail.Checked)
        metavalues.Add("emaildest", txtemaildest.Text)
        metavalues.Add("emailtitle", txtmailtitle.Text)
        metavalues.Add("emailfield", txtemailfield.Text)
        metavalues.Add("endingtextfield", txtEndingText.Text)
        metavalues.Add("urlredirectfield", urlpkURL.PageURL)
        ' The whole hashtable becomes one binary-serialized string assigned to MetaValues,
        ' replacing the value the configuration held before.
        contentConfig.MetaValues = Library.Objects.ConvertObjectToString(metavalues, System.Configuration.SettingsSerializeAs.Binary)
        If ValdaRex.Management.Content.Config.Update(contentConfig) Then
            EditorManager1.CloseRefresh()
        Else
            Dim upModal As UpdatePanel = DirectCast(Me.FindControl("updateformAuto"), UpdatePanel)
            If upModal IsNot Nothing Then
                ScriptManager.RegisterStartupScript(upModal, upModal.GetType(), "ErrorMsg", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92").ToLower) & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92").ToLower) & "');", True)
            End If
        End If

    End Sub

End Class
End Namespace
