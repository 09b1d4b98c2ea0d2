Imports System.Web.UI.WebControls

''' <summary>
''' This interface can be inherited by any control to get a common set of members on the controls.
''' This interface only applies to replaceble inteface automation controls
''' </summary>
Public Interface IAutomation

    ''' <summary>
    ''' Indicates if forces postbacks
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Property AutoPostback() As Boolean

    Property Enabled As Boolean

    Property Items As ListItemCollection

    Property SelectedValues As IEnumerable(Of String)

    ''' <summary>
    ''' A event to indentify the changes on a control that has dependencies
    ''' </summary>
    Event SelectionChanged As EventHandler

    ''' <summary>
    ''' Get the formatted informations depending of the control
    ''' </summary>
    ''' <returns>The formatted string value of the control: Ex: [Value, Text]</returns>
    Function GetControlTextValue() As String

    ''' <summary>
    ''' Gets the string value of the control to be used in the dependencies.
    ''' </summary>
    ''' <returns>String parametrizada a partir do valor do controle</returns>
    Function GetParamValue() As String

End Interface
