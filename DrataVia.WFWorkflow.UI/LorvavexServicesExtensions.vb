' Extension methods that convert the workflow UI's view models to domain objects and back. Process
' records pass through ToProcesso and ToWorkflowProcess, with ids encoded by Library.Encryption on
' the view side. Access lists are stored as a semicolon-separated string of prefixed ids.
' ToAccessList and the ToIdentity overloads expand that string into Identity objects by looking up
' users, roles and role groups through the access-management services. The item and stage helpers
' reuse the same identity lookup.
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module LorvavexServicesExtensions

    <System.Runtime.CompilerServices.Extension>
    Public Function ToProcesso(original As WorkflowProcess) As Objects.Processo

        ' A null input returns Nothing. Otherwise an existing record loaded by the decoded id is
        ' updated in place. A new record is created when the id is blank, not positive, or not
        ' found.
        Dim result As Objects.Processo = Nothing

        If (original IsNot Nothing) Then

            Dim id = 0

            If Not String.IsNullOrWhiteSpace(original.Id) Then
                id = Library.Encryption.DecNumber(original.Id)
            End If

            If (id > 0) Then
                result = Services.Processo.GetInfo(id)
            End If

            If (result Is Nothing) Then
                result = New Objects.Processo()

                ' AreaId is taken from the view model only for a new record, so an existing
                ' process keeps its stored area.
                If Not String.IsNullOrWhiteSpace(original.AreaId) Then
                    result.AreaId = Library.Encryption.DecNumber(original.AreaId)
                End If
            End If

            result.EtaInicial = original.FirstStageId
            result.Nome = original.Name
            With result
                .Descricao = If(original.Description, String.Empty)
                .TituloItem = If(original.ItemTitle, String.Empty)
                .Gestores = ToAccessListString(original.Managers)
                .Arquivamento = original.DaysBeforeArchive
                .SkipDuplicate = original.SkipDuplicated
                ' Comments are always enabled, whatever the view model says.
                .AddComment = True
                .AddFile = original.AllowStageAttachments
                .AgruparAnexos = original.GroupAttachments
                .UseCounter = original.UseCounter
                .Ativo = original.IsActive
                .RemoverId = original.HideId
                .KeepItem = original.KeepItem

                ' Group lists are flattened with ToAccessListString, so an empty or null list
                ' becomes Nothing rather than an empty string.
                .GPSSimplificado = ToAccessListString(original.SimplifiedGPSGroups)
                .SemGPS = ToAccessListString(original.NoGPSGroups)
                .SemDetalhe = ToAccessListString(original.NoDetailsGroups)
                .PrazoDinamico = original.PrazoDinamico

                .ModeloEnvioMensagem = original.MessageSentTemplate
                .ModeloRespostaMensagem = original.MessageReplyTemplate
                .AllowMobile = original.AllowMobile
            End With

        End If

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToWorkflowProcess(original As Objects.Processo) As WorkflowProcess
        Dim result As WorkflowProcess = Nothing

        If Not original Is Nothing Then

            ' Ids are encoded for the view. Missing creation and change dates fall back to the
            ' current time, and unset attachments default to False. The deadline fields are always
            ' 0 and 1 here.
            result = New WorkflowProcess() With {
                    .Id = Library.Encryption.EncNumber(original.Id),
                    .AreaId = Library.Encryption.EncNumber(original.AreaId),
                    .FirstStageId = original.EtaInicial,
                    .Name = original.Nome,
                    .Description = original.Descricao,
                    .ItemTitle = original.TituloItem,
                    .Managers = ToAccessList(original.Gestores),
                    .DaysBeforeArchive = original.Arquivamento,
                    .SkipDuplicated = original.SkipDuplicate,
                    .AllowComments = True,
                    .AllowStageAttachments = original.AddFile.GetValueOrDefault(),
                    .GroupAttachments = original.AgruparAnexos,
                    .HideId = original.RemoverId,
                    .KeepItem = original.KeepItem,
                    .UseCounter = original.UseCounter,
                    .IsActive = original.Ativo,
                    .Creator = ParseIdentity(original.UsuCriador),
                    .DateCreated = If(original.Criacao, DateTime.Now),
                    .Editor = ParseIdentity(original.UsuAlterador),
                    .DateChanged = If(original.Alteracao, DateTime.Now),
                    .IsEditing = original.Edicao,
                    .NoDetailsGroups = ToAccessList(original.SemDetalhe),
                    .NoGPSGroups = ToAccessList(original.SemGPS),
                    .SimplifiedGPSGroups = ToAccessList(original.GPSSimplificado),
                    .DeadLine = 0,
                    .DeadLineType = 1,
                    .PrazoDinamico = original.PrazoDinamico,
                    .MessageSentTemplate = original.ModeloEnvioMensagem,
                    .MessageReplyTemplate = original.ModeloRespostaMensagem,
                    .AllowMobile = original.AllowMobile
                }

            ' Working-hour windows come from the workday configuration of the first stage. With no
            ' first stage or no configuration, they keep the WorkflowProcess defaults.
            If original.EtaInicial > 0 Then

                Dim workdays As Objects.Workdays = Services.Configuration.WorkDays.GetInfoByEtapa(original.EtaInicial)

                If Not workdays Is Nothing Then
                    result.WeekdayEnd = workdays.SegSexFim
                    result.WeekdayStart = workdays.SegSexIni
                    result.SaturdayEnd = workdays.SabadoFim
                    result.SaturdayStart = workdays.SabadoIni
                    result.SundayEnd = workdays.DomingoFim
                    result.SundayStart = workdays.DomingoIni

                End If

            End If

        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToAccessListString(users As IEnumerable(Of Identity)) As String

        Dim result As String = Nothing

        If users IsNot Nothing AndAlso users.Any Then
            Dim separator As String = ";"

            ' Each identity becomes its type prefix plus its id, joined by semicolons, and null
            ' entries are skipped. For example, user 5, role group 3 and role 7 give "u5;p3;7". An
            ' empty or null list yields Nothing.
            result = String.Join(separator, users.Where(Function(u) u IsNot Nothing).Select(Function(u) (If(u.IdentityType, String.Empty) & u.Id.ToString)).ToArray())

        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToAccessList(usersIds As String) As IEnumerable(Of Identity)

        ' This reverses ToAccessListString. For example, "u5;;p3" splits into three parts, the
        ' blank one is dropped, and the rest are resolved by ToIdentity(String). Codes that do not
        ' resolve become Nothing entries. Distinct relies on Identity's own equality. Blank input
        ' yields Nothing.
        Dim result As IEnumerable(Of Identity) = Nothing

        Const separator As Char = ";"c

        If Not String.IsNullOrWhiteSpace(usersIds) Then
            Dim items = usersIds.Split(separator)

            If items IsNot Nothing AndAlso items.Any Then
                result = items.Where(Function(u) Not String.IsNullOrWhiteSpace(u)) _
                    .Select(Function(u) ToIdentity(u)).Distinct().ToArray()

            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Looks up a user by numeric id and wraps it as a "u" identity. Ids of zero or less return
    ''' Nothing without a lookup.
    ''' </summary>
    Public Function ParseIdentity(id As Integer) As Identity

        Dim result As Identity = Nothing

        If id > 0 Then
            result = ToIdentity(AccessManagement.UserManager.GetUser(id.ToString, False))

        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToIdentity(code As String) As Identity

        Dim result As Identity = Nothing

        ' Accepts an optional U or P prefix in either case, followed by an optionally negative
        ' integer, such as "u12", "P-3" or "7". Any other text returns Nothing.
        Dim pattern As String = "^[UP]{0,1}(?<id>-{0,1}[0-9]+)$"

        If Not String.IsNullOrWhiteSpace(code) AndAlso Text.RegularExpressions.Regex.IsMatch(code.ToUpperInvariant(), pattern) Then
            ' A digit run beyond the Integer range still matches the pattern but makes
            ' Integer.Parse throw OverflowException.
            Dim id As Integer = Integer.Parse(Text.RegularExpressions.Regex.Match(code.ToUpperInvariant(), pattern).Groups("id").Value)

            ' The prefix picks the lookup. "u" resolves a user through ParseIdentity, so "u0" or
            ' "u-1" give Nothing. "p" resolves a role group, and no prefix resolves a role.
            If (code.StartsWith("u", StringComparison.OrdinalIgnoreCase)) Then
                result = ParseIdentity(id)
            ElseIf code.StartsWith("p", StringComparison.OrdinalIgnoreCase) Then
                result = ToIdentity(AccessManagement.RoleManager.RoleGroupManagement.GetRoleGroup(id))
            Else
                result = ToIdentity(AccessManagement.RoleManager.RoleManagement.GetRole(id))
            End If

        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToIdentity(user As DrataVia.Objects.Interfaces.IUserInfo) As Identity

        Dim result As Identity = Nothing

        ' The picture URL is resolved against the current request's URL, so this needs an active
        ' HTTP request. User 42 gets {usersPath}42/Image1.jpg.
        Dim usersPath As String = New Uri(System.Web.HttpContext.Current.Request.Url, AppSettings.Paths.RootContent & "Users/").ToString
        If Not user Is Nothing Then
            result = New Identity() With {
                .Id = user.Id,
                .IdentityType = "u",
                .Name = user.FullName,
                .Picture = $"{usersPath}{user.Id}/Image1.jpg"}
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToIdentity(group As DrataVia.Objects.Interfaces.IRole) As Identity

        Dim result As Identity = Nothing

        If Not group Is Nothing Then
            ' Roles carry no prefix, so ToAccessListString writes their bare id and
            ' ToIdentity(String) reads a bare id back as a role.
            result = New Identity() With {
                .Id = group.Id,
                .IdentityType = String.Empty,
                .Name = group.Name}
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToIdentity(group As DrataVia.Objects.Interfaces.IRoleGroup) As Identity

        Dim result As Identity = Nothing

        If Not group Is Nothing Then
            ' The "p" prefix lets role groups round-trip through ToAccessListString and
            ' ToIdentity(String).
            result = New Identity() With {
                .Id = group.Id,
                .IdentityType = "p",
                .Name = group.Name}
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToId(user As Identity) As Integer

        ' A null identity maps to 0.
        Dim result As Integer = 0

        If user IsNot Nothing Then
            result = user.Id
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function CheckIsEditing(p As Objects.Processo) As Boolean

        Dim result As Boolean = False

        ' True only when the process is flagged as being edited and its last editor is the current
        ' user. A null process gives False.
        If Not p Is Nothing Then
            Dim userId = CurrentUser.Id
            result = p.Edicao AndAlso p.UsuAlterador = userId
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToProcessItem(item As IWItemWorkflow) As ProcessItem

        ' Unlike the other converters, a null item still yields an empty ProcessItem rather than
        ' Nothing.
        Dim result = New ProcessItem()

        If item IsNot Nothing Then
            result.Id = item.Id
            result.Title = item.Nome
            result.DateStarted = item.DataInicio
            result.Owner = ParseIdentity(item.UsuOwner)
        End If

        Return result

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToProcessItemStage(etapa As Objects.EtapaItem) As ProcessItemStage

        ' A null stage yields Nothing. The linked user is resolved through ParseIdentity, so a
        ' user id of zero or less leaves User as Nothing.
        Dim result As ProcessItemStage = Nothing

        If etapa IsNot Nothing Then
            result = New ProcessItemStage() With {
                .Id = etapa.EtapaId,
                .User = ParseIdentity(etapa.UsuVinculado)
            }
        End If

        Return result

    End Function

End Module
