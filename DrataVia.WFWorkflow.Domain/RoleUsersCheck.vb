Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Chama metodos para atualizar roles que foram modificadas nas Etapas e Processos.
''' </summary>
''' <remarks></remarks>
Public Class RoleUsersCheck

	Public Shared syncObj As New Object()
	''' <summary>
	''' Atualiza os processos e etapas que possuem o perfil
	''' para setar os itens pendentes cujo usuario n?o est? mais vinculado
	''' </summary>
	''' <remarks></remarks>
	Public Shared Sub UpdateStepUsers()
		' The lock only serializes runs within this application domain. Other processes or
		' servers are not blocked.
		SyncLock syncObj

			Dim listRoles = RoleUsersCheck.ListChangedRoles()
			If listRoles IsNot Nothing AndAlso listRoles.Any() Then
				For Each role In listRoles
					Dim roleSteps = RoleUsersCheck.GetDependentStepIds(role.Id)
					If roleSteps IsNot Nothing AndAlso roleSteps.Any() Then
						For Each roleStep In roleSteps
							RoleUsersCheck.UpdateStepItems(roleStep)
						Next
					End If
					' The hash is saved only after every dependent step is processed. If an
					' exception occurs first, the role still counts as changed and is handled
					' again on the next run.
					RoleUsersCheck.UpdateRoleHash(role)
				Next
			End If

		End SyncLock
	End Sub
	''' <summary>
	''' Listar roles com o hash alterado.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function ListChangedRoles() As IEnumerable(Of RolesUsersHash)
		Dim roles = RoleManager.RoleManagement.ListRoles(Nothing, Nothing, 0, 0, New List(Of String)(New String() {"Users(0).Login"}))
		' Only roles whose current membership hash differs from the stored one are returned.
		Return DBContext.ListItems(Of RolesUsersHash)(Nothing, Nothing, Nothing, 0, 0, Nothing, True, CacheType.None).Select(Function(role) RoleUsersCheck.LoadCurrent(role, roles)).Where(Function(r) r.CurrentHash <> r.UsersHash).ToArray()
	End Function
	Public Shared Function LoadCurrent(ByVal roleInfo As RolesUsersHash, ByVal roles As IEnumerable(Of IRole)) As RolesUsersHash
		' A stored role with no matching role in the list keeps its stored hash and is not treated as changed.
		Dim role = roles.Where(Function(r) r.Id = roleInfo.Id).FirstOrDefault()
		If role Is Nothing Then
			roleInfo.CurrentHash = roleInfo.UsersHash
			Return roleInfo
		End If
		' Ids are sorted so the same membership always gives the same text. For example, users
		' 3 and 1 give "1;3". String.GetHashCode can differ between runtimes and between 32-
		' and 64-bit processes.
		roleInfo.CurrentHash = String.Join(";", role.Users.Select(Function(u) u.Id).OrderBy(Function(num) num)).GetHashCode().ToString()
		Return roleInfo
	End Function
	''' <summary>
	''' Etapas relacionadas ao perfil
	''' </summary>
	''' <param name="roleId"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetDependentStepIds(roleId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
		Return EtapaProcesso.List().Where(Function(s) IsRoleDependent(s, roleId)).Select(Function(s) s).ToArray()
	End Function
	''' <summary>
	''' Verificar se o perfil vinculado a etapa est? relacionado ao hash alterado
	''' </summary>
	''' <param name="stepInfo"></param>
	''' <param name="roleId"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function IsRoleDependent(ByVal stepInfo As Objects.EtapaProcesso, roleId As Integer) As Boolean
		' Acesso is split on semicolons and compared as exact text. Entry "12" does not match
		' role 1, and blank entries are ignored.
		If String.IsNullOrWhiteSpace(stepInfo.Acesso) OrElse stepInfo.Acesso.Split(";"c).Where(Function(r) Not String.IsNullOrWhiteSpace(r) AndAlso r.ToString.Equals(roleId.ToString)).Any = False Then
			Return False
		Else
			Return True
		End If
	End Function
	Public Shared Sub UpdateStepItems(stepInfo As Objects.EtapaProcesso)
		'Recupera os itens pendentes cujo usu?rio n?o mais pertence a etapa.
		Dim stepItems = EtapaItem.List(-1, stepInfo.Id, False, 0, False)

		If stepItems IsNot Nothing AndAlso stepItems.Any() Then
			' The audit event is raised whenever the step has items, even if none are then
			' passed on.
			Events.Raise(EventTypes.AuditSuccess, "Lorvavex StepItemsUpdate", $"Step {stepInfo.Nome} updated", EventCodes.MixPanelInternalError, Nothing)
			' Only items with UsuVinculado = 0 are passed to DesvinculaEtapaItem. All others
			' are left unchanged.
			Dim UnAttendedEtapaItens As Objects.EtapaItem() = stepItems.Where(Function(r) r.UsuVinculado = 0).Select(Function(r) r).ToArray()

			If UnAttendedEtapaItens IsNot Nothing AndAlso UnAttendedEtapaItens.Any() Then
				For Each pendingItem In UnAttendedEtapaItens
					Engine.Execucao.DesvinculaEtapaItem(pendingItem.Id, 0)
				Next
			End If
		End If
	End Sub

	Public Shared Sub UpdateRoleHash(roleInfo As RolesUsersHash)
		roleInfo.UsersHash = roleInfo.CurrentHash
		DBContext.UpdateItem(Of RolesUsersHash)(roleInfo, Nothing)
	End Sub
End Class
