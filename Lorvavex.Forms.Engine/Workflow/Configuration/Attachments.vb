Imports System.Reflection
Imports System.Web, System.IO
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.AccessManagement.AdvancedManagement
Imports Lorvavex.Forms.Engine.Workflow.Activities.Configuration
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Management.Ferramentas
Imports Lorvavex.Forms.Structs
Imports System.Xml
Imports Lorvavex.Forms.Toolbox

Namespace Workflow.Configuration

	Public Module Attachments

		''' <summary>
		''' Saves both the form related record data and all attached files into the item workflow anexo collection.
		''' </summary>
		''' <param name="config">Workflow form fill configuration structure.</param>
		''' <param name="formVersion">Version number of the form being used to fill data.</param>
		''' <param name="formData">Object containing the saved record data.</param>
		''' <param name="isPartial">True to indicate that the form was not completely filled and should only save main data.</param>
		Public Sub SaveAttachments(config As FormWorkflowConfig, formVersion As Integer, formData As IFormsDataObject,
																   isPartial As Boolean, itemWorkflowId As Integer, subProcessId As Integer,
																   processId As Integer, stepId As Integer)
			' Get current Item information
			Dim itInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemWorkflowId, New List(Of String)())

			' Create main attachment file with base form contents
			Dim refAttId = SaveMainAttachment(config.FormAlias, formData, GetBaseAttInfo(config.ActivityId,
																						 LorvavexFormFill.GetAttAlias(config),
																						 config.AttachmentAccess,
																						 itInfo, subProcessId, processId, stepId))

			' Create child form attachments (if any child field is present)
			If Not isPartial Then
				SaveSubFormAttachments(config.FormAlias, formData, GetBaseAttInfo(config.ActivityId, LorvavexFormFill.GetAttAlias(config),
																				  config.AttachmentAccess, itInfo, subProcessId,
																				  processId, stepId))


				' Create an attachment with all form related contents (HTML)
				SaveFormFileAttachment(config.FormAlias, LorvavexFormFill.GetAttAlias(config), config.SavePDFFile, config.ShowDivs, formVersion, formData, itInfo,
															 refAttId, GetBaseAttInfo(config.ActivityId, LorvavexFormFill.GetAttAlias(config),
																					config.AttachmentAccess, itInfo, subProcessId, processId, stepId))

				' Create an attachment for each file uploaded through a file field
				SaveFileAttachments(config.FormAlias, config.ActivityId, LorvavexFormFill.GetAttAlias(config),
															 config.AttachmentAccess, formData, itInfo, subProcessId, processId, stepId)

			End If

		End Sub

		''' <summary>
		''' Fill out basic information for the attachment where the main form data will be saved
		''' </summary>
		Friend Function GetBaseAttInfo(activityId As Integer, attAlias As String, attAccess As String, itInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow,
																	 subProcessId As Integer, processId As Integer, stepId As Integer) As AnexoItem

			Dim attTitle = $"Formulário {attAlias}"
			Dim attFolder = "Integration"

			If activityId <> 0 Then

				Dim activity = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(activityId)
				If activity IsNot Nothing Then
					attTitle = activity.Nome
					Dim moduleId = activity.ModuloId
					Dim module_ = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(moduleId.ToString())
					If module_ IsNot Nothing Then
						attFolder = module_.Titulo
					End If
				End If

			End If

			' Ensure a (maybe) null attachment access to an empty string
			If String.IsNullOrWhiteSpace(attAccess) Then attAccess = String.Empty

			' First, save main form data
			Dim attInfo As New AnexoItem() With {
				.AliasAtiv = attAlias,
				.AtividadeId = activityId,
				.Ativo = True,
				.Content = String.Empty,
				.NomeArquivo = String.Empty,
				.Descricao = GetActivityDescription(activityId),
				.EtapaId = stepId,
				.Inclusao = Now(),
				.Item = itInfo,
				.ListaAcesso = attAccess,
				.Modulo = attFolder,
				.Nome = attTitle,
				.Oculto = False,
				.ProcessoId = processId,
				.SubProcessId = subProcessId,
				.UserId = 0
			}
			If UserBaseManager.CurrentUser IsNot Nothing Then
				attInfo.UserId = UserBaseManager.CurrentUser.Id
			End If

			Return attInfo

		End Function

		''' <summary>
		''' Processes the activity in search for a valid description
		''' </summary>
		''' <param name="activityId">Configuration Activity ID</param>
		''' <returns>String</returns>
		''' <remarks>Handles specific descriptions according to the module configurations</remarks>
		Public Function GetActivityDescription(activityId As Integer) As String

			Dim activity = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(activityId)

			' (a record saved outside a step of the process, as an after-save action does, has none)
			If activity Is Nothing Then Return "N/A"

			If IsFormSelect(activity) Then
				Return $"Formulário {GetFormSelectConfig(activity)}"

			Else

				If IsFormFill(activity) Then
					Dim frmConf = GetFormFillConfig(activity)
					Dim pubForm = PublishedForm.GetLastPublished(frmConf.FormAlias)
					Dim form_ = FormManagement.GetInfo(pubForm.FormId)
					If frmConf.FormFillOnly Then
						Return $"Formulário {form_.Titulo} v{pubForm.Version} preenchido automaticamente."
					Else
						Return $"Formulário {form_.Titulo} v{pubForm.Version} preenchido."
					End If

				Else

					If IsFormData(activity) Then
						Dim pubForm = PublishedForm.GetLastPublished(GetFormDataConfig(activity).FormAlias)
						Dim form_ = FormManagement.GetInfo(pubForm.FormId)
						Return $"Formulário {form_.Titulo} v{pubForm.Version} preenchido automaticamente."

					Else

						If IsAnonymousForm(activity) Then
							Dim pubForm = PublishedForm.GetLastPublished(GetAnFormConfig(activity).FormAlias)
							Dim form_ = FormManagement.GetInfo(pubForm.FormId)
							Return $"Formulário {form_.Titulo} v{pubForm.Version} preenchido."

						Else
							Return "N/A"

						End If
					End If

				End If
			End If

		End Function

		''' <summary>
		''' Gather field contents and save the main data form into the attachment collection XML
		''' </summary>
		''' <param name="formAlias">Form configuration alias to be saved.</param>
		''' <param name="formData">Saved object containig all record data.</param>
		Friend Function SaveMainAttachment(formAlias As String, formData As IFormsDataObject, newAtt As AnexoItem) As Integer

			' Get current form version
			Dim frmVersion = PublishedForm.GetLastPublished(formAlias)

			' Get key field mapping
			Dim keyFieldsMap = ConfigurationManager.GetKeyFieldsMapping(frmVersion)

			' Save the main form data object attachment
			Dim doc As New XmlDocument()
			Dim attNode = doc.CreateElement(newAtt.AliasAtiv.ToUpper())
			Dim dataNode = doc.CreateElement("Item")
			AppendElement(dataNode, "LorvavexFormVersion", frmVersion.Version.ToString())

			' Start adding form fields
			For Each field In (From item In ConfigurationManager.GetFieldsConfiguration(frmVersion, True)
							   Order By item.Order)

				' Attempt to fetch the object property
				Dim itemProperty = formData.GetType().GetProperty(field.Apelido)
				If itemProperty Is Nothing Then
					If keyFieldsMap.ContainsKey(field.Apelido) Then
						itemProperty = formData.GetType().GetProperty(keyFieldsMap(field.Apelido))
					End If
				End If

				If itemProperty Is Nothing Then
					Continue For
				Else
					' Get cell value
					Dim cellInfo As String = String.Empty
					Dim cellValue = itemProperty.GetValue(formData)
					If cellValue IsNot Nothing Then
						cellInfo = cellValue.ToString()
					End If

					' Add node to the collection
					AppendElement(dataNode, field.Apelido, cellInfo)
				End If

			Next
			attNode.AppendChild(dataNode)
			doc.AppendChild(attNode)

			' Finally save the main attachment to the collection
			With newAtt
				.TipoAnexo = TipoAnexo.DocAtividade
				.Content = $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{vbNewLine}{doc.OuterXml}"
			End With
			DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(newAtt)

			' Return the attachment ID for posterior external referencing
			Return newAtt.Id

		End Function

		''' <summary>
		''' Gathers information regarding all child form contents and creates new attachments
		''' </summary>
		''' <param name="formAlias">Form configuration alias to be saved.</param>
		''' <param name="formData">Saved object containig all record data.</param>
		Friend Sub SaveSubFormAttachments(formAlias As String, formData As IFormsDataObject, newAtt As AnexoItem)

			' Get current form version
			Dim frmVersion = PublishedForm.GetLastPublished(formAlias)

			Dim parentGUID = formData.GUID

			' Search the form version for child forms and gather child form GUIDs
			For Each field In (From item In ConfigurationManager.GetFieldsConfiguration(frmVersion, False)
							   Where item.ModuleIdentifier.Equals("D7BBE01D-A427-42EA-9486-9E609E33C932", StringComparison.OrdinalIgnoreCase)
							   Select item)

				Dim module_ = FormModule.GetModule(field.ModuleIdentifier)
				Dim fieldConfig = CType(module_.GetFieldConfig(field), Toolbox.ControlDefinitions.ZFormChild.Configuration)
				Dim childFormAlias = fieldConfig.ChildFormAlias
				Dim attName = $"{newAtt.AliasAtiv}_{field.Apelido}_{childFormAlias}".ToUpper
				SaveChildAttachments(parentGUID, childFormAlias, attName, newAtt)

			Next

		End Sub

		Friend Sub SaveChildAttachments(parentGUID As String, formAlias As String, attName As String, newAtt As AnexoItem)

			' Save the main form data object attachment
			Dim doc As New XmlDocument()
			Dim attNode = doc.CreateElement(attName.ToUpper())

			' Get current form version
			Dim frmVersion = PublishedForm.GetLastPublished(formAlias)

			' Get key field mapping
			Dim keyFieldsMap = ConfigurationManager.GetKeyFieldsMapping(frmVersion)

			Dim dataMan = New DataManager(frmVersion.FormId, frmVersion.Version)

			' Start adding form fields
			For Each child In dataMan.ListChildren(parentGUID)

				Dim dataNode = doc.CreateElement("Item")

				For Each field In (From item In ConfigurationManager.GetFieldsConfiguration(frmVersion, True)
								   Order By item.Order)

					' Attempt to fetch the object property
					Dim itemProperty = child.GetType().GetProperty(field.Apelido)
					If itemProperty Is Nothing Then
						If keyFieldsMap.ContainsKey(field.Apelido) Then
							itemProperty = child.GetType().GetProperty(keyFieldsMap(field.Apelido))
						End If
					End If

					If itemProperty Is Nothing Then
						Continue For
					Else
						' Get cell value
						Dim cellInfo As String = String.Empty
						Dim cellValue = itemProperty.GetValue(child)
						If cellValue IsNot Nothing Then
							cellInfo = cellValue.ToString()
						End If

						' Add node to the collection
						AppendElement(dataNode, field.Apelido, cellInfo)
					End If

				Next

				attNode.AppendChild(dataNode)

			Next

			doc.AppendChild(attNode)

			' Finally save the main attachment to the collection
			With newAtt
				.AliasAtiv = attName
				.TipoAnexo = TipoAnexo.DocAtividade
				.Content = $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{vbNewLine}{doc.OuterXml}"
			End With
			DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(newAtt)

		End Sub

		''' <summary>
		''' Save a single file to preserve all form related data in one single package.
		''' </summary>
		''' <param name="formAlias">Form alias to be rendered.</param>
		''' <param name="attAlias">Parent attachment alias. Used to name the file attachment.</param>
		''' <param name="savePDF">True to generate an HTML based file.</param>
		''' <param name="showSections">Comma separated list of IDs representing all form collapsible sections with their status.</param>
		''' <param name="formVersion">Specific form version to retrieve record information for rendering.</param>
		''' <param name="formData">Saved form data object.</param>
		Friend Sub SaveFormFileAttachment(formAlias As String, attAlias As String, savePDF As Boolean, showSections As String, formVersion As Integer, formData As IFormsDataObject,
										  itInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow, refAttId As Integer, newAtt As AnexoItem)

			' Get module and form info
			Dim form = FormManagement.GetByAlias(formAlias)
			Dim folder = form.PhysicalPath()

			Dim itemPath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itInfo, True)
			Dim fileName = $"Form_{attAlias}_{formData.Id}.html"
			Dim pdfFile = Path.Combine(itemPath, fileName)

			' Create an attachment with all form related contents (HTML)
			If savePDF Then FormContentExport.ExportFormContenttoHTML(form.Apelido, formVersion, formData.Id, showSections, pdfFile)
			If Not savePDF Then fileName = $"Form_{attAlias}_{formData.Id}_VIEWER"
			With newAtt
				.TipoAnexo = TipoAnexo.Formulario
				.NomeArquivo = fileName
				.Content = $"REF[{refAttId}]"
			End With
			DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(newAtt)

		End Sub

		''' <summary>
		''' Save all form related uploaded files as independant attachments
		''' </summary>
		''' <param name="formAlias">Form configuration alias to be saved.</param>
		''' <param name="formData">Saved form data object.</param>
		Friend Sub SaveFileAttachments(formAlias As String, activityId As Integer, attAlias As String, attAccess As String, formData As IFormsDataObject,
										itInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow, subProcessId As Integer, processId As Integer, stepId As Integer)

			' Get current form version
			Dim frmVersion = PublishedForm.GetLastPublished(formAlias)

			' Get form ID
			Dim form_ = FormManagement.GetInfo(frmVersion.FormId)

			Dim itemPath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itInfo, True)

			' Save the file attachments
			For Each field In (From item In ConfigurationManager.GetFieldsConfiguration(frmVersion, True)
							   Where item.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase)
							   Select item)

				Dim filePath As String = formData.GetType().GetProperty(field.Apelido).GetValue(formData)

				If Not String.IsNullOrWhiteSpace(filePath) Then

					Dim result = filePath.Substring(filePath.LastIndexOf("/") + 1)

					Dim attInfo = GetBaseAttInfo(activityId, attAlias, attAccess, itInfo, subProcessId, processId, stepId)
					Dim bkp = attInfo.AliasAtiv

					With attInfo
						.AliasAtiv = $"{bkp}_{field.Apelido}".ToUpper()
						.Nome = result
						.Descricao = $"Arquivo carregado através do campo {field.TituloOuApelido} do formulário {form_.Titulo}."
						.TipoAnexo = TipoAnexo.Arquivo
						.NomeArquivo = result
					End With

					' First save attachment information to the database
					DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(attInfo)

					' The file name must be reformatted to prevent file duplications and provide a clean path to S3
					' so attAlias_attID_OriginalFileName
					attInfo.NomeArquivo = $"{bkp}_{attInfo.Id}_{result}"
					DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(attInfo)

					File.Copy(HttpContext.Current.Server.MapPath(filePath), Path.Combine(itemPath, attInfo.NomeArquivo))

				End If

			Next

		End Sub

		''' <summary>
		''' Fetches the activity ID of the given Form Fill activity, and if for the given form alias
		''' </summary>
		''' <param name="formAlias">Form alias for the deisred form</param>
		Public Function GetFormActivityId(processId As Integer, formAlias As String) As Integer
			Dim selectActivities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(processId, "", "", Nothing)

			Dim selectMod = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("0FA6FCD3-77F2-4F92-BF7C-D4748D429C24")
			Dim activities = (From a In selectActivities
							  Where a.ModuloId = selectMod.Id
							  Select a)

			If activities IsNot Nothing AndAlso activities.Any Then
				For Each a In activities
					Dim alias_ = GetFormSelectConfig(a)
					If alias_ IsNot Nothing AndAlso alias_.Equals(formAlias, StringComparison.OrdinalIgnoreCase) Then Return a.Id
				Next
			End If
			selectMod = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
			activities = (From a In selectActivities
						  Where a.ModuloId = selectMod.Id()
						  Select a)

			If activities IsNot Nothing AndAlso activities.Any Then
				For Each a In activities
					Dim config = GetFormFillConfig(a)
					If config IsNot Nothing AndAlso config.FormAlias.Equals(formAlias, StringComparison.OrdinalIgnoreCase) Then Return a.Id
				Next
			End If

			selectMod = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("415973B1-A7FC-4CB1-B648-22933131141B")
			activities = (From a In selectActivities
						  Where a.ModuloId = selectMod.Id()
						  Select a)

			If activities IsNot Nothing AndAlso activities.Any Then
				For Each a In activities
					Dim config = GetFormDataConfig(a)
					If config IsNot Nothing AndAlso config.FormAlias.Equals(formAlias, StringComparison.OrdinalIgnoreCase) Then Return a.Id
				Next
			End If

			Return 0

		End Function


	End Module

End Namespace
