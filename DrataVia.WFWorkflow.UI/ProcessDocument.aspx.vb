Imports DrataVia.Library

''' <summary>
''' The generated documentation of a process (ID), in a window of its own, to read or print.
''' </summary>
Public Class ProcessDocument
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The window follows the process list's admin rights.
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Processos.aspx")
        Me.Title = Services.MngGlossary.GetText("docum")
        ' LoadContent answers the "docnofound" text for a process that isn't there.
        litDocumentation.Text = New Services.DocumentationGen().LoadContent(Encryption.DecNumber(Request("ID")))
    End Sub

End Class
