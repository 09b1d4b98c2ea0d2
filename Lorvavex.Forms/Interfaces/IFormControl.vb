Imports System.Web.UI

Namespace Interfaces
    ''' <summary>
    ''' A server control placed on a generated form; the form module (IFormModule) drives it through
    ''' these members.
    ''' </summary>
    Public Interface IFormControl
        Event ControlChanged(sender As Control, newValue As Object)
        Property ControlValue As Object
        Property ControlText As String
        ReadOnly Property IsEnabled As Boolean
        Sub SetupControl(isFormPostback As Boolean)
        Sub UpdateDataSourceValues(dsName As String)
        Sub SetControlClass(cssClass As String)
        Sub SetControlAttribute(attributeName As String, attributeValue As String)
        Sub SetAutoPostback(enabled As Boolean)
        Sub ToggleEnabled(isEnabled As Boolean)
    End Interface
End Namespace
