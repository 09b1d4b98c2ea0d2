' On every load, after the base handler runs, fills the title and message labels with the
' unsupported-browser texts from the designer resources.
Imports Resources.DrataVia.WFWorkflow.WEBUI.UserControls.Processo

Public Class ProcessDesignerLegacy
    Inherits System.Web.UI.UserControl

    Protected Overrides Sub OnLoad(e As System.EventArgs)

        MyBase.OnLoad(e)

        Me.msgTitle.Text = ProcessDesignerResources.unsupportedBrowser
        Me.msg.Text = ProcessDesignerResources.unsupportedBrowserMsg

    End Sub
End Class
