' Edit dialog for one location's name and integer time zone, used both to add and to update. On
' the first request the encrypted query-string id is decrypted into the view-state-backed LocID,
' whose setter fills the form, and the labels are localized. On the OK postback, LocID decides
' between update and add. After saving, a startup script calls CloseAndRebind in the browser.
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Objects
Imports DrataVia.Providers
Imports DrataVia.BaseProviders
Imports DrataVia.DataMapper.SQL

Public Class LocationEdit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Held in view state so the OK postback still knows which location the form belongs to.
    ''' </summary>
    Private Property LocID() As Integer
        Get
            ' 0 means a new location.
            If ViewState("LocID") Is Nothing Then Return 0
            Return ViewState("LocID")
        End Get
        Set(ByVal value As Integer)
            ' Setting the id also fills the form from the stored location.
            ViewState.Add("LocID", value)
            RestoreValues()
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, and checks access against the Locations list
        ' page's path rather than this page's.
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Locations.aspx")
        If Not IsPostBack Then
            ' The id arrives encrypted. Without it, LocID stays 0 and saving adds a new location.
            If Not String.IsNullOrEmpty(Request("id")) Then LocID = Encryption.DecNumber(Request("id"))
            ' Texts are set only on the first request and carried across postbacks by the
            ' controls' view state.
            TrataRegionalization()
        End If
        Page.Title = String.Format(Glossary.GetText("edition"), DrataVia.ValdaRex.Management.MngGlossary.GetText("location").ToLower)
    End Sub

    Private Sub RestoreValues()
        Dim MyLoc As Objects.Location
        MyLoc = LocationManager.GetLocation(LocID)
        If MyLoc IsNot Nothing Then
            ' A location with Id 0 is treated as not found, which leaves the fields empty.
            If MyLoc.Id <> 0 Then
                Me.txtname.Text = MyLoc.Name
                Me.txttimezone.Text = MyLoc.TimeZone
            End If
        End If
    End Sub
    Private Sub TrataRegionalization()
        Me.lblname.Text = Glossary.GetText("name")
        Me.lbltimezone.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("timezone")
        Me.btnok.Text = Glossary.GetText("ok")
        Me.btncancel.Value = Glossary.GetText("cancel")
        Me.valtimezone.ErrorMessage = Glossary.GetText("errnumber")
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.reqname.ErrorMessage = Glossary.GetText("required")
        Me.reqtimezone.ErrorMessage = Glossary.GetText("required")
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' Built fresh from the form rather than loaded from storage, so only Name, TimeZone and,
        ' on update, Id are filled in.
        Dim MyLoc As New Objects.Location
        MyLoc.Name = Me.txtname.Text
        ' CType throws if the text isn't an integer.
        MyLoc.TimeZone = CType(Me.txttimezone.Text, Integer)
        If LocID <> 0 Then
            MyLoc.Id = LocID
            LocationManager.UpdateLocation(MyLoc)
        Else
            LocationManager.AddLocation(MyLoc)
        End If
        ' Registered after either an add or an update, so the browser calls CloseAndRebind once
        ' the response loads.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
    End Sub
End Class
