Imports System.Web.UI

Namespace Interfaces
    ''' <summary>
    ''' An action (ActionProvider) run after a form is saved, e.g. send e-mail, redirect, closing text.
    ''' </summary>
    Public Interface IActionExecutionModule
        Sub Execute(formData As IFormsDataObject, isPartial As Boolean, configuration As String, currentPage As Page, identifier As String)
    End Interface

    ''' <summary>
    ''' The module that runs the actions; an action calls it back when it has finished.
    ''' </summary>
    Public Interface IActionExecutionController
        Sub ActionExecReturn(identifier As String)
    End Interface
End Namespace
