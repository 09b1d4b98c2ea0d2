' Label that shows a value under IFormControl, finding its form module and configuration the same
' way as the list controls: by walking up to the nearest IFormModule ancestor and looking the
' configuration up by ID. The only configured input it uses is DefaultValue, which
' UpdateDataSourceValues resolves through the module into Text.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Interfaces

Namespace ServerControls
    Public Class ZFLabel : Inherits Label : Implements IFormControl
        Private _FormControl As IFormModule = Nothing
        Private _ControlConfig As Toolbox.ControlDefinitions.ZLabel.Configuration
#Region "Properties"

        ''' <summary>
        ''' Caches the result of the ancestor walk; when no IFormModule ancestor exists, the cache
        ''' stays Nothing and the walk reruns on each access.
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

        Private ReadOnly Property ControlConfig As ControlDefinitions.ZLabel.Configuration
            Get
                If _ControlConfig Is Nothing Then
                    _ControlConfig = FormControl.GetControlConfig(Me.ID)
                End If

                Return _ControlConfig
            End Get
        End Property

        Property ControlValue As Object Implements IFormControl.ControlValue
            Set(value As Object)
                ' Text is a String, so the object is converted on assignment; ControlValue then
                ' reads back that text, not the object.
                Me.Text = value
            End Set
            Get
                Return Me.Text
            End Get
        End Property
        ''' <summary>
        ''' A label has no separate display text here: writes are dropped and the getter returns
        ''' Nothing.
        ''' </summary>
        Property ControlText As String Implements IFormControl.ControlText
            Set(value As String)
            End Set
            Get
                Return Nothing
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
        Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
        End Sub
        Public Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
        End Sub
        Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        End Sub
        Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
            ' Runs for any dsName and does not check DefaultValue for blanks, so each call
            ' overwrites Text with whatever the module resolves.
            Me.Text = FormControl.GetDataSourceValue(Me.ControlConfig.DefaultValue)
        End Sub
        Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
            Me.SetControlAtt(attributeName, attributeValue)
        End Sub

        Public Event ControlChanged(control As Control, value As Object) Implements IFormControl.ControlChanged

#End Region
    End Class
End Namespace
