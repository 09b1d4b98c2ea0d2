' Acts as both the configuration side and the execution side of a redirect action. Initialize
' prepares a page picker and preloads the URL saved for this provider. GetConfiguration stores the
' picked URL as plain text, not Base64 as in CloseText. Execute receives that same string and
' emits client script that navigates to it.
Imports System.Web.UI
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Interfaces

''' <summary>
''' Represents an action module to redirect to a page
''' </summary>
''' <remarks></remarks>
Public Class Redirect
    Inherits ActionProvider
    Implements IActionExecutionModule

    Protected WithEvents WFPagePicker As DrataVia.ValdaRex.UI.WFPagePicker

    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return "REDIRECT"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return Management.MngGlossary.GetText("redirect")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsMultipleInstance() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigControl() As String
        Get
            Return "redirect.ascx"
        End Get
    End Property
    Public Overrides Sub Initialize(formCfg As ContentModuleConfig)
        ' A form with no Actions leaves the picker without these settings or a preloaded URL.
        If formCfg.Actions IsNot Nothing Then
            Dim cfg = (From c In formCfg.Actions
                       Where c.ModuleIdentifier.Equals(Identifier)
                       Select c).FirstOrDefault

            ' Display options are set before InitializeValues, and the saved PageURL is applied
            ' only after the picker's values are initialized.
            WFPagePicker.AddSelect = True
            WFPagePicker.ShowArea = True
            WFPagePicker.ShowPage = True
            WFPagePicker.AdminMode = False
            WFPagePicker.InitializeValues(0, 0, 0)

            If cfg IsNot Nothing Then
                WFPagePicker.PageURL = cfg.Configuration
            End If
        End If
    End Sub
    Public Overrides Function GetConfiguration() As String
        Return WFPagePicker.PageURL
    End Function

    Public Sub Execute(formData As IFormsDataObject, isPartial As Boolean, configuration As String, currentPage As Page, identifier As String) Implements IActionExecutionModule.Execute
        ' The script is registered under the String type and key "REDIRECTPAGE", so a repeat
        ' registration in the same request is ignored. The browser waits 1000 ms before
        ' navigating. Doubled braces are literal braces in the interpolated string; for example,
        ' "/home" yields window.location.href="/home".
        currentPage.ClientScript.RegisterStartupScript(GetType(String), "REDIRECTPAGE", $"setTimeout(function(){{window.location.href=""{configuration}"";}},1000);", True)
    End Sub
End Class
