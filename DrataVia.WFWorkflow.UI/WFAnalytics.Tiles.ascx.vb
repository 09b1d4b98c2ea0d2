' Supports an analytics page whose tiles list processes, groups or users and whose grouping tiles
' show how many listed items fall under each value. Grid deletes read a prefixed, encrypted id
' from each row's hidden field and call the workflow service. Type tiles take their visibility
' from ItemConfig and their count from the analytics list service, keyed by CurrentItemType.
' Grouping entries get counts from dynamic LINQ queries and are reconciled per category against
' TilesNames, which persists between calls. Four grids rewrite date cells to one pattern on Excel
' export.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Linq.Dynamic.Core
Imports Telerik.Web.UI
Imports DrataVia.Objects
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Partial Public Class WFAnalytics
    Inherits ModuleFactory

#Region " Helper Methods "

#Region "Helper Methods"

    ''' <summary>
    ''' A "DEL_" prefix marks a row as deletable, and its decrypted id is sent to the service; other
    ''' rows have "LST_" stripped and are collected for one alert. Two blocked rows give a "a, b"
    ''' list, whose comma selects the plural message "errdelpl"; a single blocked row uses "errdel".
    ''' Returns only the number of delete calls made.
    ''' </summary>
    Private Function DeleteItems(ByRef colletion As GridItemCollection) As Integer
        Dim DeletedItems As Integer
        Dim NoDelete As String = ""
        For Each item As GridItem In colletion
            Dim id As String = CType(item.FindControl("hiddenitemid"), HiddenField).Value
            If id.StartsWith("DEL_") = True Then
                Services.ItemWorkflow.Delete(Encryption.DecNumber(id.Replace("DEL_", "")))
                DeletedItems += 1
            Else
                If NoDelete <> "" Then NoDelete += ", "
                NoDelete &= Encryption.DecNumber(id.Replace("LST_", ""))
            End If
        Next
        If NoDelete.IndexOf(",") <> -1 Then
            ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, pnlAreaTrabalho.GetType(), "ErrorMsg", "alert('" & String.Format(MngGlossary.GetText("errdelpl"), NoDelete) & "')", True)
        ElseIf NoDelete <> "" Then
            ScriptManager.RegisterStartupScript(Me.pnlAreaTrabalho, pnlAreaTrabalho.GetType(), "ErrorMsg", "alert('" & String.Format(MngGlossary.GetText("errdel"), NoDelete) & "')", True)
        End If

        Return DeletedItems
    End Function

    ''' <summary>
    ''' Counts are hidden and every tile is reset before the current type is handled, so at most one
    ''' tile ends up selected with a visible "[n]" count. An unmatched CurrentItemType leaves all
    ''' tiles unselected.
    ''' </summary>
    Private Sub InicializaTiposListagem()

        ProcessTile.Visible = ItemConfig.MostraProcessos
        lblProcessCount.Visible = False
        ResetTile(ProcessTile)
        GroupsTile.Visible = ItemConfig.MostraGrupos
        lblGroupsCount.Visible = False
        ResetTile(GroupsTile)
        UsersTile.Visible = ItemConfig.MostraUsuarios
        lblUsersCount.Visible = False
        ResetTile(UsersTile)

        lblProcess.Text = MngGlossary.GetText("processes")
        lblGroups.Text = MngGlossary.GetText("groups")
        lblUsers.Text = MngGlossary.GetText("users")

        ProcessWM.Text = MngGlossary.GetText("list")
        GroupsWM.Text = MngGlossary.GetText("list")
        UsersWM.Text = MngGlossary.GetText("list")

        Dim totalItems As Integer = 0

        Select Case CurrentItemType
            Case "PROCESSES"
                SelectTile(ProcessTile)
                Dim processItems = Services.Analytics.ListAnalytics.ListProcesses(Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0)
                ' A Nothing result from the service leaves the count at 0, shown as "[0]".
                If Not processItems Is Nothing Then totalItems = processItems.Count
                lblProcessCount.Visible = True
                lblProcessCount.Text = $"[{totalItems}]"
            Case "GROUPS"
                Dim groupItems = Services.Analytics.ListAnalytics.ListRoles(Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0)
                If Not groupItems Is Nothing Then totalItems = groupItems.Count
                SelectTile(GroupsTile)
                lblGroupsCount.Visible = True
                lblGroupsCount.Text = $"[{totalItems}]"
            Case "USERS"
                Dim userItems = Services.Analytics.ListAnalytics.ListUsers(Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0)
                If Not userItems Is Nothing Then totalItems = userItems.Count
                SelectTile(UsersTile)
                lblUsersCount.Visible = True
                lblUsersCount.Text = $"[{totalItems}]"
        End Select
    End Sub

    ''' <summary>
    ''' Returns 0 to 3, one per tile type that ItemConfig enables.
    ''' </summary>
    Private Function CountTypeTiles() As Integer
        Dim countTiles As Integer = 0
        If ItemConfig.MostraProcessos Then
            countTiles += 1
        End If
        If ItemConfig.MostraGrupos Then
            countTiles += 1
        End If
        If ItemConfig.MostraUsuarios Then
            countTiles += 1
        End If
        Return countTiles
    End Function

    Private Sub InicializaAgrupamentos(dataItems As IEnumerable(Of Listagem.ItemAgrupador))
    End Sub

    ''' <summary>
    ''' With isStepName, itemId is converted with CInt to a step id and the label becomes that
    ''' step's name, or "N/A" if no step is found; otherwise the raw value serves as both label and
    ''' value.
    ''' </summary>
    Private Function GetItemAgrupador(itemId As String, dataItems As IEnumerable(Of Listagem.Item), campoAgrupamento As String, isStepName As Boolean) As Listagem.ItemAgrupador
        If isStepName = True Then
            Dim stepName As String = "N/A"
            Dim [step] As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(CInt(itemId))
            If Not [step] Is Nothing Then
                stepName = [step].Nome
            End If
            Return New Listagem.ItemAgrupador("FIELD", stepName, itemId, CountbyProperty(dataItems, campoAgrupamento, itemId), String.Empty)
        Else
            Return New Listagem.ItemAgrupador("FIELD", itemId, itemId, CountbyProperty(dataItems, campoAgrupamento, itemId), String.Empty)
        End If
    End Function

    ''' <summary>
    ''' TilesNames keeps entries across calls so a category's tiles hold their order and don't
    ''' vanish when a value stops appearing. The first call copies the list, and a category not yet
    ''' stored is appended. For a stored category, listagem is rebuilt in stored order. With stored
    ''' A(5), B(3) and new B(2), C(1), the result is A(0), B(2): C is dropped, and A is zeroed in
    ''' place, which also changes the object held in TilesNames.
    ''' </summary>
    Private Sub AjustaListagem(categoria As String, ByRef listagem As List(Of Listagem.ItemAgrupador))
        If TilesNames Is Nothing Then
            TilesNames = New List(Of Listagem.ItemAgrupador)
            For Each tile As Listagem.ItemAgrupador In listagem
                TilesNames.Add(tile)
            Next
        Else
            'nova listagem de itens
            If (Not TilesNames.Where(Function(x) x.Field = categoria.ToUpper Or x.Field = categoria.ToLower).Any) Then
                For Each tile As Listagem.ItemAgrupador In listagem
                    TilesNames.Add(tile)
                Next
            Else
                Dim newList As New List(Of Listagem.ItemAgrupador)
                For Each filterTile In TilesNames.Where(Function(x) x.Field = categoria.ToUpper Or x.Field = categoria.ToLower)
                    If listagem.Contains(filterTile) Then
                        newList.Add(listagem.Where(Function(x) x.Equals(filterTile)).FirstOrDefault)
                    Else
                        filterTile.Total = 0
                        newList.Add(filterTile)
                    End If
                Next
                listagem = newList
            End If
        End If
    End Sub

    ''' <summary>
    ''' ToArray snapshots the matches so entries can be removed from TilesNames inside the loop
    ''' without breaking the enumeration. SetFilter(categoria, Nothing) runs once per removed entry.
    ''' </summary>
    Private Sub LimpaListagem(categoria As String)
        If TilesNames IsNot Nothing AndAlso TilesNames.Where(Function(x) x.Field = categoria.ToUpper Or x.Field = categoria.ToLower).Any Then
            For Each filterTile In TilesNames.Where(Function(x) x.Field = categoria.ToUpper Or x.Field = categoria.ToLower).ToArray
                TilesNames.Remove(filterTile)
                SetFilter(categoria, Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' ProcessoSLAId is compared only when slaProcesso and isBaseSLA are both True; every other
    ''' combination counts by EtapaSLAId.
    ''' </summary>
    Private Function CountSLA(dataItems As IEnumerable(Of Listagem.Item), slaId As Integer, slaProcesso As Boolean, isBaseSLA As Boolean) As Integer
        Dim countItems As Integer
        If slaProcesso = True Then
            If isBaseSLA = True Then
                countItems = (From x In dataItems
                            Where x.ProcessoSLAId.Equals(slaId)
                            Select x).Count
            Else
                countItems = (From x In dataItems
                            Where x.EtapaSLAId.Equals(slaId)
                            Select x).Count
            End If

        Else
            If isBaseSLA = True Then
                countItems = (From x In dataItems
                            Where x.EtapaSLAId.Equals(slaId)
                            Select x).Count
            Else
                countItems = (From x In dataItems
                            Where x.EtapaSLAId.Equals(slaId)
                            Select x).Count
            End If
        End If
        Return countItems
    End Function

    ''' <summary>
    ''' "N/A" counts items whose MarkerValue is null, empty or whitespace; any other value needs an
    ''' exact, case-sensitive match.
    ''' </summary>
    Private Function CountMarkers(dataItems As IEnumerable(Of Listagem.Item), markerValue As String) As Integer
        Dim countItems As Integer
        If markerValue = "N/A" Then
            countItems = (From x In dataItems
                            Where String.IsNullOrWhiteSpace(x.MarkerValue)
                            Select x).Count
        Else
            countItems = (From x In dataItems
                            Where x.MarkerValue.Equals(markerValue)
                            Select x).Count
        End If
        Return countItems
    End Function

    ''' <summary>
    ''' Builds string predicates for System.Linq.Dynamic.Core, so propertyName must be a property of
    ''' Listagem.Item or the query fails when parsed. A blank propertyValue counts items whose
    ''' property is blank.
    ''' </summary>
    Private Function CountbyProperty(dataItems As IEnumerable(Of Listagem.Item), propertyName As String, propertyValue As String) As Integer
        Dim items As Integer
        If String.IsNullOrWhiteSpace(propertyValue) Then
            items = dataItems.AsQueryable.Where($"String.IsNullOrWhiteSpace({propertyName})").Count
        Else
            Select Case propertyName
                Case "ItemId",
                     "ItemOrigem",
                     "ItemWorkflowId",
                     "ItemProcessoId",
                     "StepStart",
                     "StartDate",
                     "Decisoes",
                     "DeadlineProcesso",
                     "DeadlineEtapa"
                    ' These fields are treated as unique per item, so the count is fixed at 1
                    ' without querying.
                    items = 1
                Case "EtapaId",
                     "IdProcesso",
                     "PrioridadeInt",
                     "UserPriority",
                     "OwnerId",
                     "SLAProcesso",
                     "SLAEtapa",
                     "ReadOnly",
                     "Finalizado"
                    ' Numeric and boolean fields are compared unquoted, e.g. ("PrioridadeInt",
                    ' "3") becomes PrioridadeInt=3.
                    items = dataItems.AsQueryable.Where($"{propertyName}={propertyValue}").Count

                Case Else
                    ' Other fields are compared as string literals, e.g. ("MarkerValue", "Red")
                    ' becomes MarkerValue="Red".
                    items = dataItems.AsQueryable.Where($"{propertyName}=""{propertyValue}""").Count
            End Select
        End If

        Return items
    End Function


#End Region
#End Region

    Private Sub grdRoles_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdRoles.ExportCellFormatting
        Dim oDate As System.DateTime
        ' Cells that are missing, blank, or hold the "&nbsp" placeholder are skipped. Text is
        ' parsed with the server's current culture and rewritten in one fixed 24-hour pattern,
        ' e.g. 14:07 becomes 14:07:00.
        If (Not String.IsNullOrEmpty(e.Cell?.Text.Trim()) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso System.DateTime.TryParse(e.Cell.Text, oDate)) Then
            ' mso-number-format is a style Excel reads from exported HTML cells to decide how the
            ' value is displayed.
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = oDate.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    ''' <summary>
    ''' Role-users export applies the same date check and rewrite as the roles grid.
    ''' </summary>
    Private Sub grdRoleUsers_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdRoleUsers.ExportCellFormatting
        Dim oDate As System.DateTime
        If (Not String.IsNullOrEmpty(e.Cell?.Text.Trim()) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso System.DateTime.TryParse(e.Cell.Text, oDate)) Then
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = oDate.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    ''' <summary>
    ''' User-requests export normalizes date cells the same way.
    ''' </summary>
    Private Sub grdUserRequests_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdUserRequests.ExportCellFormatting
        Dim oDate As System.DateTime
        If (Not String.IsNullOrEmpty(e.Cell?.Text.Trim()) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso System.DateTime.TryParse(e.Cell.Text, oDate)) Then
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = oDate.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    ''' <summary>
    ''' Users export normalizes date cells the same way.
    ''' </summary>
    Private Sub grdUsers_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdUsers.ExportCellFormatting
        Dim oDate As System.DateTime
        If (Not String.IsNullOrEmpty(e.Cell?.Text.Trim()) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso System.DateTime.TryParse(e.Cell.Text, oDate)) Then
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = oDate.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

End Class
