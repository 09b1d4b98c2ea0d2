' Lets an administrator create a form or edit an existing one's title, alias, workflow flag and
' execution settings (save text, validation value and message, partial save). Page_Load checks
' admin access on every request but fills localized texts and stored values only on the first one.
' btnok_Click validates the inputs, then either creates a form through AddNewForm, which raises
' Saved with the new id, or applies changes through UpdateValues and refreshes MainEditor. Every
' failure goes through ShowError, and btnok_Click reads lblError.Visible afterwards to decide
' whether to show the configuration panel again.
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Management.Custom

Partial Public Class FormSettings
	Inherits EditorChildControl

#Region "Events and EventArgs"

	''' <summary>
	''' Filled only by AddNewForm after FormManagement.Save, so FormId is whatever Id that call left
	''' on the new object.
	''' </summary>
	Public Class FormSettingsSavedArgs
		Inherits EventArgs

		Public Property FormId As Integer
	End Class

	''' <summary>
	''' Raised only when a new form is created, never when an existing form is updated.
	''' </summary>
	Public Event Saved As EventHandler(Of FormSettingsSavedArgs)

#End Region

#Region "Events"

	Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
		DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/LorvavexForms/Formularios.aspx")
		' Values load only on the first request, so on postbacks the fields keep what the user
		' typed.
		If (Not IsPostBack) Then
			TrataRegionalization()
			RestoreValues()
		End If

		' Hidden on each request; ShowError makes it visible again if this request fails.
		lblError.Visible = False
	End Sub

	Private Sub TrataRegionalization()
		Page.Title = MngGlossary.GetText("T92")

		'TEXTOS DO FORMULÁRIO
		litTitle.Text = MngGlossary.GetText("T92")
		lbltitulo.Text = MngGlossary.GetText("T54")
		lblapelido.Text = MngGlossary.GetText("T18")
		obrtitulo.ErrorMessage = Glossary.GetText("errtitle")
		obrapelido.ErrorMessage = Glossary.GetText("erralias")

		btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")

		lblOkButton.Text = MngGlossary.GetText("savetext")
		lblValidationValue.Text = MngGlossary.GetText("validationds")
		lblValidationMessage.Text = MngGlossary.GetText("errdsvalidation")
		chkAllowPartialSave.Text = MngGlossary.GetText("allowpartial")
		lblPartialButton.Text = MngGlossary.GetText("partialtext")

		vlapelido.ErrorMessage = MngGlossary.GetText("errformat")

		chkWorkflow.Text = MngGlossary.GetText("addprocessrel")

		' On leaving the title box, the client script SuggestAlias fills the alias box, given its
		' client id and the tables prefix.
		txttitulo.Attributes.Add("onBlur", String.Format("SuggestAlias(this,'{0}','{1}');", txtapelido.ClientID, Constantes.TablesPrefix))
	End Sub

	Private Sub RestoreValues()
		phFormsConfigs.Visible = False

		' The configuration section stays hidden for a new form (FormId 0 or no stored
		' configuration).
		If (FormId <> 0 AndAlso FormConfigInfo IsNot Nothing) Then
			txttitulo.Text = FormConfigInfo.Titulo
			txtapelido.Text = FormConfigInfo.Apelido
			' The alias can be edited only while there is no publication date, and UpdateValues
			' checks Enabled, so a locked alias is never rewritten.
			txtapelido.Enabled = (Not FormConfigInfo.DataPublicacao.HasValue)
			chkWorkflow.Checked = FormConfigInfo.IsWorkflowForm
			phFormsConfigs.Visible = True

			Dim execConfig = ConfigurationManager.GetExecConfiguration(FormConfigInfo)

			If execConfig IsNot Nothing Then
				chkAllowPartialSave.Checked = execConfig.AllowPartialSave
				txtPartialText.Text = execConfig.PartialSaveText
				txtOKText.Text = execConfig.SaveText
				ctxValidationValue.Value = execConfig.ValidationValue
				ctxValidationMessage.Value = execConfig.ValidationMessage
			End If
		End If
	End Sub

	Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
		Try
			' The alias is checked before the title, so if both are empty only the alias error
			' shows.
			If (String.IsNullOrWhiteSpace(txtapelido.Text)) Then
				ShowError("@erralias")
			ElseIf (String.IsNullOrWhiteSpace(txttitulo.Text)) Then
				ShowError("@errtitle")
			ElseIf (FormConfigInfo Is Nothing) Then
				AddNewForm()
			Else
				If (UpdateValues()) Then
					MainEditor.RefreshPage()
				End If

				' UpdateValues may have called ShowError (for example, alias in use), in which
				' case the configuration panel is shown again.
				If (lblError.Visible) Then
					MainEditor.ShowFormConfig()
				End If
			End If
		Catch ex As Exception
			DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Form Settings", ex.ToString, DrataVia.Monitoring.EventCodes.GeneralError_UserActivity)
			ShowError(String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem"), MngGlossary.GetText("T92").ToLower))
		End Try
	End Sub

	Private Function CheckNewAlias() As Boolean
		Dim sNewAlias As String = txtapelido.Text.Trim()

		' Checks the trimmed alias.
		If FormItems.ExisteApelido(sNewAlias) Then
			ShowError(String.Format(MngGlossary.GetText("erraliasinuse"), sNewAlias))
			Return False
		End If

		Return True
	End Function

	Private Sub AddNewForm()
		' A new form needs an area, and 0 means none was chosen.
		If (AreaId = 0) Then
			ShowError("@errarea")
		ElseIf (CheckNewAlias()) Then
			Dim oFormulario As Formulario = New Formulario With {.Apelido = txtapelido.Text.Trim, .Titulo = txttitulo.Text.Trim, .IsWorkflowForm = chkWorkflow.Checked, .AreaId = AreaId, .PortalId = PortalId}
			FormManagement.Save(oFormulario)

			RaiseEvent Saved(Me, New FormSettingsSavedArgs With {.FormId = oFormulario.Id})
		End If
	End Sub

	Private Function UpdateValues() As Boolean
		Dim bChanged As Boolean = False

		' The title comparison is case-sensitive but the alias comparison below ignores case, so
		' changing only the letter case of an alias is not saved.
		If (Not String.IsNullOrWhiteSpace(txttitulo.Text) AndAlso (Not FormConfigInfo.Titulo.Equals(txttitulo.Text.Trim))) Then
			FormConfigInfo.Titulo = txttitulo.Text.Trim
			bChanged = True
		End If

		If txtapelido.Enabled AndAlso (Not String.IsNullOrWhiteSpace(txtapelido.Text) AndAlso (Not FormConfigInfo.Apelido.Equals(txtapelido.Text.Trim, StringComparison.InvariantCultureIgnoreCase))) Then
			If Not CheckNewAlias() Then
				Return False
			End If

			FormConfigInfo.Apelido = txtapelido.Text.Trim
			bChanged = True
		End If

		Dim bReAssembly As Boolean = False

		' Turning workflow off removes the workflow id entry from the field configuration and
		' reserializes the rest. Turning it on changes only the flag.
		If (FormConfigInfo.IsWorkflowForm And Not chkWorkflow.Checked) Then
			Dim controlsConfig = ConfigurationManager.GetFieldsConfiguration(FormConfigInfo)

			If (controlsConfig IsNot Nothing AndAlso controlsConfig.Any()) Then
				Dim lstControlsConfig = controlsConfig.ToList
				Dim idConfig = lstControlsConfig.GetWorkflowIdConfig

				If idConfig IsNot Nothing Then
					lstControlsConfig.Remove(idConfig)
					FormConfigInfo.Configuration = ConfigurationManager.SerializeControlsConfig(lstControlsConfig)
					bReAssembly = True
				End If
			End If
		End If

		FormConfigInfo.IsWorkflowForm = chkWorkflow.Checked

		Dim newConfig As New FormExecConfig With {
				.SaveText = txtOKText.Text,
				.ValidationMessage = ctxValidationMessage.Value,
				.ValidationValue = ctxValidationValue.Value,
				.AllowPartialSave = chkAllowPartialSave.Checked,
				.PartialSaveText = txtPartialText.Text
			}

		Dim currentConfig = ConfigurationManager.GetExecConfiguration(FormConfigInfo)

		' Execution settings are rewritten when none are stored yet or when Equals reports a
		' difference.
		If (currentConfig Is Nothing OrElse (Not currentConfig.Equals(newConfig))) Then
			FormConfigInfo.ExecConfig = ConfigurationManager.SerializeExecConfiguration(newConfig)
			bChanged = True
		End If

		If (bChanged) Then
			FormConfigManager.Save(FormConfigInfo)
			bReAssembly = True
		End If

		' True when something was saved or when the workflow entry was removed, and only then does
		' the caller refresh the page.
		Return bReAssembly
	End Function

#End Region

	Private Sub ShowError(message As String)
		' A leading "@" marks a glossary key, so "@errarea" shows the MngGlossary text for
		' "errarea". Any other message is shown as given.
		If message.StartsWith("@") Then
			lblError.Text = MngGlossary.GetText(message.Substring(1))
		Else
			lblError.Text = message
		End If

		lblError.Visible = True

		' MainEditor can be Nothing, so the panel is shown only when an editor is present.
		If (MainEditor IsNot Nothing) Then MainEditor.ShowFormConfig()
	End Sub

End Class
