' Builds the entries for a context drop-down by appending up to four groups in a fixed order: the
' process's detailed item values, the Tools.ListContext values, the portal context values, and one
' execution entry per activity of the process. Each flag turns its group on, and the portal and
' activity groups also need a processId above zero.
Imports System.Collections.Generic

Imports WF = DrataVia.WFWorkflow.Objects

Public Module ContextManager

    Public Function GetDropDownItems(ByVal processId As Integer, ByVal addData As Boolean, ByVal addLorvavex As Boolean, ByVal addPortal As Boolean, ByVal addActivities As Boolean) As IEnumerable(Of ContextDropDownItem)
        Dim ListReturn As New List(Of ContextDropDownItem)

        Dim ValueList As Dictionary(Of String, String)


        If addData Then
            Dim oListValues As IEnumerable(Of WF.ContextItems) = Tools.GetDetailedValueList(processId)

            ' A Nothing or empty result adds no item-data entries.
            If oListValues IsNot Nothing AndAlso oListValues.Count > 0 Then

                For Each oItem In oListValues
                    ListReturn.Add(New ContextDropDownItem(oItem.ItemVariable, "ITEMDATA", oItem.ItemName, oItem.ModuleName, oItem.ModuleImageURL))
                Next
            End If
        End If


        If addLorvavex Then
            ValueList = Tools.ListContext()
            For Each Key As String In ValueList.Keys
                ListReturn.Add(New ContextDropDownItem(ValueList(Key), "ZURICONTEXT", Key, "LORVAVEX", "zuriitem.png"))
            Next
        End If

        If addPortal AndAlso processId > 0 Then
            ValueList = DrataVia.ValdaRex.Management.Context.List()
            For Each Key As String In ValueList.Keys
                ListReturn.Add(New ContextDropDownItem(ValueList(Key), "PORTALCONTEXT", Key, "PORTAL", "portalitem.png"))
            Next
        End If


        If addActivities AndAlso processId > 0 Then
            Dim actList = Processo.Configuration.Atividade.List(processId, "", "", Nothing)
            For Each a In actList
                ' The value is the ExecTestPrefix constant followed by the activity Id in
                ' brackets, so activity 12 yields that prefix plus "[12]".
                ListReturn.Add(New ContextDropDownItem(String.Format("{0}[{1}]", WF.Constantes.ExecTestPrefix, a.Id), "ACTIVITYEXEC", a.Nome, "ACTIVITY", "activity.png"))
            Next
        End If

        Return ListReturn
    End Function
End Module
