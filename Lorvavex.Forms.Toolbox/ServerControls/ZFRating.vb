' Rating control built on a radio-button list: items come from the configuration and data sources
' of the nearest IFormModule ancestor, and the list is always laid out horizontally in "rating"
' style. SetupControl loads an empty list and then applies the layout; UpdateDataSourceValues
' reloads items for a matching data source and reapplies the default value. Unlike
' ZFRadioButtonList, it passes False for both trailing LoadItems arguments instead of using
' Obrigatorio, and it has no grid-mode branch.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Toolbox.ControlDefinitions.ZRating

Namespace ServerControls
    Public Class ZFRating : Inherits RadioButtonList : Implements IFormControl
        Private _FormControl As IFormModule = Nothing
        Private _ControlConfig As Configuration
#Region "Properties"

        ''' <summary>
        ''' Caches the nearest IFormModule ancestor found through Parent; when none is found,
        ''' Nothing is cached, so the search repeats on each access.
        ''' </summary>
        Private ReadOnly Property FormControl As IFormModule
            Get
                If _FormControl Is Nothing Then
                    Dim p As Control = Me.Parent
                    Do Until p Is Nothing OrElse TypeOf p Is IFormModule
                        p = p.Parent
                    Loop

                    _FormControl = p
                End If

                Return _FormControl
            End Get
        End Property

        ''' <summary>
        ''' Fetched once by Me.ID and reused, so the control must have its ID and be in the page
        ''' tree before first access.
        ''' </summary>
        Private ReadOnly Property ControlConfig As Configuration
            Get
                If _ControlConfig Is Nothing Then
                    _ControlConfig = FormControl.GetControlConfig(Me.ID)
                End If

                Return _ControlConfig
            End Get
        End Property

        Property ControlValue As Object Implements IFormControl.ControlValue
            Set(value As Object)
                ' Selects by the configured SelectBy mode, then retries with the "value" mode when
                ' nothing got selected and the input is not blank.
                Me.SetControlValue(value, Me.ControlConfig.SelectBy, "value")

                If String.IsNullOrWhiteSpace(Me.SelectedValue) AndAlso
                        Not String.IsNullOrWhiteSpace(value) Then

                    Me.SetControlValue(value, "value", "value")
                End If
            End Set
            Get
                Return Me.SelectedValue
            End Get
        End Property
        Property ControlText As String Implements IFormControl.ControlText
            Set(value As String)
                Me.SetControlValue(value, Me.ControlConfig.SelectBy, "text")
            End Set
            Get
                Return If(Me.SelectedItem Is Nothing, String.Empty, Me.SelectedItem.Text)
            End Get
        End Property

        Private ReadOnly Property IsEnabled As Boolean Implements IFormControl.IsEnabled
            Get
                Return Me.Enabled
            End Get
        End Property

#End Region
#Region "Event Methods"

        Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
            Me.SetControlCSS(cssClass)
        End Sub
        Public Sub SetAutoPostback(enabled As Boolean) Implements IFormControl.SetAutoPostback
            Me.AutoPostBack = enabled
        End Sub
        Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
            Me.SetControlAtt(attributeName, attributeValue)
        End Sub
        Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
            Me.Enabled = isEnabled
        End Sub

        Public Event ControlChanged(control As Control, value As Object) Implements IFormControl.ControlChanged

        ''' <summary>
        ''' Forwards a changed selection, detected during postback, as ControlChanged carrying
        ''' SelectedValue.
        ''' </summary>
        Private Sub ZFRating_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
            RaiseEvent ControlChanged(Me, Me.SelectedValue)
        End Sub

        Public Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
            Me.SetTooltip(Me.ControlConfig.ToolTip)
            Me.CheckDefaultVisibility(Me.ControlConfig.DefaultVisibility)

            ' Items are added only to an empty list, so items already held, such as those restored
            ' on postback, are not loaded twice.
            If Me.IsListEmpty Then
                Dim listItemsDataSource = FormControl.GetDataSourceCollection(Me.ControlConfig.ItemTextDataSource, Me.ControlConfig.ItemValueDataSource, Me.ControlConfig.FilterDistinctText, Me.ControlConfig.FilterDistinctValue)
                Me.LoadItems(Me.ControlConfig.Collection, listItemsDataSource, Me.ControlConfig.Sorted, Me.ControlConfig.FilterDistinctText, Me.ControlConfig.FilterDistinctValue, False, False)
            End If

            ' Layout runs after loading and on every call, always horizontal with 0 columns
            ' regardless of the configuration.
            Me.SetupLayout("rating", RepeatDirection.Horizontal, 0)
        End Sub

        Private Function IsListEmpty() As Boolean
            Return (Me.Items.Count = 0)
        End Function

        Public Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
            ' Refill happens only when dsName appears pipe-wrapped in ItemValueDataSource: with
            ' "|Scores|Grades|", dsName "Grades" matches but "Grade" does not.
            If Not String.IsNullOrWhiteSpace(Me.ControlConfig.ItemValueDataSource) AndAlso
                    Me.ControlConfig.ItemValueDataSource.Contains($"|{dsName}|") Then

                Dim listItemsDataSource = FormControl.GetDataSourceCollection(Me.ControlConfig.ItemTextDataSource, Me.ControlConfig.ItemValueDataSource, Me.ControlConfig.FilterDistinctText, Me.ControlConfig.FilterDistinctValue)
                Me.LoadItems(Me.ControlConfig.Collection, listItemsDataSource, Me.ControlConfig.Sorted, Me.ControlConfig.FilterDistinctText, Me.ControlConfig.FilterDistinctValue, False, False)
            End If

            ' The default value is reapplied on every call regardless of dsName, with SelectBy
            ' passed as both arguments.
            If Not String.IsNullOrWhiteSpace(Me.ControlConfig.DefaultValue) Then
                Me.SetControlValue(FormControl.GetDataSourceValue(Me.ControlConfig.DefaultValue), Me.ControlConfig.SelectBy, Me.ControlConfig.SelectBy)
            End If
        End Sub

#End Region
    End Class
End Namespace
