' Serves as the pop-up page for choosing favourite processes. It lists every process available to
' the user with a checkbox, pre-checking the ids already stored in the WFWFavoritos profile
' property. On save it replaces that list with the checked ids, clears the user's cached
' favourites and closes the window, whose close handler makes the user control refresh.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Partial Class ProcessosFavoritos1
    Inherits System.Web.UI.Page

#Region "Properties"

    Sub New()

    End Sub
    ''' <summary>
    ''' Holds the numeric favourite ids read from the profile in LoadDetailed; ItemDataBound
    ''' consults them to set the checkboxes. It is filled only on first load.
    ''' </summary>
    Dim _Favoritos As New List(Of Integer)

#End Region

#Region "Page Events"

    ''' <summary>
    ''' Texts are set on every request, but the list is bound only on first load, so a save postback
    ''' reads the checkbox states the user chose.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Settings.CurrentUser Is Nothing AndAlso Not Settings.CurrentUser.Id = 0 Then
            TrataRegionalization()
            If Not IsPostBack Then
                LoadDetailed()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Favourites must be collected into _Favoritos before DataBind, because ItemDataBound reads
    ''' them. Non-numeric entries are skipped. When the user has no processes, the save button is
    ''' disabled.
    ''' </summary>
    Private Sub LoadDetailed()
        Dim Processos = WFWorkflow.Services.Processo.ListProcessosUser(Settings.CurrentUser.Id)
        If Processos Is Nothing OrElse Processos.Count = 0 Then
            btnsalvar.Enabled = False
            Exit Sub
        End If
        rptFavoritos.DataSource = Processos
        Dim Favoritos As ArrayList = DefineProfile()
        For i As Integer = 0 To Favoritos.Count - 1
            If IsNumeric(Favoritos.Item(i)) Then _Favoritos.Add(CInt(Favoritos.Item(i)))
        Next
        rptFavoritos.DataBind()
    End Sub
    Private Sub TrataRegionalization()
        Me.Page.Title = WFWorkflow.Services.MngGlossary.GetText("conffav")
        lbltitle.Text = WFWorkflow.Services.MngGlossary.GetText("wfprfav")
        btnsalvar.Text = WFWorkflow.Services.MngGlossary.GetText("save")
        btncancel.Value = Glossary.GetText("cancel", Nothing)
    End Sub
#End Region

#Region "Save Preferences"

    ''' <summary>
    ''' Clears the profile list and refills it with the hdfID value of each checked row, so
    ''' unchecked processes drop out. The cache key matches the one the user control reads, so the
    ''' user control rebuilds its list on the next load.
    ''' </summary>
    Private Sub btnsalvar_Click(sender As Object, e As EventArgs) Handles btnsalvar.Click
        If Settings.CurrentUser Is Nothing Then Exit Sub
        Dim Favoritos As ArrayList = DefineProfile
        If Favoritos.Count > 0 Then Favoritos.Clear()
        For Each item As System.Web.UI.WebControls.RepeaterItem In rptFavoritos.Items
            If item.FindControl("chkFavorito") IsNot Nothing Then
                If CType(item.FindControl("chkFavorito"), System.Web.UI.WebControls.CheckBox).Checked Then
                    Favoritos.Add(CType(item.FindControl("hdfID"), System.Web.UI.WebControls.HiddenField).Value)
                End If
            End If
        Next
        Library.CacheManagement.RemoveFromCache("WFFAV_" & Settings.CurrentUser.Id)
        SalvaProfile(Favoritos)
    End Sub
    ''' <summary>
    ''' A non-blank message is shown as an alert before CloseWindow runs on the client.
    ''' </summary>
    Private Sub CloseWindow(Optional Mensagem As String = "")
        If Mensagem.Trim <> "" Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Close", "alert('" & Mensagem & "');CloseWindow();", True)
        Else
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Close", "CloseWindow();", True)
        End If
    End Sub
    Public Function DefineProfile() As ArrayList
        Dim MyProfile As System.Web.Profile.ProfileBase
        If Library.Settings.IsWindowsAuthentication Then
            MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.WinLogon, True)
        Else
            MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.Login, True)
        End If
        Return CType(MyProfile.GetPropertyValue("WFWFavoritos"), ArrayList)
    End Function
    ''' <summary>
    ''' The profile is opened under the same login rule as DefineProfile. A failing save does not
    ''' raise: the window closes with a glossary error message instead.
    ''' </summary>
    Private Sub SalvaProfile(ByVal WFWFavoritos As ArrayList)
        Try
            Dim MyProfile As System.Web.Profile.ProfileBase
            If Library.Settings.IsWindowsAuthentication Then
                MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.WinLogon, True)
            Else
                MyProfile = System.Web.Profile.ProfileBase.Create(Settings.CurrentUser.Login, True)
            End If
            MyProfile.SetPropertyValue("WFWFavoritos", WFWFavoritos)
            MyProfile.Save()
            CloseWindow()
        Catch ex As Exception
            CloseWindow(Globalization.Glossary.GetText("msgerrupdate", Nothing))
        End Try
    End Sub

#End Region

    Private Sub rptFavoritos_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFavoritos.ItemDataBound
        If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Exit Sub
        Dim oProcesso As Processo = DirectCast(e.Item.DataItem, Processo)
        CType(e.Item.FindControl("lblText"), System.Web.UI.WebControls.Label).Text = oProcesso.Nome
        ' This id is the value the save handler collects for checked rows.
        CType(e.Item.FindControl("hdfID"), System.Web.UI.WebControls.HiddenField).Value = oProcesso.Id
        Dim chk As System.Web.UI.WebControls.CheckBox = CType(e.Item.FindControl("chkFavorito"), System.Web.UI.WebControls.CheckBox)
        If _Favoritos.Contains(oProcesso.Id) Then
            chk.Checked = True
        Else
            chk.Checked = False
        End If
    End Sub
End Class
