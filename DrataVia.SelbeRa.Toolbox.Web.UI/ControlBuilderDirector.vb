' Forwards every BuildControl and BuildPage call to one ControValidationBuilder created in the
' constructor, so the rule set found for a control carries over to the following BuildPage call.
Imports System.Web.UI

Public Class ControlBuilderDirector
    Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder
    Private objValitator As ControValidationBuilder

    Sub New()
        objValitator = New ControValidationBuilder()
    End Sub

    Public Sub BuildControl(Sender As Object, Control As System.Web.UI.Control) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder.BuildControl
        objValitator.BuildControl(Sender, Control)
    End Sub

    Public Sub BuildPage(Sender As Object) Implements DrataVia.SelbeRa.Toolbox.Web.UI.IControlBuilder.BuildPage
        objValitator.BuildPage(Sender)
    End Sub
End Class
