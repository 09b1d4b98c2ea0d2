' Supplies item-level context. It lists item info variables from ContextData when a workflow item
' is current, builds inbox, my-items and observer links and SLA values in ExecuteFunction, and
' resolves dotted WFLParams paths by reflection over an Execucao.ItemParametro. That parameter
' object is taken first from the current HttpContext Items, then from
' ContextManager.CurrentExecParams when it belongs to the current step item. Otherwise it is
' rebuilt from the step item, process item, process and step records and cached back into
' HttpContext or ContextManager. Every lookup keys off ContextManager's current ids.
Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Objects

Namespace Context
    Public Class ItemInfo
        Inherits ContextReplacementProviderBase

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Identifier() As String
            Get
                Return "REQUESTINFO"
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Priority() As Integer
            Get
                Return 90
            End Get
        End Property

        Public Overrides Function ListContextVariables() As IEnumerable(Of ContextVariable)
            ' Unlike the other providers, listing here is gated on a current workflow item rather
            ' than on a process id.
            If ContextManager.CurrentItemWorkflowId = 0 Then Return Nothing
            Return ContextData.ListItemInfoValues()
        End Function

        Public Overrides Function ExecuteFunction(ByVal functionText As String) As Object
            Dim actId As Integer


            ' Prefixes here are matched ignoring case. The number inside the parentheses is
            ' appended directly after BaseURL: with BaseURL B, GETINBOXLINK(5) and no step item,
            ' the result is B5?LISTTYPE=1.
            If functionText.StartsWith("GETINBOXLINK(", StringComparison.InvariantCultureIgnoreCase) Then
                actId = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETINBOXLINK(", ")", 0, False)
                ' The inbox link opens a step item, so it keys on CurrentStepItemId encoded with
                ' EncNumber, while the two links below key on CurrentItemWorkflowId.
                If ContextManager.CurrentStepItemId < 1 Then
                    Return String.Format("{0}{1}?LISTTYPE=1", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, actId)
                Else
                    Return String.Format("{0}{1}?LISTTYPE=1&OPENITEMSTEPID={2}", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, _
                                         actId, DrataVia.Library.Encryption.EncNumber(ContextManager.CurrentStepItemId))
                End If
            End If

            If functionText.StartsWith("GETMYITEMSLINK(", StringComparison.InvariantCultureIgnoreCase) Then
                actId = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETMYITEMSLINK(", ")", 0, False)
                ' LISTTYPE=2 adds OPENITEMID only when a workflow item is current; ids below 1
                ' omit the item parameter.
                If ContextManager.CurrentItemWorkflowId < 1 Then
                    Return String.Format("{0}{1}?LISTTYPE=2", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, actId)
                Else
                    Return String.Format("{0}{1}?LISTTYPE=2&OPENITEMID={2}", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, _
                                         actId, DrataVia.Library.Encryption.EncNumber(ContextManager.CurrentItemWorkflowId))
                End If
            End If

            ' Same shape as GETMYITEMSLINK, but with LISTTYPE=3.
            If functionText.StartsWith("GETOBSERVERLINK(", StringComparison.InvariantCultureIgnoreCase) Then
                actId = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETOBSERVERLINK(", ")", 0, False)
                If ContextManager.CurrentItemWorkflowId < 1 Then
                    Return String.Format("{0}{1}?LISTTYPE=3", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, actId)
                Else
                    Return String.Format("{0}{1}?LISTTYPE=3&OPENITEMID={2}", DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.BaseURL, _
                                         actId, DrataVia.Library.Encryption.EncNumber(ContextManager.CurrentItemWorkflowId))
                End If
            End If

            If functionText.StartsWith("GETPROCESSSLAVALUE(", StringComparison.InvariantCultureIgnoreCase) Then
                ' The SLA functions ignore their arguments; without execution params the answer is
                ' 0 rather than Nothing.
                If ContextManager.CurrentExecParams Is Nothing Then Return 0
                Return ContextManager.CurrentExecParams.ItemProcesso.SLAAtual
            End If
            ' This returns the Id of the step's EtapaSla, not a color; it is 0 when the step item
            ' id is below 1 or when the step or its EtapaSla is missing.
            If functionText.StartsWith("GETSTEPSLAVALUE(", StringComparison.InvariantCultureIgnoreCase) Then
                If ContextManager.CurrentStepItemId < 1 Then Return 0
                Dim aItem = EtapaItem.GetInfo(ContextManager.CurrentStepItemId, False)
                If aItem Is Nothing OrElse aItem.EtapaSla Is Nothing Then Return 0
                Return aItem.EtapaSla.Id
            End If
            If functionText.StartsWith("GETPROCESSSLACOLOR(", StringComparison.InvariantCultureIgnoreCase) Then
                If ContextManager.CurrentExecParams Is Nothing Then Return 0
                ' SLAAtual is passed as the EtapaSla id whose Cor is returned; a missing record
                ' gives 0.
                Dim aValue = EtapaSla.GetInfo(ContextManager.CurrentExecParams.ItemProcesso.SLAAtual)
                If aValue Is Nothing Then Return 0
                Return aValue.Cor
            End If
            If functionText.StartsWith("GETSTEPSLACOLOR(", StringComparison.InvariantCultureIgnoreCase) Then
                If ContextManager.CurrentStepItemId < 1 Then Return 0
                Dim aItem = EtapaItem.GetInfo(ContextManager.CurrentStepItemId, False)
                If aItem Is Nothing OrElse aItem.EtapaSla Is Nothing Then Return 0
                Return aItem.EtapaSla.Cor
            End If


            ' Unrecognised functions return Nothing.
            Return Nothing
        End Function


        Public Overrides Function GetContextValue(contextValueName As String) As Object
            ' Only names starting with WFLParams are handled, for example WFLParams.EtapaItem.Id;
            ' all other names return Nothing.
            If contextValueName.StartsWith("WFLParams", StringComparison.InvariantCultureIgnoreCase) Then

                Dim retval As Object
                Dim wflParams As Execucao.ItemParametro = Nothing

                ' The per-request HttpContext entry is checked first, so repeated lookups within
                ' one web request reuse one ItemParametro.
                If System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Items("WFLParams") IsNot Nothing Then
                    wflParams = TryCast(System.Web.HttpContext.Current.Items("WFLParams"), Execucao.ItemParametro)
                End If
                ' Rebuilding needs a current step item; without one, and with no cached object,
                ' the result is Nothing.
                If wflParams Is Nothing AndAlso ContextManager.CurrentStepItemId > 0 Then
                    'Recuperar parametros
                    If ContextManager.CurrentExecParams IsNot Nothing AndAlso ContextManager.CurrentExecParams.EtapaItem.Id = ContextManager.CurrentStepItemId Then
                        wflParams = ContextManager.CurrentExecParams
                    Else
                        Dim EtapaItem = Domain.EtapaItem.GetInfo(ContextManager.CurrentStepItemId, False)
                        If EtapaItem IsNot Nothing Then
                            Dim processoItem = Domain.ItemProcessoAtivo.GetInfo(EtapaItem.ItemProcessoId, Nothing)
                            Dim processo As Objects.Processo = Nothing
                            If processoItem IsNot Nothing Then
                                processo = Domain.Processo.GetInfo(processoItem.ProcessoId)
                            End If
                            Dim etapaBase = EtapaProcesso.GetInfo(EtapaItem.EtapaId, Nothing)
                            ' All three records must exist; if any lookup fails, nothing is built
                            ' or cached and the method returns Nothing.
                            If processoItem IsNot Nothing AndAlso processo IsNot Nothing AndAlso etapaBase IsNot Nothing Then
                                wflParams = New DrataVia.WFWorkflow.Objects.Execucao.ItemParametro(processoItem, EtapaItem, processo, etapaBase)
                                ' SubProcessInfo is filled only for steps with a SubProcessId
                                ' above 0.
                                If EtapaItem.SubProcessId > 0 Then
                                    wflParams.SubProcessInfo = Domain.ItemSubProcess.GetInfo(EtapaItem.SubProcessId)
                                End If
                                ' The object is cached in the web request when one exists, and
                                ' otherwise on ContextManager, where the check above finds it on
                                ' the next call for the same step.
                                If System.Web.HttpContext.Current IsNot Nothing Then
                                    System.Web.HttpContext.Current.Items.Add("WFLParams", wflParams)
                                Else
                                    ContextManager.CurrentExecParams = wflParams
                                End If
                            End If
                        End If
                    End If
                End If

                If wflParams IsNot Nothing Then

                    retval = wflParams
                    ' Each dotted segment other than WFLParams walks one property deeper; for
                    ' WFLParams.EtapaItem.Id the walk reads EtapaItem and then its Id. A missing
                    ' property or a Nothing value ends the walk with Nothing.
                    For Each pathSegment In contextValueName.Split("."c)
                        If Not pathSegment.Equals("WFLParams", StringComparison.InvariantCultureIgnoreCase) Then
                            retval = GetPropertyValue(retval, pathSegment)
                            If retval Is Nothing Then Return Nothing
                        End If
                    Next
                    Return retval
                End If

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Looks up a public property by exact, case-sensitive name through reflection; an unknown
        ''' name gives Nothing rather than an exception.
        ''' </summary>
        Private Function GetPropertyValue(baseObject As Object, propertyName As String) As Object
            Dim property_info As System.Reflection.PropertyInfo = baseObject.GetType().GetProperty(propertyName)
            If Not property_info Is Nothing Then
                Return property_info.GetValue(baseObject)
            End If
            Return Nothing
        End Function
    End Class
End Namespace
