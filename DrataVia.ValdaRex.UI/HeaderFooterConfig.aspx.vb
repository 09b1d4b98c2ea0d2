' Runs the dialog that creates or edits one header/footer item for a portal. On the first request
' it decrypts the id and portalid request values into ViewState-backed properties, and setting
' HeaderId also loads that record into the form. On OK it requires a non-blank editor selection
' that passes the role check, then updates when HeaderId is non-zero and creates otherwise.
' Success registers CloseAndRebind, while a failure alerts a duplicate-alias or a generic error
' message.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Globalization

Public Class HeaderFooterConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A value of 0 means a new item; the setter also refills the form from the stored record.
    ''' </summary>
    Private Property HeaderId As Integer
        Get
            ' Before anything is stored, the property reads as 0.
            Return If(ViewState("HeaderId") Is Nothing, 0, CInt(ViewState("HeaderId")))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("HeaderId", value)
            RestoreValues()
        End Set
    End Property

    Private Property PortalId As Integer
        Get
            Return If(ViewState("PortalId") Is Nothing, 0, CInt(ViewState("PortalId")))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The dialog is guarded by the list page's path, so one permission covers both pages.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Pages/HeaderFooter.aspx")
        If Not Page.IsPostBack Then
            ' These values are read only on the first request; on postbacks they come back from
            ' ViewState.
            If Not String.IsNullOrEmpty(Request("id")) Then
                HeaderId = Encryption.DecNumber(Request("id"))
            End If
            If Not String.IsNullOrEmpty(Request("portalid")) Then
                PortalId = Encryption.DecNumber(Request("portalid"))
            End If
            TrataRegionalization()
        End If
        Me.Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("headerfooter").ToLower)

    End Sub

    Private Sub RestoreValues()
        Dim info As ValueObjects.HeaderFooter = Management.HeaderFooter.GetInfo(HeaderId)
        ' A missing record or an Id of 0 leaves the controls empty, as for a new item.
        If Not info Is Nothing AndAlso info.Id <> 0 Then
            txtalias.Text = info.Alias
            lsteditors.SelectedValues = info.Editors
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblalias.Text = Glossary.GetText("msgalias")
        lbleditors.Text = Glossary.GetText("groupsedit")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' The cancel button takes its caption through Value and handles its click only on the
        ' client, through CancelEdit.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        reqalias.ErrorMessage = Glossary.GetText("required")
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        ' A blank editor selection is refused before any save is attempted.
        If lsteditors.SelectedValues.Trim = "" Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("erreditornotset") & "');", True)
            Return
        End If
        ' The save is also refused when IsInRoles returns False for the selected editor values.
        If Not PortalCore.Security.User.IsInRoles(lsteditors.SelectedValues, True, False) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("errusereditor") & "');", True)
            Return
        End If
        If HeaderId <> 0 Then
            UpdateItem()
        Else
            CreateItem()
        End If
    End Sub

    Private Sub CreateItem()
        Dim info As New ValueObjects.HeaderFooter
        With info
            .Editors = lsteditors.SelectedValues
            .Alias = txtalias.Text
            ' The owner comes from the portalid request value; an edit never changes it.
            .Owner = PortalId
        End With

        Dim duplicated As Boolean

        ' duplicated is read after the call to choose between the duplicate and the generic
        ' message.
        If Management.HeaderFooter.Create(info, duplicated) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
        Else
            If duplicated Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("errdupheader") & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("headerfooter").ToLower) & "');", True)
            End If

        End If
    End Sub

    Private Sub UpdateItem()
        ' The record is reloaded so that only Alias and Editors change; its other fields keep
        ' their stored values.
        Dim info As ValueObjects.HeaderFooter = Management.HeaderFooter.GetInfo(HeaderId)
        If info Is Nothing Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("headerfooter").ToLower) & "');", True)
            Return
        End If
        With info
            .Alias = txtalias.Text
            .Editors = lsteditors.SelectedValues
        End With

        Dim duplicated As Boolean

        If Management.HeaderFooter.Update(info, duplicated) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
        Else
            If duplicated Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & MngGlossary.GetText("errdupheader") & "');", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("headerfooter").ToLower) & "');", True)
            End If
        End If
    End Sub
End Class
