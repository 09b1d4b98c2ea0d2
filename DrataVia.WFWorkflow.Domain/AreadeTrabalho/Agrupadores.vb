' Counts and summarizes a user's workflow items. The three count functions each run a stored
' procedure with the user id, and with a finished-items flag where the function takes one, then
' convert the scalar result with CInt. ListResumos gathers summaries from up to three lists by
' calling GetAppendItems once per selected list. GetAppendItems fetches unfinished items through
' Listagem.List and groups them by process, or by process and step, into ItemResumo entries tagged
' with the list's origin. The combined entries are sorted by origin, process name and step name.
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace AreadeTrabalho
 Public Module Agrupadores
  Public Function GetInboxCount(userId As Integer) As Integer
   Dim cmd As New DACommand

   cmd.CommandText = "wpr_CountInbox"
   cmd.CommandType = CommandType.StoredProcedure
   cmd.Parameters.Add(New DAParameter("@USERID", DATypes.dtInteger))
   cmd.Parameters("@USERID").Value = userId

   Return CInt(DAContext.ExecuteScalar("WFWorkflow", cmd, ""))

  End Function

  Public Function GetMyItemsCount(userId As Integer, addFinished As Boolean) As Integer
   Dim cmd As New DACommand

   cmd.CommandText = "wpr_CountMyItems"
   cmd.CommandType = CommandType.StoredProcedure
   cmd.Parameters.Add(New DAParameter("@USERID", DATypes.dtInteger))
   cmd.Parameters.Add(New DAParameter("@ADDFINISHED", DATypes.dtBoolean))
   cmd.Parameters("@USERID").Value = userId
   cmd.Parameters("@ADDFINISHED").Value = addFinished

   Return CInt(DAContext.ExecuteScalar("WFWorkflow", cmd, ""))

  End Function

  Public Function GetOutlookCount(userId As Integer, addFinished As Boolean) As Integer
   Dim cmd As New DACommand

   cmd.CommandText = "wpr_CountOutlook"
   cmd.CommandType = CommandType.StoredProcedure
   cmd.Parameters.Add(New DAParameter("@USERID", DATypes.dtInteger))
   cmd.Parameters.Add(New DAParameter("@ADDFINISHED", DATypes.dtBoolean))
   cmd.Parameters("@USERID").Value = userId
   cmd.Parameters("@ADDFINISHED").Value = addFinished

   Return CInt(DAContext.ExecuteScalar("WFWorkflow", cmd, ""))
  End Function

  ''' <summary>
  ''' Each flag adds one list's summaries; with all three flags False the result is an empty array.
  ''' </summary>
  Public Function ListResumos(userId As Integer, addInbox As Boolean, addMyItems As Boolean, addObservers As Boolean, groupItems As Boolean) As IEnumerable(Of IWResumos)
   Dim resumosLst As New List(Of IWResumos)
   If addInbox Then
    resumosLst.AddRange(GetAppendItems(userId, ListType.INBOX, groupItems))
   End If

   If addMyItems Then
    resumosLst.AddRange(GetAppendItems(userId, ListType.MYITEMS, groupItems))
   End If

   If addObservers Then
    resumosLst.AddRange(GetAppendItems(userId, ListType.OBSERVERS, groupItems))
   End If

   ' Origin sorts first, so all INBOX entries precede MYITEMS, which precede OBSERVERS. ToArray
   ' runs the deferred grouping queries here, once.
   Return (From r As IWResumos In resumosLst
           Order By r.Origem, r.NomeProcesso, r.NomeEtapa).ToArray
  End Function

  ''' <summary>
  ''' Finished items are always excluded here, whatever the caller's count functions use.
  ''' </summary>
  Private Function GetAppendItems(userId As Integer, lstType As ListType, groupItems As Boolean) As IEnumerable(Of IWResumos)
   Dim rtn As IEnumerable(Of IWResumos)
   Dim lstParams As New ListParameters With {.AddFinished = False,
                                             .CurrentUser = userId,
                                             .ListType = lstType}
   Dim origem As String
   ' Any list type other than INBOX or MYITEMS is tagged OBSERVERS.
   Select Case lstType
    Case ListType.INBOX
     origem = "INBOX"
    Case ListType.MYITEMS
     origem = "MYITEMS"
    Case Else
     origem = "OBSERVERS"
   End Select

   Dim lst = Listagem.List(lstParams)

   If lst IsNot Nothing AndAlso lst.Count > 0 Then
    ' Example: three items in process 7, two in step 1 and one in step 2. Grouped, they give one
    ' entry with count 3, step id 0 and an empty step name. Ungrouped, they give two entries with
    ' counts 2 and 1.
    If groupItems Then
     rtn = (From a In lst
            Group By procId = a.IdProcesso, procName = a.NomeProcesso Into Group
            Where Group.Count > 0).Select(Function(a) New ItemResumo(userId, a.Group.Count, 0, String.Empty, a.procId, a.procName, origem))
    Else
     rtn = (From a In lst
            Group By stId = a.EtapaId,
                     stName = a.NomeEtapa,
                     procId = a.IdProcesso,
                     procName = a.NomeProcesso Into Group
            Where Group.Count > 0).Select(Function(a) New ItemResumo(userId, a.Group.Count, a.stId, a.stName, a.procId, a.procName, origem))
    End If
   Else
    ' An empty list keeps AddRange in ListResumos from receiving Nothing when no items come back.
    rtn = New List(Of IWResumos)
   End If

   Return rtn
  End Function

 End Module
End Namespace
