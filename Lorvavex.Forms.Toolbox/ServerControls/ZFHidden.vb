' Hidden input that meets IFormControl with the fewest moving parts: it stores and returns its
' value as a string, reports itself always enabled, and ignores styling, postback, setup,
' data-source and enable requests. Only ControlValue and SetControlAttribute change its state.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Lorvavex.Forms.Interfaces

Namespace ServerControls
    Public Class ZFHidden : Inherits HtmlInputHidden : Implements IFormControl
#Region "Properties"

        Property ControlValue As Object Implements IFormControl.ControlValue
            Set(value As Object)
                ' Nothing becomes an empty string and any other value is stored through ToString,
                ' so reading ControlValue back returns a String, not the original object.
                If value Is Nothing Then
                    Me.Value = String.Empty
                Else
                    Me.Value = value.ToString
                End If
            End Set
            Get
                Return Me.Value
            End Get
        End Property
        ''' <summary>
        ''' No text is kept: assignments are discarded and the getter returns Nothing rather than an
        ''' empty string.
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
                Return True
            End Get
        End Property

#End Region
#Region "Event Methods"

        Sub SetControlClass(cssClass As String) Implements IFormControl.SetControlClass
        End Sub
        Public Sub SetAutoPostback(isEnabled As Boolean) Implements IFormControl.SetAutoPostback
        End Sub
        Sub SetupControl(isFormPostback As Boolean) Implements IFormControl.SetupControl
        End Sub
        Sub UpdateDataSourceValues(dsName As String) Implements IFormControl.UpdateDataSourceValues
        End Sub
        Sub ToggleEnabled(isEnabled As Boolean) Implements IFormControl.ToggleEnabled
        End Sub
        Public Sub SetControlAttribute(attributeName As String, attributeValue As String) Implements IFormControl.SetControlAttribute
            ' Overwrites an attribute that already has a value and adds it otherwise.
            If Me.Attributes(attributeName) IsNot Nothing Then
                Me.Attributes(attributeName) = attributeValue
            Else
                Me.Attributes.Add(attributeName, attributeValue)
            End If
        End Sub

        Public Event ControlChanged(control As Control, value As Object) Implements IFormControl.ControlChanged

#End Region
    End Class
End Namespace
