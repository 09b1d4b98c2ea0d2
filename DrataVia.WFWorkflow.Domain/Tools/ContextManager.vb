' Builds the context entries offered for a process and caches them. GetDetailedValueList walks the
' process activities' attachments: file attachments give download-link and download-URL entries,
' and other attachments are parsed as XML, with one entry per child of the first node. The result
' is sorted by name and cached under the process key. GetFullContextItems merges those entries
' with Lorvavex context, portal context and activity-execution entries into
' ContextInformationObject values, cached under the process key extended with the four flags.
' ClearAttachmentContext passes the base process key to both cache-removal calls.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports DrataVia.DataAccess.Api
Imports DrataVia.Library
Imports DrataVia.ValdaRex
Imports DrataVia.WFWorkflow.Objects


Namespace Tools
	Public Module ContextManager

		Public Function GetDetailedValueList(ProcessoId As Integer) As IEnumerable(Of ContextItems)
			' A cache hit returns the stored sorted array unchanged.
			Dim cache = Library.CacheManagement.GetFromCache(ContextManager.GetContextValuesCacheKey(ProcessoId))

			If (Not cache Is Nothing) Then
				Return DirectCast(cache, IEnumerable(Of ContextItems))
			End If

			' Coleta as atividades do processo
			Dim acts = Atividade.List(ProcessoId, "", "", Nothing)

			' An empty list is returned here without being cached.
			If (Not acts.Any()) Then
				Return New List(Of ContextItems)
			End If

			' Inicializa a objeto de uso
			Dim XML As New System.Xml.XmlDocument()
			Dim XmlLib As New Dictionary(Of String, Integer)

			Dim ctxItemList As New List(Of ContextItems)

			' Holds the text ids already handled, so a later attachment with the same alias, in
			' any activity, is skipped entirely.
			Dim AttachsAdded As New List(Of String)

			' Percorre sua lista
			For Each act As Objects.Atividade In (From a As Objects.Atividade In acts Where Not a.Anexos Is Nothing AndAlso a.Anexos.Count > 0 Select a).ToArray()
				' Any exception abandons the remaining attachments of this activity silently;
				' entries already added are kept.
				Try

					For j = 0 To act.Anexos.Count - 1
						' Prepara o item de contexto
						Dim ctxItem As New ContextItems
						' The lowercased alias replaces the activity id when present, e.g. alias
						' "Pedido" yields "%%[pedido]DOWNLOADURL%%".
						Dim actTextId As String = act.Id

						If (Not String.IsNullOrWhiteSpace(act.Anexos(j).AliasAnexo)) Then
							actTextId = act.Anexos(j).AliasAnexo.ToLower
						End If

						If (AttachsAdded.Contains(actTextId)) Then
							Continue For
						End If

						' Adiciona ao controle
						AttachsAdded.Add(actTextId)

						' Preenche as informacoes da atividade
						ctxItem.ActivityId = act.Id
						ctxItem.ModuleGUID = act.ModuloGUID

						' Obtem as informacoes do modulo
						Dim infMod As Objects.Modulo = Modulo.GetInfo(act.ModuloId)
						' Without module info, name and icon stay unset, and the null-conditional
						' reads below stay Nothing too.
						If (Not (infMod Is Nothing)) Then
							ctxItem.ModuleName = infMod.Titulo
							ctxItem.ModuleImageURL = infMod.Icone
						End If

						If (act.Anexos(j).TipoAnexo = Constantes.TipoAnexo.Arquivo OrElse act.Anexos(j).FormatoAnexo.ToLower.StartsWith("<file")) Then
							' Preenche as informacoes do item 
							ctxItem.ItemName = String.Format("{0}:Download Link", act.Anexos(j).Nome)
							ctxItem.ItemVariable = String.Format("%%[{0}]DOWNLOADLINK%%", actTextId)

							' Verifica se ja foi adicionado
							If (From f As ContextItems In ctxItemList Where f.ItemName.ToLower() = ctxItem.ItemName.ToLower() Select f).Any() = False Then
								ctxItemList.Add(ctxItem)
							End If

							' A new object is required because the previous one may already be in
							' the list and must not be changed.
							ctxItem = New ContextItems() With {.ActivityId = act.Id, .ModuleGUID = act.ModuloGUID, .ModuleName = infMod?.Titulo, .ModuleImageURL = infMod?.Icone}
							ctxItem.ItemName = String.Format("{0}:Download URL", act.Anexos(j).Nome)
							ctxItem.ItemVariable = String.Format("%%[{0}]DOWNLOADURL%%", actTextId)

							' Verifica se ja foi adicionado
							If (From f As ContextItems In ctxItemList Where f.ItemName.ToLower() = ctxItem.ItemName.ToLower() Select f).Any() = False Then
								ctxItemList.Add(ctxItem)
							End If
						Else

							' The one XmlDocument is reused, and LoadXml replaces its content;
							' invalid XML is caught by the outer Catch.
							XML.LoadXml(act.Anexos(j).FormatoAnexo.Trim)

							' CARREGA OS ITENS DE CONTEXTO
							For i = 0 To XML.ChildNodes(0).ChildNodes.Count - 1
								Try
									Dim intCtx As New ContextItems
									intCtx.ActivityId = ctxItem.ActivityId
									intCtx.ModuleGUID = ctxItem.ModuleGUID
									intCtx.ModuleName = ctxItem.ModuleName
									intCtx.ModuleImageURL = ctxItem.ModuleImageURL

									' Without an alias the id is appended in brackets: name
									' "Form", id 7, node "cpf" gives "Form[7]:cpf", while with an
									' alias it gives "Form:cpf".
									If (IsNumeric(actTextId)) Then

										intCtx.ItemName = act.Anexos(j).Nome
										If (Not intCtx.ItemName.Contains("[")) Then
											intCtx.ItemName = String.Format("{0}[{1}]", intCtx.ItemName, actTextId)
										End If

										intCtx.ItemName = String.Concat(intCtx.ItemName, ":", XML.ChildNodes(0).ChildNodes(i).Name)
									Else
										intCtx.ItemName = String.Format("{0}:{1}", act.Anexos(j).Nome, XML.ChildNodes(0).ChildNodes(i).Name)
									End If

									' A child without a sourcepath attribute throws, and the inner
									' Catch skips only that child.
									intCtx.ItemVariable = String.Format("%%[{0}]{1}%%", actTextId, XML.ChildNodes(0).ChildNodes(i).Attributes("sourcepath").Value)

									' Verifica se ja foi adicionado
									If (From f As ContextItems In ctxItemList Where f.ItemName.ToLower() = intCtx.ItemName.ToLower() Select f).Any() Then
										Continue For
									End If

									ctxItemList.Add(intCtx)
								Catch ex As Exception

								End Try
							Next
						End If
					Next
				Catch ex As Exception

				End Try
			Next

			' Preenche o array do resultado
			Dim result As IEnumerable(Of ContextItems) = (From a As ContextItems In ctxItemList Select a).OrderBy(Function(f) f.ItemName).ToArray()

			' Salva o cache para acesso posterior
			Library.CacheManagement.SaveToCache(ContextManager.GetContextValuesCacheKey(ProcessoId), result)

			' Retorna o resultado obtido
			Return result
		End Function

		''' <summary>
		''' The four flags are part of the key, e.g. "Lorvavex.Process.Context.5.True.False.True.False",
		''' so each combination is cached separately.
		''' </summary>
		Public Function GetFullContextItems(processId As Integer, addData As Boolean, addLorvavex As Boolean, addPortal As Boolean, addActivities As Boolean) As IEnumerable(Of Objects.Interfaces.IContextInformation)
			Dim ckey = $"{ContextManager.GetContextValuesCacheKey(processId)}.{addData}.{addLorvavex}.{addPortal}.{addActivities}"
			Dim cache = Library.CacheManagement.GetFromCache(ckey)

			If (Not cache Is Nothing) Then
				Return DirectCast(cache, IEnumerable(Of Objects.Interfaces.IContextInformation))
			End If

			Dim addCtxs = New List(Of ContextInformationObject)

			' Modulo de dados
			If (addData) Then
				' Coleta os itens de contexto do modulo de dados
				Dim itemData = GetDetailedValueList(processId)

				' These entries come from GetDetailedValueList, which keeps its own cache entry
				' under the base key.
				If (Not (itemData Is Nothing) AndAlso itemData.Count > 0) Then
					' Adiciona a lista
					For Each li In itemData
						' The item name becomes the identifier, and its colon-separated form
						' selects the field or module rule text.
						addCtxs.Add(New ContextInformationObject(li.ItemVariable, "ITEMDATA", li.ItemName, li.ModuleName, li.ModuleImageURL))
					Next
				End If
			End If

			' Modulo Lorvavex
			If (addLorvavex) Then
				For Each li In Context.List()
					addCtxs.Add(New ContextInformationObject(li.Value, "ZURICONTEXT", li.Key, "LORVAVEX", "zuriitem.png"))
				Next
			End If

			' Modulo Portal
			If (addPortal AndAlso processId > 0) Then
				For Each li In ValdaRex.Management.Context.List()
					addCtxs.Add(New ContextInformationObject(li.Value, "PORTALCONTEXT", li.Key, "PORTAL", "portalitem.png"))
				Next
			End If

			' Atividades
			If (addActivities AndAlso processId > 0) Then

				' Coleta as atividades do processo
				For Each ativ In Atividade.List(processId, "", "", Nothing)
					' The value is the exec prefix followed by the activity id in brackets, and
					' the activity name is shown in the drop-down.
					addCtxs.Add(New ContextInformationObject($"{Constantes.ExecTestPrefix}[{ativ.Id}]", "ACTIVITYEXEC", ativ.Nome, "ACTIVITY", "activity.png"))
				Next
			End If

			' The list is cached even when empty, so a repeat call with the same flags skips all
			' lookups.
			Library.CacheManagement.SaveToCache(ckey, addCtxs)

			' Retorna a lista 
			Return addCtxs
		End Function

		Friend Sub ClearAttachmentContext(processId As Integer)
			Library.CacheManagement.RemoveFromCache(ContextManager.GetContextValuesCacheKey(processId))
			' Both calls get the base key; the flag-extended keys built in GetFullContextItems
			' begin with it.
			Library.CacheManagement.ClearAllCache(ContextManager.GetContextValuesCacheKey(processId))
		End Sub

		''' <summary>
		''' Process 42 gives "Lorvavex.Process.Context.42".
		''' </summary>
		Friend Function GetContextValuesCacheKey(processId As Integer) As String
			Return String.Format("Lorvavex.Process.Context.{0}", processId)
		End Function

	End Module
End Namespace
