' Renders the configured closing text at run time and reports back to the enclosing controller
' when its button is clicked. Execute decodes the Base64 UTF-8 configuration, substitutes context
' values and adds the result as literal markup. It keeps the action identifier in a hidden field
' so that the click handler, on the later postback, can pass it to ActionExecReturn.
Imports System.Web.UI
Imports Lorvavex.Forms.Interfaces

Public Class CloseTextExec
    Inherits System.Web.UI.UserControl
    Implements IActionExecutionModule

    Protected WithEvents phText As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents hidIdentifier As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button

    Public Sub Execute(formData As IFormsDataObject, isPartial As Boolean, configuration As String, currentPage As Page, identifier As String) Implements IActionExecutionModule.Execute
        hidIdentifier.Value = identifier
        btnClose.Text = Management.MngGlossary.GetText("B1")
        Dim content As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(configuration))
        content = DrataVia.Library.ContextManagement.ContextManager.ReplaceContextValues(content)

        phText.Controls.Add(New LiteralControl(content))
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim myParentControl As Control = Me.Parent
        ' Walks up the control tree, starting at the parent, until it reaches an ancestor that
        ' implements IActionExecutionController.
        Do While TypeOf myParentControl IsNot IActionExecutionController
            myParentControl = myParentControl.Parent
        Loop

        CType(myParentControl, IActionExecutionController).ActionExecReturn(hidIdentifier.Value)
    End Sub
End Class
