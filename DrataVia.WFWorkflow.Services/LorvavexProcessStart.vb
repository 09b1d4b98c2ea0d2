' Starts a workflow item from a service call by authenticating the caller, resolving the target
' process, checking the attachment provider, creating the item, attaching the imported data and
' running the workflow. Each outcome is mapped to an HTTP-style status code with the item id.
' StartRequest drives these steps in that order. The Manager it creates is kept in a field for
' CreateItem, and the Manager's ProcessamentoFinalizado event sets the ReturnStatus field that
' StartRequest reads after ExecWorkflow returns. When a step after creation fails or the workflow
' reports an error, the created item is deleted.
Imports System.Collections.Generic
Imports Wf = DrataVia
Imports WFO = DrataVia.WFWorkflow.Objects
Imports WFVO = DrataVia.WFWorkflow.Objects.ViewModels

Imports DrataVia.Objects

Public Class LorvavexProcessStart


    ''' <summary>
    ''' Set by StartRequest before CreateItem runs, and CreateItem depends on it.
    ''' </summary>
    Private MyManager As Manager
    ''' <summary>
    ''' Written only by ManagerProcessamentoFinalizado; if that event is not raised during
    ''' ExecWorkflow it stays Nothing and the request ends as a process error.
    ''' </summary>
    Private ReturnStatus As String

    ''' <summary>
    ''' The checks before CreateItem return without creating anything. From CreateItem on, every
    ''' failing path deletes the item. Only the two post-workflow error results still report the
    ''' deleted item's id.
    ''' </summary>
    Public Function StartRequest(ByVal startParams As WFVO.LorvavexItemStart) As WFVO.LorvavexItemStartResult

        ' Declared outside the Try so the Catch can tell whether an item exists; it stays 0 if
        ' CreateItem throws.
        Dim itemId = 0

        Try

            Dim userId = LorvavexAuthenticate(startParams)

            If userId = 0 Then
                Return New WFVO.LorvavexItemStartResult(403, "Authentication failed for user!", 0)
            End If

            Dim processId = GetProcessId(startParams)

            If processId = 0 Then
                Return New WFVO.LorvavexItemStartResult(404, "Process not found!", 0)
            End If

            If Not LorvavexAttachmentService.ContainsProvider(startParams.AttachmentProvider) Then
                Return New WFVO.LorvavexItemStartResult(404, "Attachment import provider not found!", 0)
            End If

            If String.IsNullOrWhiteSpace(startParams.AttachmentAlias) Then
                Return New WFVO.LorvavexItemStartResult(400, "Attachment alias not provided!", 0)
            End If

            MyManager = New Manager(userId, WFO.Constantes.InterfaceType.ConnectedService)

            itemId = CreateItem(userId, processId)

            ' CHECK ATTACHMENT PROVIDER PARAMS BEFORE GOING ON! CREATED AN EMPTY ITEM IS NOT ACCEPTABLE!!!!
            If Not CheckAttachmentProvider(itemId, processId, startParams) Then
                Wf.Monitoring.Events.Raise(Wf.Monitoring.EventTypes.Warning, "LORVAVEX API StartRequest", String.Format("Item {0} deleted due to invalid provider name!", itemId), WFO.Constantes.Logs.LorvavexAPI.EventCode, Nothing)
                DeleteItem(itemId)
                Return New WFVO.LorvavexItemStartResult(400, "Attachment provider cannot be created!", 0)
            End If

            AddAttachment(itemId, processId, startParams.AttachmentProvider, startParams.AttachmentAlias, startParams.ParamData)

            ' The handler is attached just before ExecWorkflow, so the completion message of this
            ' run is what sets ReturnStatus.
            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado

            MyManager.ExecWorkflow()

            Select Case ReturnStatus
                Case "OK"
                    Return New WFVO.LorvavexItemStartResult(200, "Item created successfully!", itemId)
                Case "INTERFACEERROR"
                    DeleteItem(itemId)
                    Return New WFVO.LorvavexItemStartResult(500, "The process execution needs interface interaction, cannot run as a service!", itemId)
                Case Else
                    DeleteItem(itemId)
                    Return New WFVO.LorvavexItemStartResult(500, "The process execution resulted an error condition. Check the application log.", itemId)
            End Select


        Catch ex As Exception
            Wf.Monitoring.Events.Raise(Wf.Monitoring.EventTypes.Error, "LORVAVEX API StartRequest", ex.ToString, WFO.Constantes.Logs.LorvavexAPI.EventCode, Nothing)

            ' itemId is non-zero only once CreateItem has returned, so only an item that was
            ' created is deleted here.
            If itemId <> 0 Then
                Wf.Monitoring.Events.Raise(Wf.Monitoring.EventTypes.Warning, "LORVAVEX API StartRequest", String.Format("Item {0} deleted due to creation error!", itemId), WFO.Constantes.Logs.LorvavexAPI.EventCode, Nothing)
                DeleteItem(itemId)
            End If

            Return New WFVO.LorvavexItemStartResult(500, "Error on request processing!", 0)
        End Try

    End Function

    ''' <summary>
    ''' Deserializes the completion message and ranks the counts. An interface-error count of
    ''' exactly one wins over an error count of one, and any other counts give "OK". For example,
    ''' interface 0 and error 1 gives "PROCESSERROR".
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)

        Dim retProc As WFO.Execucao.RetornoProcessamento = DrataVia.Library.Objects.GetObjectFromString(GetType(WFO.Execucao.RetornoProcessamento), ReturnMessage)

        If (retProc.InterfaceErrorItemCount = 1) Then
            ReturnStatus = "INTERFACEERROR"
        ElseIf retProc.ErrorItemCount = 1 Then
            ReturnStatus = "PROCESSERROR"
        Else
            ReturnStatus = "OK"
        End If

    End Sub

    ''' <summary>
    ''' Returns the approved user's id, or 0 on any failure. Login with password is tried first, and
    ''' the shared-key path runs only when either of those is blank.
    ''' </summary>
    Private Function LorvavexAuthenticate(ByVal startParams As WFVO.LorvavexItemStart) As Integer

        If Not String.IsNullOrWhiteSpace(startParams.Login) AndAlso Not String.IsNullOrWhiteSpace(startParams.UserPWD) Then

            ' Password is encrypted on call
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.API.UseEncryptedPWD", True) Then
                startParams.UserPWD = DrataVia.Library.Encryption.Decrypt(startParams.UserPWD)
            End If

            ' The normalized login is written back into startParams and used for both membership
            ' validation and the user lookup.
            startParams.Login = DrataVia.Library.User.ParseNumericLogin(startParams.Login)

            If System.Web.Security.Membership.ValidateUser(startParams.Login, startParams.UserPWD) Then
                Dim userInfo = AccessManagement.UserManager.FindUser("Login", startParams.Login)
                If userInfo IsNot Nothing AndAlso userInfo.IsApproved Then
                    Return userInfo.Id
                End If
            End If

        ElseIf Not String.IsNullOrWhiteSpace(startParams.LorvavexKey) Then

            Dim AuthKeys = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.API.AuthKeys", "")
            Dim ListKeys As New System.Collections.Generic.List(Of String)

            ' AuthKeys holds keys separated by semicolons, so "k1;k2" accepts either k1 or k2 by
            ' exact, case-sensitive match.
            If AuthKeys.Contains(";") Then
                ' Multiple keys used.
                ListKeys.AddRange(AuthKeys.Split(";"c))
            Else
                ListKeys.Add(AuthKeys)
            End If

            ' With an accepted key the user is looked up by UserId, then Login, then WinLogon. The
            ' first approved match wins, and no password is checked.
            If ListKeys.Contains(startParams.LorvavexKey) Then
                Dim userInfo As Wf.Objects.User

                ' Trying authentication by User Id.
                If startParams.UserId <> 0 Then
                    userInfo = AccessManagement.UserManager.GetUser(startParams.UserId.ToString, False)
                    If userInfo IsNot Nothing AndAlso userInfo.IsApproved Then
                        Return userInfo.Id
                    End If
                End If

                ' Trying authentication by Login (alias).
                If Not String.IsNullOrWhiteSpace(startParams.Login) Then
                    userInfo = AccessManagement.UserManager.FindUser("Login", startParams.Login)
                    If userInfo IsNot Nothing AndAlso userInfo.IsApproved Then
                        Return userInfo.Id
                    End If
                End If

                ' Last chance using WinLogon (login).
                If Not String.IsNullOrWhiteSpace(startParams.WinLogon) Then
                    userInfo = AccessManagement.UserManager.FindUser("WinLogon", startParams.WinLogon)
                    If userInfo IsNot Nothing AndAlso userInfo.IsApproved Then
                        Return userInfo.Id
                    End If
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when nothing matches. An inactive or ambiguous process throws, which StartRequest
    ''' turns into a 500 response.
    ''' </summary>
    Private Function GetProcessId(ByVal startParams As WFVO.LorvavexItemStart) As Integer

        If startParams.ProcessId <> 0 Then
            Dim pDef = Processo.GetInfo(startParams.ProcessId)
            If Not pDef.Ativo Then
                Throw New Exception(String.Format("The process {0} is not activated!", startParams.ProcessId))
            End If
            Return pDef.Id
        ElseIf Not String.IsNullOrWhiteSpace(startParams.ProcessIdentifier) Then
            Dim pDef = Processo.GetInfobyGuid(startParams.ProcessIdentifier)
            If pDef IsNot Nothing AndAlso pDef.Id > 0 Then
                If pDef.Ativo Then
                    Return pDef.Id
                Else
                    Throw New Exception(String.Format("The process {0} is not activated!", startParams.ProcessIdentifier))
                End If
            Else
                ' An identifier that is not a known GUID is matched against process names ignoring
                ' case. One match returns its id, several throw, and none falls through to 0.
                Dim pList = From p In Processo.List(0, True) Where p.Nome.Equals(startParams.ProcessIdentifier, StringComparison.InvariantCultureIgnoreCase) Select p

                If pList IsNot Nothing AndAlso pList.Any AndAlso pList.Count = 1 Then
                    Return pList.First.Id
                ElseIf pList IsNot Nothing AndAlso pList.Any AndAlso pList.Count > 1 Then
                    Throw New Exception(String.Format("The process {0} is not unique!", startParams.ProcessIdentifier))
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Reads the new id back from MyManager.CurrentItem. A missing item or an id of 0 throws, so
    ''' StartRequest never continues with an invalid id.
    ''' </summary>
    Private Function CreateItem(ByVal userId As Integer, ByVal processId As Integer) As Integer
        MyManager.CreateItem(userId, processId, 1, 1, "", 0, "")

        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            Throw New Exception("ITEM CANNOT BE CREATED")
        End If

        Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id
    End Function

    Private Sub DeleteItem(ByVal itemId As Integer)
        ItemWorkflow.Delete(itemId)
    End Sub

    ''' <summary>
    ''' Runs after creation because the provider check takes the new item id along with the process
    ''' and alias.
    ''' </summary>
    Private Function CheckAttachmentProvider(ByVal itemId As Integer, ByVal processId As Integer, ByVal startParams As WFVO.LorvavexItemStart) As Boolean
        Return LorvavexAttachmentService.CanAddAttachment(startParams.AttachmentProvider, itemId, processId, startParams.AttachmentAlias)
    End Function

    Private Sub AddAttachment(ByVal itemId As Integer, ByVal processId As Integer, ByVal providerName As String, ByVal aliasIdentifier As String, ByVal paramData As IEnumerable(Of WFVO.ParamDetail))
        LorvavexAttachmentService.AddAttachment(providerName, itemId, processId, aliasIdentifier, paramData)
    End Sub

End Class
