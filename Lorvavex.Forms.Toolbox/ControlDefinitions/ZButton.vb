' Describes a button entry for the form toolbox by overriding ControlProviderBase. The entry is
' hidden, kept off the form grid, has no context mode and no icons, and emits a twu:ZFButton
' server-control tag. Its field configuration is the incoming configuration object itself.
Namespace ControlDefinitions

Public Class ZButton
    Inherits Providers.ControlProviderBase

    Public Const MODULEID As String = "5E5EAD95-B4D9-4400-A111-2248758CB59E"
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            Return Management.MngGlossary.GetText("button")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "Button"
        End Get
    End Property

    Public Overrides ReadOnly Property Icone As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property ImagemControle As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            Return "00"
        End Get
    End Property

    ''' <summary>
    ''' Makes no panel visible, unlike the other providers here, which switch on the configuration
    ''' panels they use.
    ''' </summary>
    Public Overrides Sub SetupConfiguration(controlsCollection As Generic.Dictionary(Of String, Web.UI.Control))

    End Sub

    Public Overrides ReadOnly Property Hidden As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ShowOnFormGrid As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As Generic.IEnumerable(Of String)
        Get
            ' Registers the twu prefix for the server-control namespace; ControlTag relies on this
            ' same prefix, so the two must change together.
            Return {"<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"}
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            ' The {0} placeholder sits in the id attribute, so the string must be formatted with
            ' the control's id before it is valid markup.
            Return "<twu:ZFButton id=""{0}"" runat=""server"" />"
        End Get
    End Property

    Public Overrides ReadOnly Property ContextMode As Providers.ControlProviderBase.ControlContextUsage
        Get
            Return Providers.ControlProviderBase.ControlContextUsage.None
        End Get
    End Property

    Public Overrides Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object
        ' Returns the configuration unchanged instead of copying it into a Configuration class as
        ' the drop-down list does.
        Return configuration
    End Function
End Class

End Namespace
