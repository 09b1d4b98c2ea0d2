' Provides the configuration side of an action that shows closing text. Initialize takes the first
' action entry whose ModuleIdentifier equals this provider's Identifier and decodes its Base64
' content into the editor. GetConfiguration encodes the editor's HTML back to UTF-8 Base64 for
' storage. At run time the stored string goes to the control named by ExecutionControl, which
' decodes it the same way.
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
''' <summary>
''' Represents an action module to display an end text
''' </summary>
''' <remarks></remarks>
Public Class CloseText
    Inherits ActionProvider

    Protected WithEvents lblEndingText As Label
    Protected WithEvents edtText As Telerik.Web.UI.RadEditor

    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return "CLOSETEXT"
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return Management.MngGlossary.GetText("closetext")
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
            Return "closetext.ascx"
        End Get
    End Property
    Public Overrides Sub Initialize(formCfg As ContentModuleConfig)
        lblEndingText.Text = Management.MngGlossary.GetText("closetext")

        ' A form with no Actions leaves the editor at its default content.
        If formCfg.Actions IsNot Nothing Then
            Dim cfg = (From c In formCfg.Actions
                       Where c.ModuleIdentifier.Equals(Identifier)
                       Select c).FirstOrDefault
            If cfg IsNot Nothing Then
                ' The stored value is Base64 of UTF-8 bytes, the reverse of GetConfiguration; text
                ' that is not valid Base64 makes Convert.FromBase64String throw.
                edtText.Content = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(cfg.Configuration))
            End If
        End If
    End Sub
    Public Overrides Function GetConfiguration() As String
        ' Empty or whitespace-only editor content is saved as an empty string rather than encoded.
        If Not String.IsNullOrWhiteSpace(edtText.Content) Then
            Return Convert.ToBase64String(System.Text.Encoding.GetEncoding("UTF-8").GetBytes(edtText.Content))
        Else
            Return String.Empty
        End If
    End Function

    Public Overrides ReadOnly Property ExecutionControl As String
        Get
            Return "CloseTextExec.ascx"
        End Get
    End Property
End Class
