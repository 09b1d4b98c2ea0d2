''' <summary>
''' Provides the basic control building blocks for the next step on the toolbox.
''' </summary>
Public Interface IControlBuilder

    ''' <summary>
    ''' Method to build the controls and populate data for the design step of the form.
    ''' </summary>
    Sub BuildControl(ByVal Sender As Object, ByVal Control As System.Web.UI.Control)

    ''' <summary>
    ''' Method to build the controls and populate data for the design step of the form.
    ''' </summary>
    Sub BuildPage(ByVal Sender As Object)

End Interface
