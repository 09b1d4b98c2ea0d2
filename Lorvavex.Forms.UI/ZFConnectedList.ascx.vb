' Server-side code for a two-list picker in which the items moved from the left RadListBox to the
' right one are the control's selection, read and written as a semicolon-joined string of item
' values or texts. The nearest IFormModule ancestor supplies the configuration and the data-source
' items. SetupControl fills the left list when both lists are empty, and UpdateDataSourceValues
' refreshes the items and applies a default. Applying a value first moves every selected item back
' to the left and then moves the matching items right. The hidden field is rewritten with the
' joined values when a selection is applied or transferred, and PreRender adds the client IDs that
' script reads from it.
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox
Imports Lorvavex.Forms.Toolbox.ControlDefinitions.ZConnectedLists
Imports Lorvavex.Forms.Toolbox.ServerControls
Imports Lorvavex.Forms.Toolbox.Utils

Public Class ZFConnectedList
    Inherits System.Web.UI.UserControl
    Implements IFormControl

#Region "Properties"
    ''' <summary>
    ''' Cache of the nearest IFormModule ancestor, filled by FormControl on first successful read.
    ''' </summary>
    Dim _FormControl As IFormModule = Nothing
    ''' <summary>
    ''' Configuration fetched once from the form module by this control's ID, through ControlConfig.
    ''' </summary>
    Private _ControlConfig As ControlDefinitions.ZConnectedLists.Configuration
#End Region

#Region "IFormControl properties"
    ''' <summary>
    ''' Campo obtem e configura o valor especifico do controle.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Para indicar s o valor de ser recuperado ou configurado é atribuido os valores respectivamente:
    ''' text para o texto
    '''    ou
    ''' value para o valor
    ''' </remarks>
    Public Property ControlValue As Object Implements IFormControl.ControlValue
        Get
            ' Joins the right-list item values with ";", e.g. items with values 1 and 2 give
            ' "1;2"; an empty right list gives an empty string.
            Return GetControlValue("value")
        End Get
        Set(value As Object)
            ' Matches items only when SelectBy resolves to the same type as "value"; the call
            ' clears the current selection before it tries.
            SetControlValue(value, ControlConfig.SelectBy, "value")

            ' If nothing ended up selected, matching is retried by value. Example: SelectBy is
            ' text and the value is "2;5", so the first call only clears and this call moves the
            ' items with values 2 and 5 to the right.
            If String.IsNullOrWhiteSpace(GetControlValue("value")) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                SetControlValue(value, "value", "value")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Campo obtem algum texto relacionado ao controle ou insere algum texto no controle
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ControlText As String Implements IFormControl.ControlText
        Get
            Return GetControlValue("text")
        End Get
        Set(ByVal value As String)
            ' Takes effect only when SelectBy resolves to the same type as "text"; otherwise the
            ' call just moves the selected items back to the left.
            SetControlValue(value, ControlConfig.SelectBy, "text")
        End Set
    End Property

    ''' <summary>
    ''' Identifica os eventos do controle para tornar-se visivél ao LorvavexForms
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ControlChanged As IFormControl.ControlChangedEventHandler Implements IFormControl.ControlChanged

    Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
        Get
            ' Read from the panel, which ToggleEnabled keeps in step with both lists.
            Return pnlControl.Enabled
        End Get
    End Property

#End Region

#Region "IFormControl subs"
    Sub SetControlClass(ByVal cssClass As String) Implements IFormControl.SetControlClass
        pnlControl.SetControlCSS(cssClass)
    End Sub

    Sub SetAutoPostback(ByVal enabled As Boolean) Implements IFormControl.SetAutoPostback
        ' Only the left list's transfer setting is changed.
        selLeft.AutoPostBackOnTransfer = enabled
    End Sub

    Sub SetControlAttribute(ByVal attributeName As String, ByVal attributeValue As String) Implements IFormControl.SetControlAttribute
        pnlControl.SetControlAtt(attributeName, attributeValue)
    End Sub

    Sub ToggleEnabled(ByVal isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        pnlControl.Enabled = isEnabled
        selLeft.Enabled = isEnabled
        selRight.Enabled = isEnabled

        If Not isEnabled Then
            ' The attribute puts the disabled state into the panel's rendered markup, alongside
            ' the server-side Enabled flags.
            pnlControl.Attributes.Add("disabled", "disabled")
        Else
            pnlControl.Attributes.Remove("disabled")
        End If
    End Sub

#End Region

#Region "IFormControl Events"
    Private Sub selRight_Transferred(sender As Object, e As Telerik.Web.UI.RadListBoxTransferredEventArgs) Handles selRight.Transferred
        ' The value is recomputed from the whole right list, so the hidden field and the event
        ' carry the full current selection, not only the moved items.
        Dim newRightListValue = CType(Me.GetControlValue("value"), String)
        Me.hiddenSelectedValues.Text = newRightListValue
        RaiseEvent ControlChanged(Me, newRightListValue)
    End Sub
#End Region

#Region "Subs & Functions"
    Private ReadOnly Property FormControl As IFormModule
        Get
            If _FormControl Is Nothing Then
                ' The search starts at the parent, so this control itself is never taken as the
                ' form module.
                Dim _control As System.Web.UI.Control = Me.Parent

                Do While _control IsNot Nothing AndAlso Not TypeOf _control Is IFormModule
                    _control = _control.Parent
                Loop

                ' If no ancestor implements IFormModule, the loop ends on Nothing, the field stays
                ' Nothing and the walk repeats on the next read.
                _FormControl = CType(_control, IFormModule)
            End If

            Return _FormControl
        End Get
    End Property

    Private ReadOnly Property ControlConfig() As Configuration
        Get
            If _ControlConfig Is Nothing Then
                ' Relies on Me.ID matching the key under which the form module holds this
                ' control's configuration.
                _ControlConfig = FormControl.GetControlConfig(Me.ID)
            End If

            Return _ControlConfig
        End Get
    End Property

    ''' <summary>
    ''' Configuração inicial do controle
    ''' </summary>
    ''' <param name="isFormPostback"></param>
    ''' <remarks></remarks>
    Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
        pnlControl.SetTooltip(ControlConfig.ToolTip)

        pnlControl.CheckDefaultVisibility(ControlConfig.DefaultVisibility)

        ' Both lists empty means items were never loaded or the source gave none; otherwise the
        ' existing items and selection are kept.
        If IsListEmpty() Then LoadListItems()
        selLeft.OnClientTransferred = "ZFACCLSelected"

    End Sub

    Private Function IsListEmpty() As Boolean
        Return (selLeft.Items.Count = 0 AndAlso selRight.Items.Count = 0)
    End Function

    Private Function GetControlValue(ByVal searchType As String) As String
        ' The result of GetValidType is compared with "Text"; any other result joins values.
        searchType = searchType.GetValidType

        If selRight.Items.Count > 0 Then
            If searchType = "Text" Then
                GetControlValue = String.Join(";", selRight.Items.Select(Function(i) i.Text))
            Else
                GetControlValue = String.Join(";", selRight.Items.Select(Function(i) i.Value))
            End If
        Else
            GetControlValue = String.Empty
        End If

    End Function

    ''' <summary>
    ''' Sets a value at the control x value based on ControlSelection Config
    ''' </summary>
    ''' <param name="newvalue"></param>
    ''' <remarks></remarks>
    Private Sub SetControlValue(ByVal newvalue As String, ByVal searchType As String, ByVal execType As String)

        ' Each call starts by returning every selected item to the left, so a new value replaces
        ' the selection rather than adding to it.
        Me.ResetSelected()

        If String.IsNullOrWhiteSpace(newvalue) Then
            hiddenSelectedValues.Text = String.Empty
            Return
        End If

        searchType = searchType.GetValidType
        execType = execType.GetValidType

        ' Runs only when both types agree; segments match case-insensitively, and empty segments
        ' from ";;" or a trailing ";" are skipped.
        If searchType.Equals(execType, StringComparison.OrdinalIgnoreCase) AndAlso Not Me.GetControlValue(searchType).Equals(newvalue) Then
            Dim values = newvalue.Split(";"c)

            For index As Integer = 0 To values.Length - 1

                Dim value As String = values(index)

                If Not String.IsNullOrWhiteSpace(value) Then
                    Dim specialItem As Telerik.Web.UI.RadListBoxItem

                    If searchType = "Text" Then
                        ' Takes the first left item whose text matches the segment.
                        specialItem = (selLeft.Items.Where(Function(i As Telerik.Web.UI.RadListBoxItem) i.Text.Equals(value, StringComparison.OrdinalIgnoreCase)).Select(Function(i) i).FirstOrDefault)
                    Else
                        specialItem = (selLeft.Items.Where(Function(i As Telerik.Web.UI.RadListBoxItem) i.Value.Equals(value, StringComparison.OrdinalIgnoreCase)).Select(Function(i) i).FirstOrDefault)
                    End If

                    'SE a coluna não existir no banco de dados, inclui
                    If specialItem Is Nothing Then
                        ' An unmatched segment is still selected, as a new item whose text and
                        ' value are both the segment. Example: "A;Z" with only A on the left moves
                        ' A and creates Z.
                        selRight.Items.Add(New RadListBoxItem(value, value))

                    Else
                        selLeft.Items.Remove(specialItem)
                        selRight.Items.Add(specialItem)
                    End If

                End If

            Next
            ' The hidden field is refreshed only on this path or on the empty-value path above.
            hiddenSelectedValues.Text = Me.GetControlValue("value")
        End If

    End Sub

    ''' <summary>
    ''' Iten de para opção
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetSelected()
        If selRight.Items.Count > 0 Then
            ' Walks backwards so each removal leaves the unvisited lower indices in place; the
            ' items are appended to the left list in reverse order.
            For i = selRight.Items.Count - 1 To 0 Step -1
                selLeft.Items.Add(selRight.Items(i))
                selRight.Items.Remove(selRight.Items(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Carrega o item de para campo ou fonte de dados
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
        ' A substring test, so a dsName that appears anywhere in the configured name also triggers
        ' a reload.
        If Not String.IsNullOrWhiteSpace(ControlConfig.ItemValueDataSource) AndAlso ControlConfig.ItemValueDataSource.Contains(dsName) Then
            LoadListItems()
        End If

        If Not String.IsNullOrWhiteSpace(ControlConfig.DefaultValue) Then
            ' SelectBy is passed as both types so the type check in SetControlValue passes; the
            ' default is first resolved through the form module.
            SetControlValue(FormControl.GetDataSourceValue(ControlConfig.DefaultValue), ControlConfig.SelectBy, ControlConfig.SelectBy)
        End If
    End Sub

    ''' <summary>
    ''' Carrega o itens no controle de seleção  esquerda DualList
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadListItems()
        ' Raw items from the configured text and value data sources; LoadItems fills a new
        ' CheckBoxList that serves only as the item source below.
        Dim valuesToCompare = FormControl.GetDataSourceCollection(ControlConfig.ItemTextDataSource, ControlConfig.ItemValueDataSource, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue)
        Dim newListCollection = New System.Web.UI.WebControls.CheckBoxList
        newListCollection.LoadItems(ControlConfig.Collection, valuesToCompare, ControlConfig.Sorted, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue, False, ControlConfig.Obrigatorio)
        If newListCollection.Items.Count > 0 Then
            ' The merge path keeps the existing items and selection and only removes stale items
            ' and adds new ones.
            If selLeft.Items?.Any OrElse selRight.Items?.Any Then
                Dim listItems As New Dictionary(Of String, RadListBoxItem)
                'Gets all the current RadListBox items left and right 
                For Each i As RadListBoxItem In Me.selLeft.Items
                    ' Keyed by value with the left list read first, so when both lists hold the
                    ' same value the dictionary keeps the left item; keys compare
                    ' case-sensitively.
                    If Not listItems.ContainsKey(i.Value) Then listItems.Add(i.Value, i)
                Next

                For Each i As RadListBoxItem In selRight.Items
                    If Not listItems.ContainsKey(i.Value) Then listItems.Add(i.Value, i)
                Next

                'Removing invalid values (giving preference to the right list above the left list)
                For Each i As String In listItems.Keys

                    Dim valueToSelect = i
                    ' An item is kept if the new collection has its value, ignoring case. Example:
                    ' left {A,B}, right {C}, new {A,C,D}: B is removed, C stays selected and D is
                    ' added to the left.
                    If Not newListCollection.Items.Cast(Of Object).Where(Function(c As System.Web.UI.WebControls.ListItem) c.Value.Equals(valueToSelect, StringComparison.OrdinalIgnoreCase)).Select(Function(c) c).Any Then

                        ' Removes the stored item from whichever list holds it.
                        If selLeft.Items.Contains(listItems(i)) Then
                            selLeft.Items.Remove(listItems(i))
                        Else
                            selRight.Items.Remove(listItems(i))
                        End If

                    End If
                Next

                'Adding new values
                For Each i As System.Web.UI.WebControls.ListItem In newListCollection.Items
                    ' This check uses the case-sensitive dictionary keys, unlike the removal
                    ' check, so a value differing only in case from an existing one is added
                    ' again.
                    If Not listItems.ContainsKey(i.Value) Then
                        'New items are added in the left list because they are not yet selected
                        selLeft.Items.Add(New RadListBoxItem(i.Text, i.Value))
                    End If
                Next
            Else
                'First load
                For Each i As System.Web.UI.WebControls.ListItem In newListCollection.Items
                    ' On first load every item starts unselected in the left list.
                    selLeft.Items.Add(New RadListBoxItem(i.Text, i.Value))
                Next
            End If
        Else
            'The datasource resulted in an empty list
            selLeft.Items.Clear()
            ' An empty source result drops the selection as well as the available items.
            selRight.Items.Clear()
        End If
    End Sub

#End Region

    Private Sub ZFConnectedList_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Writes the client IDs of the panel and the left list as attributes on the hidden field,
        ' so client script can find them from it.
        Me.hiddenSelectedValues.SetControlAtt("vlControlName", Me.pnlControl.ClientID)
        Me.hiddenSelectedValues.SetControlAtt("vlControlSelector", Me.selLeft.ClientID)
    End Sub

End Class
