' Converts page content placed under two older module types into content for newer form and report
' modules, running the work on a background task that reports progress through a cached
' TaskResult. ExecuteSetup returns the cached progress if GetThreadReturn yields it; otherwise it
' caches a fresh TaskResult under a key built from ControlIdentifier, starts MigrateModules as a
' long-running task, and returns the progress list. MigrateModules sets TotalItems, then runs
' MigrateFormsPages before MigrateReports, both appending messages and raising ExecItems and
' ErrorItems on the same TaskResult, and marks it Ended afterwards. Each content's configuration
' is written to a rollback file before it is rewritten.
Imports Newtonsoft.Json
Imports DrataVia
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports Lorvavex.Forms.Structs

Namespace Compatibility

	''' <summary>
	''' PrepareMigration and ExecuteMigration both return Nothing, so all of this provider's work
	''' starts from ExecuteSetup.
	''' </summary>
	Public Class FormsModulesMigration
		Inherits DrataVia.ValdaRex.PortalCore.PortalConfigProvider

		Public Overrides ReadOnly Property ControlIdentifier As String
			Get
				Return "ZURIFORMSMODULESMIGRATION"
			End Get
		End Property

		Public Overrides Function PrepareMigration(execParam As String) As System.Collections.Generic.List(Of String)
			Return Nothing
		End Function

		Public Overrides Function ExecuteMigration(execParam As String) As System.Collections.Generic.List(Of PortalConfigProvider.ExecResult)
			Return Nothing
		End Function

		Public Overrides ReadOnly Property SetupButtonText As String
			Get
				Return "Migrar módulos de formulários"
			End Get
		End Property

		Public Overrides ReadOnly Property Enabled As Boolean
			Get
				' Este provedor estará visível somente se o formulários estiverem instalado e habilitado
				Return FormsInstall.IsFormsEnabled AndAlso FormsInstall.IsFormsInstalled
			End Get
		End Property

		Public Overrides ReadOnly Property ControlPriority As Integer
			Get
				Return 63
			End Get
		End Property

		Public Overrides Function ExecuteSetup(execParam As String) As System.Collections.Generic.List(Of PortalConfigProvider.ExecResult)

			' This key names the cached TaskResult, and with a ".TASK" suffix the started Task, so
			' later calls for the same provider find the same entries.
			Dim cachekey As String = String.Format("Lorvavex.FormsMigration.{0}", Me.ControlIdentifier)

			' When GetThreadReturn yields a list, it is returned at once and no new task is
			' started.
			Dim config As List(Of PortalConfigProvider.ExecResult) = MigrationTools.GetThreadReturn(cachekey, "MODULES")
			If config IsNot Nothing Then Return config

			Dim result As New List(Of PortalConfigProvider.ExecResult) From {
				New PortalConfigProvider.ExecResult() With {
					.ExecMessage = "Migração dos módulos de formulário na página:",
					.IsHeader = True
				}
			}

			' The TaskResult has to be in the cache before the task starts, because MigrateModules
			' reads it back by this key rather than receiving it directly.
			Dim taskcache As New MigrationTools.TaskResult() With {.ReturnList = result}
			DrataVia.Library.CacheManagement.SaveToCache(cachekey, taskcache, 6000, Nothing)

			' HttpContext.Current is set per request thread, so it is captured here and handed to
			' the worker, which assigns it back before making any portal calls.
			Dim cfg As New MigrationTools.TaskConfig() With {
				.Context = System.Web.HttpContext.Current,
				.Key = cachekey
			}
			' The task is not awaited; the caller sees progress only through the cached TaskResult
			' returned below.
			Dim tsk As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(AddressOf MigrateModules, cfg, Threading.CancellationToken.None, Threading.Tasks.TaskCreationOptions.LongRunning, Threading.Tasks.TaskScheduler.[Default])
			DrataVia.Library.CacheManagement.SaveToCache(String.Format("{0}.TASK", cachekey), tsk)

			Return MigrationTools.GetThreadReturn(cachekey, "MODULES")
		End Function

		Private Sub MigrateModules(cfg As Object)

			Dim tcfg As MigrationTools.TaskConfig = TryCast(cfg, MigrationTools.TaskConfig)
			' Both culture settings are replaced on the worker thread so the messages and
			' conversions made there use the migration culture, not the thread's default.
			System.Web.HttpContext.Current = tcfg.Context
			System.Globalization.CultureInfo.CurrentCulture = MigrationTools.GetCulture()
			System.Globalization.CultureInfo.CurrentUICulture = MigrationTools.GetCulture()

			Dim taskcache As MigrationTools.TaskResult = CType(DrataVia.Library.CacheManagement.GetFromCache(tcfg.Key), MigrationTools.TaskResult)

			' TotalItems is the sum of the contents under both old modules, counted before either
			' pass runs; for example, 5 form contents and 3 report contents give 8, the total that
			' ExecItems moves toward.
			Dim pgct As Integer = Me.CountContent("31A9282E-0F44-4c94-AD38-3AC5280BC275")
			Dim rptct As Integer = Me.CountContent("6D680019-DBDE-44c3-8807-F908F8929FD2")
			taskcache.TotalItems = pgct + rptct

			' Forms run first, then reports, and Ended is set only after both return.
			Me.MigrateFormsPages(taskcache)
			Me.MigrateReports(taskcache)

			taskcache.Ended = True
		End Sub

		''' <summary>
		''' Returns 0 when the module is not found or its content list is Nothing, so a missing
		''' module adds nothing to TotalItems.
		''' </summary>
		Private Function CountContent(moduleGUID As String) As Integer
			Dim formmod As PortalModule = DrataVia.ValdaRex.Management.Modules.GetByGuid(moduleGUID)
			If formmod IsNot Nothing Then
				Dim contents As List(Of DrataVia.ValdaRex.ValueObjects.Content) = DrataVia.ValdaRex.Management.Content.ListModules(formmod.Guid, False)
				If contents IsNot Nothing Then Return contents.Count
			End If
			Return 0
		End Function

		''' <summary>
		''' Each content under the old form module has its binary Hashtable metadata replaced by one
		''' JSON config that holds an ordered list of actions, and is then moved to the module
		''' identified by the second GUID. Every content reached in the loop adds one to ExecItems,
		''' and each failure adds one to ErrorItems.
		''' </summary>
		Private Sub MigrateFormsPages(ByVal result As MigrationTools.TaskResult)

			result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
								.ExecMessage = "Migração dos formulários:",
								.IsHeader = True
							})

			Dim formmod As PortalModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("31A9282E-0F44-4c94-AD38-3AC5280BC275")
			Dim emlmod As PortalModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("351A6EC9-1362-456B-B827-7406D72D0CE8")

			' Starting with an empty list sends a missing old module to the "none found" branch.
			Dim contents As List(Of DrataVia.ValdaRex.ValueObjects.Content) = New List(Of DrataVia.ValdaRex.ValueObjects.Content)

			If formmod IsNot Nothing Then
				contents = DrataVia.ValdaRex.Management.Content.ListModules(formmod.Guid, False)
			End If

			Dim hasErrors As Boolean = False

			If contents IsNot Nothing AndAlso contents.Any() Then
				For Each cont As DrataVia.ValdaRex.ValueObjects.Content In contents
					Dim cttcfg As ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(cont.Id)
					If cttcfg Is Nothing Then
						hasErrors = True

						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
							.ExecMessage = $"Configuracao do conteúdo [{cont.Id}] não encontrado!",
							.IsError = True
						})
						result.ErrorItems += 1
						result.ExecItems += 1

						Continue For
					End If

					Dim pgurl As String = DrataVia.ValdaRex.Management.PortalPage.GetURL(cont.PageId)
					If String.IsNullOrWhiteSpace(pgurl) Then
						result.ErrorItems += 1
						result.ExecItems += 1
						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
											  .ExecMessage = $"URL do conteúdo {cttcfg.Title}[{cont.Id}] não encontrada!",
											  .IsError = True
										  })
						hasErrors = True
						Continue For
					End If

					' The backup is written before anything is changed, so the original config can
					' be restored from the rollback file keyed by type and content id.
					Me.SavePageContentBackup("PAGEFORM", cttcfg)

					Try

						' MetaValues holds a binary-serialized Hashtable; its "formid" entry
						' selects the form whose Apelido becomes the new FormAlias.
						Dim cttdata As Hashtable = DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, cttcfg.MetaValues)
						Dim frm As Objects.Formulario = Lorvavex.Forms.Management.FormManagement.GetInfo(cttdata.Item("formid"))
						Dim cfg As New ContentModuleConfig() With {.ContentId = cont.Id, .FormAlias = frm.Apelido}

						' Order follows insertion: with email, closing text and redirect all
						' present they get 1, 2 and 3; with only a redirect it gets 1.
						Dim actions As List(Of ActionConfig) = New List(Of ActionConfig)()
						If cttdata.Item("sendemail") IsNot Nothing AndAlso CType(cttdata.Item("sendemail"), Boolean) Then
							Dim actCfg As String = JsonConvert.SerializeObject(New Lorvavex.Forms.FormsModules.EmailActionConfig() With {
																   .FormAlias = frm.Apelido,
																   .Destination = cttdata.Item("emaildest"),
																   .Title = cttdata.Item("emailtitle"),
																   .Message = cttdata.Item("emailfield")
															   })
							' The email action's JSON is stored as Base64 of its UTF-8 bytes, as
							' is the closing text below, while the redirect URL is stored as plain
							' text.
							actCfg = Convert.ToBase64String(Text.Encoding.GetEncoding("UTF-8").GetBytes(actCfg))

							Dim act As New ActionConfig() With {
								.Identifier = Guid.NewGuid.ToString(),
								.ModuleIdentifier = "SENDEMAIL",
								.Configuration = actCfg,
								.Order = actions.Count + 1,
								.Title = "Envio por e-mail"
							}
							actions.Add(act)
						End If

						If Not String.IsNullOrWhiteSpace(cttdata.Item("endingtextfield")) Then
							Dim act As New ActionConfig() With {
								.Identifier = Guid.NewGuid.ToString(),
								.ModuleIdentifier = "CLOSETEXT",
								.Configuration = Convert.ToBase64String(Text.Encoding.GetEncoding("UTF-8").GetBytes(cttdata.Item("endingtextfield"))),
								.Order = actions.Count + 1,
								.Title = "Mensagem de fechamento"
							}
							actions.Add(act)
						End If

						If Not String.IsNullOrWhiteSpace(cttdata.Item("urlredirectfield")) Then
							Dim act As New ActionConfig() With {
								.Identifier = Guid.NewGuid.ToString(),
								.ModuleIdentifier = "REDIRECT",
								.Configuration = cttdata.Item("urlredirectfield"),
								.Order = actions.Count + 1,
								.Title = "Redirecionamento"
							}
							actions.Add(act)
						End If

						cfg.Actions = actions

						' The old metadata is replaced as a whole by a Hashtable with the single
						' key "zuriformconfig", so the legacy keys survive only in the backup
						' file.
						Dim cfgstr As String = JsonConvert.SerializeObject(cfg)
						Dim data As New Hashtable() From {{"zuriformconfig", cfgstr}}
						cttcfg.MetaValues = DrataVia.Library.Objects.ConvertObjectToString(data, System.Configuration.SettingsSerializeAs.Binary)
						DrataVia.ValdaRex.Management.Content.Config.Update(cttcfg)

						' The content is moved to the new module only after its new config has
						' been saved, and an exception in either step is reported by the Catch
						' below.
						cont.ModuleId = emlmod.Id
						DrataVia.ValdaRex.Management.Content.Update(cont)

						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
							.ExecMessage = $"Formulário {cttcfg.Title}[{cont.Id}] na página {pgurl} migrado com sucesso!"
						})
					Catch ex As Exception
						hasErrors = True
						Events.Raise(EventTypes.Error, "ModulesMigration.MigratePageForms", ex.ToString, EventCodes.Any, Nothing)
						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
											  .ExecMessage = $"Erro ao migrar o formulário {cttcfg.Title}[{cont.Id}] na página {pgurl}.",
											  .IsError = True
										  })
						result.ErrorItems += 1
					End Try

					' Reached after both a success and a caught exception, so each counts exactly
					' once; the two skips above counted themselves.
					result.ExecItems += 1
				Next
			Else
				result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
									  .ExecMessage = "Nenhum formulário em página encontrado."
							  })
			End If

			' Exceptions inside the Try and items skipped for a missing config or URL set
			' hasErrors, which stops the delete.
			If formmod IsNot Nothing AndAlso Not hasErrors Then
				DrataVia.ValdaRex.Management.Modules.Delete(formmod.Id)
			End If
		End Sub

		''' <summary>
		''' Only reports whose record exists with a non-procedure type are converted; procedure
		''' reports stay under the old module, which is why that module is renamed at the end
		''' instead of deleted.
		''' </summary>
		Private Sub MigrateReports(ByVal result As MigrationTools.TaskResult)

			result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
								.ExecMessage = "Migração dos relatórios:",
								.IsHeader = True
							})

			Dim formmod As PortalModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("6D680019-DBDE-44c3-8807-F908F8929FD2")
			Dim rptmod As PortalModule = DrataVia.ValdaRex.Management.Modules.GetByGuid("6573ED14-FBF3-4270-AE4F-61FC7212ACF5")

			Dim contents As List(Of DrataVia.ValdaRex.ValueObjects.Content) = New List(Of DrataVia.ValdaRex.ValueObjects.Content)

			If formmod IsNot Nothing Then
				contents = DrataVia.ValdaRex.Management.Content.ListModules(formmod.Guid, False)
			End If

			Dim errorSavingData As Boolean = False

			If contents IsNot Nothing AndAlso contents.Any() Then

				' ctcount counts only converted reports, so a list made up entirely of procedure
				' reports still ends with the "none found" message.
				Dim ctcount As Integer = 0

				For Each cont As DrataVia.ValdaRex.ValueObjects.Content In contents
					Dim cttcfg As ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(cont.Id)
					If cttcfg Is Nothing Then

						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
							.ExecMessage = $"Configuracao do conteúdo [{cont.Id}] não encontrado!",
							.IsError = True
						})
						result.ErrorItems += 1
						result.ExecItems += 1

						Continue For
					End If

					Dim pgurl As String = DrataVia.ValdaRex.Management.PortalPage.GetURL(cont.PageId)
					If String.IsNullOrWhiteSpace(pgurl) Then
						result.ErrorItems += 1
						result.ExecItems += 1
						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
											  .ExecMessage = $"URL do conteúdo {cttcfg.Title}[{cont.Id}] não encontrada!",
											  .IsError = True
										  })
						Continue For
					End If

					Me.SavePageContentBackup("PAGEREPORT", cttcfg)

					Try

						Dim cttdata As Hashtable = DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, cttcfg.MetaValues)
						Dim report As Lorvavex.Forms.Compatibility.Reports = Lorvavex.Forms.Management.Compatibility.ReportManager.GetInfo(cont.Id)
						' A missing report, a blank Type or a Type of "P" in any case, with or
						' without surrounding spaces, is treated as a procedure report and left in
						' place.
						If report Is Nothing OrElse String.IsNullOrWhiteSpace(report.Type) OrElse report.Type.Trim().ToUpper() = "P" Then
							result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
												  .ExecMessage = $"Relatório {cttcfg.Title}[{cont.Id}] na página {pgurl} é de procedure. Foi mantido!"
										  })
							' Continue For skips the ExecItems increment after the Try, so it is counted here.
							result.ExecItems += 1
							Continue For
						End If

						ctcount += 1

						Dim frm As Objects.FormularioConfig = Lorvavex.Forms.Management.FormConfigManager.GetInfo(report.FormId)
						' Metadata falls back to these defaults when a key is missing or blank:
						' list on load, preview allowed, no adding, empty add text. CanInsert
						' follows EditList, as CanEdit does.
						Dim cfg As New ReportModuleConfig() With {
							.ContentId = cont.Id,
							.FormAlias = frm.Apelido,
							.ListOnLoad = GetMetaValue(cttdata, "listonload", True),
							.ReportMode = ReportModes.View,
							.AllowViewDetail = Not GetMetaValue(cttdata, "disablepreview", False),
							.AllowAddNewRecord = GetMetaValue(cttdata, "allowadd", False),
							.ItemInsertText = GetMetaValue(cttdata, "addtext", String.Empty),
							.CanDelete = report.DeleteList,
							.CanEdit = report.EditList,
							.CanInsert = report.EditList,
							.Title = report.Title,
							.PageSize = report.PageCount
						}

						' ShowChart alone decides the mode, overriding the View set in the
						' initializer.
						If report.ShowChart Then
							cfg.ReportMode = ReportModes.Chart
						Else
							cfg.ReportMode = ReportModes.View
						End If

						If cfg.ReportMode = ReportModes.Chart Then
							' A size of zero or less becomes an empty string; ChartLegendPos 0
							' gives BOTTOM and any other value RIGHT.
							Dim cht As New ReportChart() With {
								.Height = If(report.ChartHeight > 0, report.ChartHeight.ToString(), ""),
								.Identifier = Guid.NewGuid().ToString(),
								.Order = 1,
								.Title = report.ChartTitle,
								.Width = If(report.ChartWidth > 0, report.ChartWidth.ToString(), ""),
								.ChartType = Me.GetChartType(report.Type),
								.LegendType = If(report.ChartLegendPos = 0, "BOTTOM", "RIGHT"),
								.AddPct = report.ShowValues,
								.GroupByField = report.ChartNameField
							}

							' "count()" in any letter case selects COUNT; otherwise GroupType 0 to
							' 3 map to SUM, MAX, MIN and AVG, and any other GroupType leaves
							' ValuesSource unset.
							If report.ChartValuesField.ToLower() = "count()" Then
								cht.ValuesSource = "COUNT"
							Else
								If report.GroupType = 0 Then
									cht.ValuesSource = "SUM"
								ElseIf report.GroupType = 1 Then
									cht.ValuesSource = "MAX"
								ElseIf report.GroupType = 2 Then
									cht.ValuesSource = "MIN"
								ElseIf report.GroupType = 3 Then
									cht.ValuesSource = "AVG"
								End If
							End If

							' ValuesField is copied for every source other than COUNT, including
							' an unset one.
							If cht.ValuesSource <> "COUNT" Then
								cht.ValuesField = report.ChartValuesField
							End If

							cfg.Charts = New List(Of ReportChart) From {cht}

						End If

						Dim rptfilters As IEnumerable(Of Lorvavex.Forms.Compatibility.ReportFilters) = Lorvavex.Forms.Management.Compatibility.ReportManager.ListFilters(cont.Id)
						If rptfilters IsNot Nothing AndAlso rptfilters.Any Then
							Dim flts As New List(Of ReportFilter)
							For Each flt As Lorvavex.Forms.Compatibility.ReportFilters In rptfilters
								Dim nflt As New ReportFilter() With {
									.Alias = flt.FieldAlias,
									.Identifier = Guid.NewGuid().ToString(),
									.Operation = flt.Operacao,
									.Value = flt.ValorComparacao
								}
								flts.Add(nflt)
							Next

							cfg.Filters = flts
						End If

						Dim fields As IEnumerable(Of Lorvavex.Forms.Compatibility.ReportFields) = Lorvavex.Forms.Management.Compatibility.ReportManager.ListFields(cont.Id)
						If fields IsNot Nothing AndAlso fields.Any Then
							Dim flds As New List(Of ReportField)
							' colorder advances only for visible fields, so hidden fields leave no
							' gaps: with four fields and the second hidden, the visible ones get
							' 1, 2 and 3.
							Dim colorder As Integer = 1
							For Each fld As Lorvavex.Forms.Compatibility.ReportFields In fields
								If Not fld.Visible Then
									Continue For
								End If

								Dim nfld As New ReportField() With {
									.Alias = fld.FieldAlias,
									.FilterType = "NONE",
									.Order = colorder,
									.Title = fld.Titulo
								}

								' Search takes precedence over SearchRange, which takes precedence
								' over SearchFilter; with none of them set, the field keeps
								' "NONE".
								If fld.Search Then
									nfld.FilterType = "SEARCH"
								ElseIf fld.SearchRange Then
									nfld.FilterType = "RANGE"
								ElseIf fld.SearchFilter Then
									nfld.FilterType = "VALUES"
								End If

								flds.Add(nfld)
								colorder += 1
							Next

							cfg.Fields = flds

							' Sorting uses every field with a nonzero Posicao, hidden ones
							' included, always ascending, and Posicao itself becomes Order; for
							' example, positions 3 and 1 give entries ordered 1 then 3.
							If fields.Where(Function(f) f.Posicao <> 0).Select(Function(f) f).Any Then
								Dim ords As New List(Of ReportOrder)
								For Each fld As Lorvavex.Forms.Compatibility.ReportFields In fields.Where(Function(f) f.Posicao <> 0).Select(Function(f) f).OrderBy(Function(f) f.Posicao)
									Dim ord As New ReportOrder() With {
										.Alias = fld.FieldAlias,
										.Ascending = True,
										.Order = fld.Posicao
									}
									ords.Add(ord)
								Next
								cfg.OrderBy = ords
							End If
						End If

						' As with forms, the whole metadata becomes a single-key Hashtable, here
						' under "zurireportconfig".
						Dim reportConfig As String = JsonConvert.SerializeObject(cfg)
						Dim data As New Hashtable() From {{"zurireportconfig", reportConfig}}
						cttcfg.MetaValues = DrataVia.Library.Objects.ConvertObjectToString(data, System.Configuration.SettingsSerializeAs.Binary)
						DrataVia.ValdaRex.Management.Content.Config.Update(cttcfg)

						cont.ModuleId = rptmod.Id
						DrataVia.ValdaRex.Management.Content.Update(cont)

						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
							.ExecMessage = $"Relatório {cttcfg.Title}[{cont.Id}] na página {pgurl} migrado com sucesso!"
						})
					Catch ex As Exception
						errorSavingData = True
						Events.Raise(EventTypes.Error, "ModulesMigration.MigrateReports", ex.ToString, EventCodes.Any, Nothing)
						' A second event records the content id and page URL, so the failed item
						' can be found apart from the stack trace.
						Events.Raise(EventTypes.ErrorRecord, "MigrationError", $"ModuleMigration:[{cont.Id}]{pgurl}", EventCodes.Any, Nothing)
						result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
											  .ExecMessage = $"Erro ao migrar o relatório {cttcfg.Title}[{cont.Id}] na página {pgurl}.",
											  .IsError = True
										  })
						result.ErrorItems += 1
					End Try

					result.ExecItems += 1
				Next

				' Reached only when contents existed, but every one was skipped, failed or kept as
				' a procedure report.
				If ctcount = 0 Then
					result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
								  .ExecMessage = "Nenhum relatório encontrado."
						  })
				End If
			Else
				result.ReturnList.Add(New PortalConfigProvider.ExecResult() With {
									  .ExecMessage = "Nenhum relatório encontrado."
							  })
			End If

			' The old module is kept, since procedure reports still use it, and is only renamed,
			' and only when no exception was caught in the loop.
			If formmod IsNot Nothing AndAlso Not errorSavingData Then
				formmod.Name = "Formulários | Relatório Procedure"
				DrataVia.ValdaRex.Management.Modules.Update(formmod)
			End If
		End Sub

		''' <summary>
		''' Any earlier file at the same rollback path is deleted first, then the full ContentConfig
		''' is written in binary form, so a repeated run replaces the backup with the config as it
		''' stands at that moment.
		''' </summary>
		Private Sub SavePageContentBackup(ByVal type As String, cttcfg As ContentConfig)

			Dim bkpfile As String = FormsRollBack.GetRollbackFilename(type, cttcfg.ContentId)
			Dim resmsg As String = Nothing
			DrataVia.Library.Files.DeleteFile(bkpfile, resmsg)

			Dim bkpstr As String = DrataVia.Library.Objects.ConvertObjectToString(cttcfg, System.Configuration.SettingsSerializeAs.Binary)
			DrataVia.Library.Files.WriteFile(bkpfile, bkpstr, Nothing, Nothing)

		End Sub

		''' <summary>
		''' Non-numeric or unlisted values fall to BAR: "2" gives DONUT, while "X" or "7" gives BAR.
		''' </summary>
		Private Function GetChartType(typeOld As String) As String
			Dim tv As Integer = 0
			If IsNumeric(typeOld) Then tv = CInt(typeOld)
			Select Case tv
				Case 1
					Return "COLUMN"
				Case 2
					Return "DONUT"
				Case 3
					Return "LINE"
				Case 4
					Return "PIE"
				Case Else
					Return "BAR"
			End Select
		End Function

		''' <summary>
		''' Returns defaultvalue when the table is Nothing or the key is missing or blank; otherwise
		''' it converts with the invariant culture, so "True" becomes True for a Boolean default.
		''' Nullable types convert to their underlying type. A value that cannot be converted
		''' throws, and the caller's Catch then reports the item as an error.
		''' </summary>
		Private Function GetMetaValue(Of T)(metaData As Hashtable, key As String, defaultvalue As T) As T
			If metaData Is Nothing Then Return defaultvalue
			If Not metaData.ContainsKey(key) OrElse String.IsNullOrWhiteSpace(metaData.Item(key)) Then Return defaultvalue

			Dim targetType As Type = GetType(T)

			' Check if nullable
			If targetType.IsGenericType AndAlso targetType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
				targetType = Nullable.GetUnderlyingType(targetType)
			End If

			' Convert
			Return CType(Convert.ChangeType(metaData.Item(key), targetType, System.Globalization.CultureInfo.InvariantCulture), T)
		End Function

	End Class

End Namespace
