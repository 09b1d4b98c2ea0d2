' Extension helpers for ASP.NET list controls, compiled only when NETFRAMEWORK is defined.
' SetControlValue normalizes its search mode through GetValidType, then selects an item by value
' or text, inserting the value as a new top item when nothing matches. LoadItems merges two item
' collections, optionally sorts and de-duplicates them through DistinctItems, and adds an optional
' select prompt first. It then reconciles the control's current items against that list instead of
' rebuilding it.
Imports System.Runtime.CompilerServices
#If NETFRAMEWORK Then
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Management


Namespace ServerControls

    Public Module ListControlExtensions

#Region "Base Properties"

        <Extension()>
        Public Sub SetControlValue(baselist As ListControl, newvalue As String, searchType As String, execType As String)
            ' Both arguments are reduced to exactly "Value" or "Text", so the case-sensitive
            ' Equals("Value") checks below are reliable.
            searchType = GetValidType(searchType)
            execType = GetValidType(execType)

            ' When the two modes differ, the method changes nothing. For example, "value" with
            ' "text" returns without touching the selection.
            If searchType.Equals(execType, StringComparison.OrdinalIgnoreCase) Then
                ' Returns early if the current selection already matches, compared
                ' case-insensitively, so an unchanged value keeps its selection.
                If Not baselist.SelectedItem Is Nothing Then
                    If searchType.Equals("Value") Then
                        If baselist.SelectedItem.Value.Equals(newvalue, StringComparison.OrdinalIgnoreCase) Then Exit Sub
                    Else
                        If baselist.SelectedItem.Text.Equals(newvalue, StringComparison.OrdinalIgnoreCase) Then Exit Sub
                    End If
                End If

                ' A matching existing item becomes the only selected item.
                If searchType.Equals("Value") Then
                    If Not baselist.Items.FindByValue(newvalue) Is Nothing Then
                        baselist.ClearSelection()
                        baselist.Items.FindByValue(newvalue).Selected = True
                        Exit Sub
                    End If
                Else
                    If Not baselist.Items.FindByText(newvalue) Is Nothing Then
                        baselist.ClearSelection()
                        baselist.Items.FindByText(newvalue).Selected = True
                        Exit Sub
                    End If
                End If

                ' With no match, blank input only clears the selection. Otherwise a ListItem with
                ' text and value both set to newvalue is inserted at index 0 and selected by
                ' value, even in text mode. For example, text "Other" becomes
                ' ListItem("Other","Other") at the top. Because it sits at index 0, FindByValue
                ' returns the new item first.
                If String.IsNullOrWhiteSpace(newvalue) Then
                    baselist.ClearSelection()
                Else
                    baselist.Items.Insert(0, New ListItem(newvalue, newvalue))
                    baselist.ClearSelection()
                    baselist.Items.FindByValue(newvalue).Selected = True
                End If
            End If
        End Sub

        <Extension()>
        Public Function GetValidType(baseType As String) As String
            ' Blank input and any unrecognized word map to "Value". For example, " TEXT " maps to
            ' "Text" and "id" maps to "Value".
            If String.IsNullOrWhiteSpace(baseType) Then
                Return "Value"
            Else
                If baseType.ToLower().Trim().Equals("value") Then Return "Value"
                If baseType.ToLower().Trim().Equals("text") Then Return "Text"
            End If

            Return "Value"
        End Function

        <Extension()>
        Public Sub SetTooltip(baselist As ListControl, ttpText As String)
            ' A blank tooltip is skipped and leaves any existing title attribute in place.
            If Not String.IsNullOrWhiteSpace(ttpText) Then baselist.Attributes.Add("title", ttpText)
        End Sub


        ''' <summary>
        ''' The final item order is the prompt, then baseCollection items, then dsCollection items,
        ''' after the optional sort and distinct passes.
        ''' </summary>
        <Extension()>
        Public Sub LoadItems(ByVal baselist As ListControl, baseCollection As IEnumerable(Of Structs.ControlConfig.CollectionItem), dsCollection As IEnumerable(Of Structs.ControlConfig.CollectionItem), isSorted As Boolean, distinctText As Boolean, distictValue As Boolean, addSelect As Boolean, isRequired As Boolean)
            Dim baseItemList As New List(Of ListItem)

            ' The prompt goes into baseItemList before the data items, so the later sort never
            ' moves it.
            If addSelect Then
                baseItemList.Add(New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("T103"), "")) ' add SELECT Element
            End If

            Dim itemList As New List(Of Structs.ControlConfig.CollectionItem)

            ' ToList makes a new list, so AddRange below does not change the caller's
            ' baseCollection.
            If Not baseCollection Is Nothing AndAlso baseCollection.Any Then itemList = baseCollection.ToList
            If Not dsCollection Is Nothing AndAlso dsCollection.Any Then itemList.AddRange(dsCollection)

            ' When neither source has items, the control is emptied and the method returns before
            ' the prompt is ever added.
            If Not itemList?.Any Then  'Avoid clear list if no new items
                baselist.Items.Clear()

                Exit Sub
            End If


            ' The distinct passes run after sorting, so the first item per key in sorted order is
            ' the one kept.
            If isSorted Then itemList = itemList.OrderBy(Function(x) x.ItemText).ToList 'Sort List
            If distinctText Then itemList = DistinctItems(itemList, "Text") ' Distinct AFTER sort list 
            If distictValue Then itemList = DistinctItems(itemList, "Value") ' Distinct AFTER sort list 

            For Each itm As Structs.ControlConfig.CollectionItem In itemList  'Add items
                baseItemList.Add(New ListItem(itm.ItemText, itm.ItemValue))
            Next

            ' ListItem equality compares both Text and Value. Existing items absent from the new
            ' list are removed, and new ones are appended at the end. Surviving items keep their
            ' position and selection. For example, existing [A,B] and new [B,C] give [B,C], while
            ' existing [B] and new [A,B] give [B,A].
            If baselist.Items.Count > 0 Then
                ' ToArray takes a snapshot, so removing items does not disturb the loop over the
                ' live collection.
                For Each li As ListItem In baselist.Items.Cast(Of Object).ToArray
                    If Not baseItemList.Contains(li) Then baselist.Items.Remove(li)
                Next

                For Each itm As ListItem In baseItemList
                    If Not baselist.Items.Contains(itm) Then baselist.Items.Add(itm)
                Next
            Else
                baselist.Items.AddRange(baseItemList.ToArray)
            End If
        End Sub

        ''' <summary>
        ''' RepeatLayout is always set to Table, and columns is passed straight to RepeatColumns.
        ''' </summary>
        <Extension()>
        Public Sub SetupLayout(ByVal baseControl As RadioButtonList, ByVal cssClass As String, ByVal rptDir As RepeatDirection, ByVal columns As Integer)
            baseControl.CssClass = cssClass
            baseControl.RepeatLayout = RepeatLayout.Table
            baseControl.RepeatDirection = rptDir
            baseControl.RepeatColumns = columns
        End Sub


        ''' <summary>
        ''' Any type other than "Text" keys on ItemValue. For each distinct key, the first item with
        ''' that key in the list is kept, copying only ItemText and ItemValue. For example,
        ''' [(A,1),(B,1),(A,2)] by value gives [(A,1),(A,2)].
        ''' </summary>
        Private Function DistinctItems(list As List(Of Structs.ControlConfig.CollectionItem), type As String) As List(Of Structs.ControlConfig.CollectionItem)
            Dim ci As New List(Of Structs.ControlConfig.CollectionItem)

            Dim distinctList As IEnumerable(Of String)

            If type <> "Text" Then
                distinctList = (From x In list).Select(Function(x) x.ItemValue).Distinct
            Else
                distinctList = (From x In list).Select(Function(x) x.ItemText).Distinct
            End If

            For Each itm As String In distinctList
                Dim val As String = itm

                Dim newitem As Structs.ControlConfig.CollectionItem

                ' Each key came from the list itself, so this lookup always finds a match.
                If type = "Text" Then
                    newitem = list.FirstOrDefault(Function(x) x.ItemText = val)
                Else
                    newitem = list.FirstOrDefault(Function(x) x.ItemValue = val)
                End If

                ci.Add(New Structs.ControlConfig.CollectionItem With {.ItemText = newitem.ItemText, .ItemValue = newitem.ItemValue})
            Next


            Return ci
        End Function

#End Region
    End Module

End Namespace


#End If
