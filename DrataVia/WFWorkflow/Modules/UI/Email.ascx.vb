' Code-behind for the editor of an e-mail activity in a workflow process. On the first request it
' passes the process, deadline and step ids to the EmailInfo control, fills the labels, builds the
' attachment checklist from the process's activities and lists HTML templates from disk. It then
' loads any saved e-mail and locks fields when a deadline is set. Attachments and templates must
' be filled before RecuperaItem, because saved choices are matched against those items by value.
' On OK it checks the sender, saves the activity name and template, then creates or updates the
' e-mail record from EmailInfo and the checked attachments.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.WFWorkflow.UI

Namespace WFWorkflow.Modules.UI
	Partial Public Class Email
		Inherits Services.UI.ComponentEditorFactory
		Public Overrides ReadOnly Property ModuloGuid() As String
			Get
				Return "5DA76359-A239-467B-8B94-EDBF05A542B5"
			End Get
		End Property
		Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
			' Setup runs only on the first request, so postbacks keep the user's edits instead of
			' reloading stored values.
			If Not Me.IsPostBack Then
				EmailInfo.ProcessoId = ProcessId
				EmailInfo.PrazoId = PrazoId

				EmailInfo.EtapaId = EtapaId
				EmailInfo.Inicializa()

				TrataRegionalization()
				MontaAnexos()
				MontaTemplates()
				RecuperaItem()
				TrataPrazos()
			End If

			' The title is set on every request, postbacks included.
			Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("email").ToLower)
		End Sub
		Private Sub TrataRegionalization()
			lbladdattachment.Text = MngGlossary.GetText("addattachment")
			chkconteudo.Text = MngGlossary.GetText("allowcontentedit")
			chkdestinatarios.Text = MngGlossary.GetText("allowappend")


			lblnome.Text = Glossary.GetText("name")


			btnok.Text = Glossary.GetText("ok")
			btncancel.Value = Glossary.GetText("cancel")
			' btncancel is set through Value and a client onclick, so cancelling runs the
			' CancelEdit() script in the browser rather than a server event.
			btncancel.Attributes.Add("onclick", "CancelEdit();")

			obrnome.ErrorMessage = Glossary.GetText("required")


			lblsender.Text = MngGlossary.GetText("sender")

			lblUseTemplate.Text = "Modelo"

		End Sub
		Private Sub TrataPrazos()
			' A deadline id of 1 or more makes the name read-only and hides both permission
			' checkboxes; PrazoId 0 leaves everything editable.
			If PrazoId >= 1 Then
				txtnome.Enabled = False
				chkconteudo.Visible = False
				chkdestinatarios.Visible = False
			End If
		End Sub
		''' <summary>
		''' Each activity with a file attachment adds checklist items. An annex with its own alias
		''' adds one item per annex. Otherwise the activity adds one item for itself and the inner
		''' loop stops. That item shows the activity name and uses the activity alias, or its Id, as
		''' value. Example: activity 7 with three unaliased annexes and no alias yields a single
		''' item valued "7". Values already in activitiesAndFiles are skipped, so each alias appears
		''' once.
		''' </summary>
		Private Sub MontaAnexos()
			Dim lstActivities As IEnumerable(Of Atividade), activitiesAndFiles As New List(Of String)
			Dim cFileAlias As String, cFileName As String

			' Retrieve the activities
			lstActivities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, "", "", Nothing)

			If Not lstActivities Is Nothing AndAlso lstActivities.Any Then

				lstActivities = lstActivities.Where(Function(a) HasFileAttachment(a)).Select(Function(a) a)

				If lstActivities.Any Then
					For Each activityInfo As Atividade In lstActivities
						Dim blnHasInternalFiles As Boolean = False
						For Each activityAnnexInfo As AtividadeAnexo In activityInfo.Anexos

							If Not String.IsNullOrWhiteSpace(activityAnnexInfo.AliasAnexo) Then
								cFileName = activityAnnexInfo.Nome.Trim
								cFileAlias = activityAnnexInfo.AliasAnexo.Trim()
							ElseIf Not String.IsNullOrWhiteSpace(activityInfo.AliasAnexo) Then
								cFileName = activityInfo.Nome.Trim
								cFileAlias = activityInfo.AliasAnexo.Trim()
								blnHasInternalFiles = True
							Else
								cFileName = activityInfo.Nome
								cFileAlias = CStr(activityInfo.Id)
								blnHasInternalFiles = True
							End If

							If Not activitiesAndFiles.Contains(cFileAlias) Then
								chkattachment.Items.Add(New ListItem(cFileName, cFileAlias))
								activitiesAndFiles.Add(cFileAlias)
							End If

							If blnHasInternalFiles Then Exit For
						Next

					Next


				End If
				' Shown only when at least one item was added; with no activities at all, the
				' panel's visibility is left as it was.
				pnlAttachment.Visible = chkattachment.Items.Count > 0

			End If

		End Sub
		''' <summary>
		''' The first entry has an empty value, meaning no template. Each .htm or .html file is
		''' shown without its extension and keeps the full file name as value, e.g. "Aviso.html"
		''' appears as "Aviso". The panel becomes visible only when a file is found.
		''' </summary>
		Private Sub MontaTemplates()
			pnlTemplates.Visible = False

			ddlTemplates.Items.Clear()
			ddlTemplates.Items.Add(New ListItem("Não utilizar modelo", String.Empty))

			Dim dvFiles As DataView = Library.Folders.List(System.IO.Path.Combine(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical, "WFResources\Templates\Process\Emails\"), "*.htm;*.html")

			If dvFiles.Count > 0 Then
				' The loop walks the underlying table's rows, so any sort or filter on the view
				' does not affect the order.
				For Each oRow As DataRow In dvFiles.Table.Rows
					If Not IsDBNull(oRow("FILENAME")) Then
						Dim cTemplate As String = CType(oRow("FILENAME"), String)

						ddlTemplates.Items.Add(New ListItem(cTemplate.Substring(0, cTemplate.LastIndexOf(".")), cTemplate))
					End If
				Next

				pnlTemplates.Visible = True
			End If

		End Sub
		''' <summary>
		''' 0 means the forms module has not been looked up yet.
		''' </summary>
		Dim _FormsModuleId As Integer = 0
		Private ReadOnly Property FormsModuleId() As Integer
			Get
				If _FormsModuleId = 0 Then
					Dim oModulo As DrataVia.WFWorkflow.Objects.Modulo
					oModulo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769")
					If oModulo Is Nothing Then
						' -999 is returned without caching, so a missing module is looked up again
						' on every access.
						Return -999
					End If
					_FormsModuleId = oModulo.Id
				End If
				Return _FormsModuleId
			End Get
		End Property
		''' <summary>
		''' True when the ShowFormsAsEmailAttachments setting is on (default off) and the activity
		''' belongs to the forms module. Otherwise true when any annex is of file type or has the
		''' format "&lt;FILE/&gt;", compared in upper case.
		''' </summary>
		Private Function HasFileAttachment(ByVal activityInfo As Atividade) As Boolean
			' Checa se o módulo deve exibir formulários nos anexos
			If Library.Settings.GetSetting(Of Boolean)("Lorvavex.ShowFormsAsEmailAttachments", False) AndAlso activityInfo.ModuloId = FormsModuleId Then
				Return True
			End If
			If Not activityInfo.Anexos Is Nothing AndAlso activityInfo.Anexos.Any Then

				Return activityInfo.Anexos.Where(Function(a) a.TipoAnexo = Constantes.TipoAnexo.File OrElse (Not a.FormatoAnexo Is Nothing AndAlso a.FormatoAnexo.ToUpper.Equals("<FILE/>"))).Select(Function(a) a).Any

			Else
				Return False
			End If


		End Function
		''' <summary>
		''' Copies the saved e-mail into a new Objects.Email, always with PrazoId 0, and hands it to
		''' EmailInfo. It then re-checks saved attachment values and the saved template. Saved
		''' values with no matching item are ignored.
		''' </summary>
		Private Sub RecuperaItem()
			Dim oAtividade As Atividade, oEmail As DrataVia.WFWorkflow.Modules.Objects.Email, oEmailObj As DrataVia.WFWorkflow.Objects.Email

			oAtividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
			If oAtividade Is Nothing OrElse oAtividade.Id < 1 Then
				CancelWindow()
			End If
			txtnome.Text = oAtividade.Nome


			oEmail = DrataVia.WFWorkflow.Modules.Domain.Email.GetInfo(ItemId)
			If Not oEmail Is Nothing AndAlso oEmail.AtividadeId >= 1 Then
				txtsender.Text = oEmail.Sender
				oEmailObj = New DrataVia.WFWorkflow.Objects.Email()

				oEmailObj.Destinatarios = oEmail.Destinatarios
				oEmailObj.DestinatariosCopia = oEmail.DestinatariosCopia
				oEmailObj.DestinatariosCopiaOculta = oEmail.DestinatariosCopiaOculta
				oEmailObj.PrazoId = 0
				oEmailObj.PlainText = oEmail.PlainText
				oEmailObj.Texto = oEmail.Texto
				oEmailObj.Titulo = oEmail.Titulo

				EmailInfo.LoadEmail(oEmailObj)

				' Any error while deserializing attachments or restoring the template is
				' swallowed. That also skips the template restore, but the two permission
				' checkboxes below are still set.
				Try
					Dim lstAnexos As List(Of String)

					lstAnexos = CType(Library.Objects.GetObjectFromString(GetType(List(Of String)), SettingsSerializeAs.Binary, oEmail.Anexos), List(Of String))

					If Not lstAnexos Is Nothing AndAlso lstAnexos.Any Then
						For iItem As Integer = 0 To lstAnexos.Count - 1
							If chkattachment.Items.FindByValue(lstAnexos(iItem)) IsNot Nothing Then chkattachment.Items.FindByValue(lstAnexos(iItem)).Selected = True
						Next
					End If


					If pnlTemplates.Visible Then
						Dim cField As String = oAtividade.LeConfiguracao(Of String)("EmailTemplate", "")
						' With no match nothing is selected, and the drop-down then shows its
						' first entry, "no template".
						ddlTemplates.ClearSelection()
						If ddlTemplates.Items.FindByValue(cField) IsNot Nothing Then
							ddlTemplates.Items.FindByValue(cField).Selected = True
						End If
					End If
				Catch ex As Exception

				End Try
				chkconteudo.Checked = oEmail.EditarConteudo
				chkdestinatarios.Checked = oEmail.EditarDestinatarios
			End If

		End Sub
		Public Function IsValidemail(ByVal email As String) As Boolean
			If String.IsNullOrWhiteSpace(email) Then Return True
			If email.Contains("%%") Then Return True
			Return Regex.IsMatch(email, "^[_a-z0-9-]+(\.[_a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,})$", RegexOptions.IgnoreCase)
		End Function
		Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
			Dim blnNew As Boolean

			' Checa se o sender é um e-mail válido
			If Not IsValidemail(txtsender.Text) Then
				Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" +
													  String.Format(MngGlossary.GetText("invalidemail") + """" + MngGlossary.GetText("sender")) + """');", True)

				' Stops before anything is saved.
				Exit Sub
			End If


			Dim oAtividade As Atividade

			oAtividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
			If oAtividade Is Nothing OrElse oAtividade.Id < 1 Then
				CancelWindow()
			End If
			oAtividade.Nome = txtnome.Text

			If pnlTemplates.Visible Then
				' Choosing "no template" stores an empty string.
				oAtividade.GravaConfiguracao("EmailTemplate", ddlTemplates.SelectedValue)
			End If


			Try
				' If this update fails, the e-mail record is left untouched. If it succeeds but
				' the e-mail save below fails, the new name and template stay saved.
				DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(oAtividade)

			Catch ex As Exception
				Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("email")) + "');", True)

				Exit Sub
			End Try

			blnNew = False

			Dim oEmail As DrataVia.WFWorkflow.Modules.Objects.Email = DrataVia.WFWorkflow.Modules.Domain.Email.GetInfo(ItemId)

			' A new record is created when none exists or its AtividadeId is below 1.
			If oEmail Is Nothing OrElse oEmail.AtividadeId < 1 Then
				oEmail = New DrataVia.WFWorkflow.Modules.Objects.Email()
				blnNew = True
			End If
			Dim oEmailInfo As DrataVia.WFWorkflow.Objects.Email

			oEmailInfo = EmailInfo.GetEmailObject(chkdestinatarios.Checked)
			' If EmailInfo returns Nothing, nothing more is saved and no message is shown.
			If Not oEmailInfo Is Nothing Then
				oEmail.Sender = txtsender.Text
				oEmail.AtividadeId = ItemId
				oEmail.PlainText = oEmailInfo.PlainText
				oEmail.Destinatarios = oEmailInfo.Destinatarios
				oEmail.DestinatariosCopia = oEmailInfo.DestinatariosCopia
				oEmail.DestinatariosCopiaOculta = oEmailInfo.DestinatariosCopiaOculta

				oEmail.EditarConteudo = chkconteudo.Checked
				oEmail.EditarDestinatarios = chkdestinatarios.Checked

				' Stored text has "&amp;" turned back into "&".
				oEmail.Texto = Regex.Replace(oEmailInfo.Texto, "&amp;", "&")
				oEmail.Titulo = oEmailInfo.Titulo
				Dim lstAnexos As New List(Of String)
				For iItem As Integer = 0 To chkattachment.Items.Count - 1
					If chkattachment.Items(iItem).Selected Then
						lstAnexos.Add(chkattachment.Items(iItem).Value)
					End If
				Next
				' With no checked items an empty string is stored instead of a serialized empty
				' list.
				If lstAnexos.Count > 0 Then
					oEmail.Anexos = Library.Objects.ConvertObjectToString(lstAnexos, SettingsSerializeAs.Binary)
				Else
					oEmail.Anexos = ""
				End If


				If blnNew Then
					' A result of 0 or less falls through to the error alert below.
					If DrataVia.WFWorkflow.Modules.Domain.Email.Create(oEmail) > 0 Then
						CloseAndRefresh()
						Exit Sub
					End If
				Else
					Try
						DrataVia.WFWorkflow.Modules.Domain.Email.Update(oEmail)

						CloseAndRefresh()

						Exit Sub
					Catch ex As Exception
						' Update errors are logged and then reported by the same alert.
						Monitoring.Events.Raise(EventTypes.Error, "Email.btnOk_Click()", ex.ToString, EventCodes.General)
					End Try
				End If
				Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("email")) + "');", True)

			End If


		End Sub

	End Class
End Namespace
