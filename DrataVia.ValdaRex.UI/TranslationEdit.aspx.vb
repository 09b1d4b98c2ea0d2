' Edits or creates one menu translation. On the first request an encrypted id from the query
' string is decoded and kept in ViewState, and assigning it also fills the text boxes from the
' stored record. On OK, a nonzero id updates that record and zero adds a new one. A client script
' then closes the dialog.
Imports DrataVia.Globalization

Public Class TranslationEdit
    Inherits System.Web.UI.Page

    Private Property TranslationID As Integer
        Get
            ' Zero means no id was given, so the form acts as a create form.
            If ViewState("TranslationID") Is Nothing Then Return 0 Else Return CInt(ViewState("TranslationID"))
        End Get
        Set(ByVal value As Integer)
            ' The id must be stored before RestoreValues runs, because RestoreValues reads it back
            ' through this property.
            ViewState.Add("TranslationID", value)
            RestoreValues()
        End Set
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ''Comprobamos que el usuario tenga acceso a la zona
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Menus/Menus.aspx")
        If Not (IsPostBack) Then
            ' Without an id the property is never set, so the fields stay empty and OK adds a new
            ' record.
            If Not String.IsNullOrEmpty(Request("id")) Then
                TranslationID = Library.Encryption.DecNumber(Request("id"))
            End If

            TrataRegionalization()
        End If
        Page.Title = String.Format(Glossary.GetText("edition"), DrataVia.ValdaRex.Management.MngGlossary.GetText("translation").ToLower)
    End Sub

    Private Sub RestoreValues()
        Dim translation As DrataVia.Objects.MenuTranslation

        translation = DrataVia.Menu.Management.MenuTranslation.GetInfo(TranslationID)
        ' If no record matches the id, the text boxes keep their current contents.
        If Not (translation Is Nothing) Then
            txtlanguage.Text = translation.Language
            txtnamekey.Text = translation.NameKey
            txtmessage.Text = translation.Message
        End If
    End Sub

    Private Sub TrataRegionalization()
        lbllanguage.Text = Glossary.GetText("strculture")
        lblnamekey.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("namekey")
        lblmessage.Text = Glossary.GetText("text")
        reqlanguage.ErrorMessage = Glossary.GetText("required")
        reqnamekey.ErrorMessage = Glossary.GetText("required")
        reqmessage.ErrorMessage = Glossary.GetText("required")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim translation As DrataVia.Objects.MenuTranslation
        Try
            ' A new object is built from the text boxes on each submit, and only its Id tells
            ' Update which record to change.
            translation = New DrataVia.Objects.MenuTranslation
            translation.Language = txtlanguage.Text
            translation.Message = txtmessage.Text
            translation.NameKey = txtnamekey.Text
            If TranslationID <> 0 Then
                translation.Id = TranslationID
                DrataVia.Menu.Management.MenuTranslation.Update(translation)
            Else
                DrataVia.Menu.Management.MenuTranslation.Add(translation)
            End If
            ' CloseAndRebind runs in the browser only after a successful save. On failure an alert
            ' is shown instead and the dialog stays open.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Close", "CloseAndRebind();", True)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation", ex.ToString)
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), DrataVia.ValdaRex.Management.MngGlossary.GetText("translation").ToLower) & "');", True)
            Exit Sub
        End Try
    End Sub
End Class
