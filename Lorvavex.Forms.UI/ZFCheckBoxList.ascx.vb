' A check box list form control that finds its enclosing IFormModule by walking up the parent
' chain and reads its configuration from that module by its own ID. Values go in and out as
' strings joined with "þ", made from either the selected values or the selected texts.
' SetupControl fills the list from the configured collection and data sources, and
' UpdateDataSourceValues reloads it and reapplies the default. A hidden text box holds the
' selected values and, at PreRender, receives the client IDs that the client-side validator script
' uses.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Enumerations
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Toolbox
Imports Lorvavex.Forms.Toolbox.ControlDefinitions
Imports Lorvavex.Forms.Toolbox.ServerControls

Public Class ZFCheckBoxList
    Inherits UserControl
    Implements IFormControl

    Private _FormControl As IFormModule = Nothing
    Private _ControlConfig As ZCheckBoxList.Configuration

    Public Event ControlChanged(sender As Control, newvalue As Object) Implements IFormControl.ControlChanged

#Region "Properties"

    ''' <summary>
    ''' Stops at the first ancestor implementing IFormModule; if there is none, the result is
    ''' Nothing and the walk repeats on every access.
    ''' </summary>
    Private ReadOnly Property FormControl As IFormModule
        Get
            If _FormControl Is Nothing Then
                Dim parentControl As Control = Me.Parent
                While Not (parentControl Is Nothing)
                    If TypeOf parentControl Is IFormModule Then Exit While
                    parentControl = parentControl.Parent
                End While
                _FormControl = CType(parentControl, IFormModule)
            End If
            Return _FormControl
        End Get
    End Property

    Private ReadOnly Property ControlConfig As ZCheckBoxList.Configuration
        Get
            ' Looked up once by this control's ID and cached for the rest of the request.
            If _ControlConfig Is Nothing Then _ControlConfig = CType(FormControl.GetControlConfig(Me.ID), ZCheckBoxList.Configuration)
            Return _ControlConfig
        End Get
    End Property

    Public Property ControlValue As Object Implements IFormControl.ControlValue
        Get
            Return GetControlValue("value")
        End Get
        Set(ByVal value As Object)
            ' SetControlValue only selects when its two types normalize alike, so a SelectBy of
            ' text selects nothing here. The second call then matches by value, e.g. SelectBy
            ' "text" with value "1" selects the item whose Value is "1".
            SetControlValue(CStr(value), ControlConfig.SelectBy, "value")
            If String.IsNullOrWhiteSpace(GetControlValue("value")) AndAlso Not String.IsNullOrWhiteSpace(CStr(value)) Then SetControlValue(CStr(value), "value", "value")
        End Set
    End Property

    Public Property ControlText As String Implements IFormControl.ControlText
        Get
            Return GetControlValue("text")
        End Get
        Set(ByVal value As String)
            ' Selection happens only when SelectBy normalizes to the text type; otherwise the list
            ' is just cleared.
            SetControlValue(value, ControlConfig.SelectBy, "text")
        End Set
    End Property

    Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
        Get
            Return pnlControl.Enabled
        End Get
    End Property

#End Region

#Region "Interface"

    Public Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
        pnlControl.SetControlCSS(cssClass)
    End Sub

    Public Sub SetAutoPostback(ByVal enabled As Boolean) Implements IFormControl.SetAutoPostback
        chkList.AutoPostBack = enabled
    End Sub

    Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
        pnlControl.SetControlAtt(attributeName, attributeValue)
    End Sub

    Public Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        pnlControl.Enabled = isEnabled
        chkList.Enabled = isEnabled
    End Sub

#End Region

#Region "Events"

    Private Sub ZFCheckBoxList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkList.SelectedIndexChanged
        ' Keeps the hidden field in step with the postback selection before listeners see the new
        ' "þ"-joined value.
        Dim newValue As String = GetControlValue("value")
        hiddenSelectedValues.Text = newValue
        RaiseEvent ControlChanged(Me, newValue)
    End Sub

    Private Sub ZFCheckBoxList_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Lets client script locate the rendered panel and list from the hidden field.
        hiddenSelectedValues.SetControlAtt("vlControlName", pnlControl.ClientID)
        hiddenSelectedValues.SetControlAtt("vlControlSelector", chkList.ClientID)
    End Sub

#End Region

    Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl

        pnlControl.SetTooltip(ControlConfig.ToolTip)
        pnlControl.CheckDefaultVisibility(ControlConfig.DefaultVisibility)

        ConfigureLayout()

        ' Items load only into an empty list, so a filled list, including items inserted by
        ' SetControlValue, is left as is.
        If IsListEmpty() Then
            Dim newItems As IEnumerable(Of ControlConfig.CollectionItem) = FormControl.GetDataSourceCollection(ControlConfig.ItemTextDataSource, ControlConfig.ItemValueDataSource, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue)
            chkList.LoadItems(ControlConfig.Collection, newItems, ControlConfig.Sorted, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue, False, False)
        End If

        chkList.Attributes.Add("onchange", "UpdateCBLValidator(this);")
    End Sub

    Private Function IsListEmpty() As Boolean
        Return chkList.Items.Count = 0
    End Function

    ''' <summary>
    ''' Returns the selected texts when searchType normalizes to "Text" and the selected values for
    ''' any other type, joined with "þ" in list order; e.g. selected items with values 1 and 2 give
    ''' "1þ2", and no selection gives an empty string.
    ''' </summary>
    Private Function GetControlValue(searchType As String) As String
        searchType = searchType.GetValidType()
        If searchType = "Text" Then
            Dim tmpString As IEnumerable(Of String) = chkList.Items.Cast(Of Object)().Where(Function(i) (CType(i, ListItem).Selected)).Select(Function(i) (CType(i, ListItem).Text))
            If tmpString IsNot Nothing AndAlso tmpString.Any Then Return String.Join("þ", tmpString)
        Else
            Dim tmpString As IEnumerable(Of String) = chkList.Items.Cast(Of Object)().Where(Function(i) (CType(i, ListItem).Selected)).Select(Function(i) (CType(i, ListItem).Value))
            If tmpString IsNot Nothing AndAlso tmpString.Any Then Return String.Join("þ", tmpString)
        End If
        Return String.Empty
    End Function

    Private Sub SetControlValue(newvalue As String, searchType As String, execType As String)
        ' The selection is always cleared first, so every call replaces the selection rather than
        ' adding to it.
        chkList.ClearSelection()
        If String.IsNullOrWhiteSpace(newvalue) Then
            hiddenSelectedValues.Text = String.Empty
            Exit Sub
        End If
        searchType = searchType.GetValidType()
        execType = execType.GetValidType()


        ' The search type and the exec type must normalize alike, or nothing is selected.
        If searchType.Equals(execType, StringComparison.OrdinalIgnoreCase) AndAlso Not GetControlValue(searchType).Equals(newvalue) Then
            ' Each part from GetValuesList is matched case-insensitively against item text or
            ' value, and the first match is selected.
            For Each s In newvalue.GetValuesList(False, Nothing)
                Dim item As ListItem
                If searchType = "Text" Then
                    item = chkList.Items.Cast(Of Object)().Where(Function(i) (CType(i, ListItem).Text.Equals(s, StringComparison.OrdinalIgnoreCase))).Select(Function(i) (CType(i, ListItem))).FirstOrDefault
                Else
                    item = chkList.Items.Cast(Of Object)().Where(Function(i) (CType(i, ListItem).Value.Equals(s, StringComparison.OrdinalIgnoreCase))).Select(Function(i) (CType(i, ListItem))).FirstOrDefault
                End If
                If item Is Nothing Then
                    ' A part with no matching item is inserted at the top, already selected, with
                    ' that part as both its text and value. For example, "Xþ1" where only value 1
                    ' exists adds X at index 0 and selects both.
                    chkList.Items.Insert(0, New ListItem(s, s) With {.Selected = True})
                Else
                    item.Selected = True
                End If
            Next
            hiddenSelectedValues.Text = GetControlValue("value")
        End If
    End Sub

    Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues

        ' This is a substring test, so a dsName of "Cust" also matches a source named "Customers".
        If Not String.IsNullOrWhiteSpace(ControlConfig.ItemValueDataSource) AndAlso ControlConfig.ItemValueDataSource.Contains(dsName) Then
            Dim newItems As IEnumerable(Of ControlConfig.CollectionItem) = FormControl.GetDataSourceCollection(ControlConfig.ItemTextDataSource, ControlConfig.ItemValueDataSource, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue)
            chkList.LoadItems(ControlConfig.Collection, newItems, ControlConfig.Sorted, ControlConfig.FilterDistinctText, ControlConfig.FilterDistinctValue, False, False)
        End If

        If Not String.IsNullOrWhiteSpace(ControlConfig.DefaultValue) Then
            ' Passing SelectBy as both types means the types always agree, so the resolved default
            ' value is matched by the configured field.
            SetControlValue(CStr(FormControl.GetDataSourceValue(ControlConfig.DefaultValue)), ControlConfig.SelectBy, ControlConfig.SelectBy)
        End If

    End Sub

    Private Sub ConfigureLayout()
        chkList.RepeatLayout = RepeatLayout.Table

        ' Grid mode always stacks items vertically. Otherwise the layout is horizontal when the
        ' runtime config type has no RepeatDirection property or that property is "Horizontal".
        If FormControl.IsGridMode Then
            chkList.RepeatDirection = RepeatDirection.Vertical
        Else
            chkList.RepeatDirection = If(ControlConfig.GetType().GetProperty("RepeatDirection") Is Nothing OrElse ControlConfig.RepeatDirection = "Horizontal", RepeatDirection.Horizontal, RepeatDirection.Vertical)
        End If

        ' A non-numeric column count becomes 0, which puts no limit on the number of columns.
        chkList.RepeatColumns = If(IsNumeric(ControlConfig.RepeatColums), ControlConfig.RepeatColums, 0)
    End Sub

End Class
