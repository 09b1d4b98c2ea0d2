' Edits a workflow node's title and the process stages linked to it. On first load, the title box
' and a multi-select of the process's stages are filled, with the current links preselected.
' Saving updates the title and marks the node configured. It then replaces every stage link with
' the selection and runs the client CancelEdit script.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Modules.Domain


Namespace WFWorkflow.Modules.UI
Public Class Condensador
Inherits WFWorkflow.Services.UI.ComponentEditorFactory


#Region " Properties "


#End Region

Public Overrides ReadOnly Property ModuloGuid As String
    Get
        Return "EC6B2D08-54BC-40D2-B0F8-97151EF8B3CE"
    End Get
End Property

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Controls are filled only on the first request, so the user's edits survive postbacks,
		' including the one raised by btnok.
		If Not Page.IsPostBack Then

			Me.TrataRegionalization()
			Me.LoadItem()

		End If
	End Sub

	Private Sub TrataRegionalization()
		Me.lblEtapas.Text = MngGlossary.GetText("etapaslist")
        Me.lblnome.Text = DrataVia.Globalization.Glossary.GetText("name")

        Me.btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")
        Me.btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel")
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")

        Me.obrnome.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required")
	End Sub
    Private Sub LoadItem()

		Dim no As DrataVia.WFWorkflow.Objects.Node = DrataVia.WFWorkflow.Services.Processo.Configuration.Node.GetInfo(MyBase.ItemId)

		Me.txtnome.Text = no.Title
		
		Dim lts = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.List(no.ProcessId)
		' Option values are stage Ids as strings, so Id 7 becomes "7". This is why EtapaId is
		' converted with CStr below: the preselection must match these values.
		Me.selEtapas.ListItems = lts.Select(Function(et) New Web.UI.WebControls.ListItem(et.Nome, et.Id.ToString))

		Dim ltc = WFWorkflow.Services.Processo.Configuration.Condensador.ListEtapas(MyBase.ItemId)
		Me.selEtapas.SelectedValues = ltc.Select(Function(et) CStr(et.EtapaId))

	End Sub
	Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
		Dim node = DrataVia.WFWorkflow.Services.Processo.Configuration.Node.GetInfo(MyBase.ItemId)

		node.Title = Me.txtnome.Text
		node.IsConfigured = True
        Services.Processo.Configuration.Node.Update(node)


        Dim col As New List(Of EtapaCondensador)
        ' Existing links are deleted first so the saved set equals the selection. If nothing is
        ' selected, the node ends with no links.
        col = WFWorkflow.Services.Processo.Configuration.Condensador.ListEtapas(MyBase.ItemId).ToList

        If Not col Is Nothing AndAlso col.Count > 0 Then
            For Each etc In col
                WFWorkflow.Services.Processo.Configuration.Condensador.DeleteEtapa(etc.Id)
            Next
        End If

        col = New List(Of EtapaCondensador)
        ' A single EtapaCondensador is reused, and each pass sets its Etapa before calling
        ' CreateEtapa.
        Dim ec As New EtapaCondensador
        ec.Condensador = New Node
        ec.Condensador = node
        If Me.selEtapas.SelectedValues.Count > 0 Then
			For Each ets In Me.selEtapas.SelectedValues
				ec.Etapa = New EtapaProcesso
                ' CInt turns the option value back into the stage Id.
                ec.Etapa = WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(CInt(ets))

                WFWorkflow.Services.Processo.Configuration.Condensador.CreateEtapa(ec)
            Next
		End If


		' CancelEdit runs as a startup script once the response loads in the browser.
		Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CancelEdit();", True)
	End Sub
End Class
End Namespace
