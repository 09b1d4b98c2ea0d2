' Edits or creates a priority with a name and a numeric value. The record id comes from the
' encrypted "id" query value on first load and is kept in ViewState for later postbacks. On OK the
' page creates or updates the record, then asks the client to close and rebind.
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Configuration
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Services

Partial Public Class PrioridadeEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns 0 when no id was given, and 0 then means a new priority.
    ''' </summary>
    Private Property PrioridadeId() As Integer
        Get
            If ViewState("PrioridadeId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("PrioridadeId"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PrioridadeId", value)
        End Set
    End Property

    Private Sub RestoreValues()
        Dim obj = Configuration.Prioridade.GetInfo(PrioridadeId)
        If obj IsNot Nothing Then
            With obj
                txtNome.Text = .Titulo
                txtValor.Text = .Valor.ToString
            End With
        End If
    End Sub

    Private Sub TrataRegionalization()

        lblNome.Text = Glossary.GetText("name")
        obrnome.Text = Glossary.GetText("required")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")

        lblValor.Text = MngGlossary.GetText("wfvalue")
        reqValor.Text = Glossary.GetText("required")
        vlValor.Text = MngGlossary.GetText("errnumeric")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Prioridades.aspx")
        If Not IsPostBack Then
            ' Read only on the first request. Later postbacks rely on the ViewState copy.
            If Not String.IsNullOrEmpty(Request.Item("id")) Then PrioridadeId = Library.Encryption.DecNumber(Request.Item("id"))
            TrataRegionalization()
            RestoreValues()
        End If
        Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("priority"))

    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            'Finalizar
            Dim obj = Configuration.Prioridade.GetInfo(PrioridadeId)
            ' A missing record or Id 0 leads to a fresh object, so it is saved through Create
            ' instead of Update.
            If obj Is Nothing OrElse obj.Id = 0 Then
                obj = New Objects.Prioridade
            End If
            obj.Titulo = txtNome.Text
            ' CInt throws on non-numeric text, and the catch below turns that into the localized
            ' update-error alert.
            obj.Valor = CInt(txtValor.Text)
            ' ProcessoId is set to 1 on both create and update.
            obj.ProcessoId = 1


            If obj.Id = 0 Then
                Configuration.Prioridade.Create(obj)
            Else
                Configuration.Prioridade.Update(obj)
            End If
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", String.Format("alert('{0}');", String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("priority").ToLower)), True)
        End Try
    End Sub
End Class
