' Defines a hidden-field toolbox entry that is marked Hidden, restricted to the Backend context
' and rendered as a twu:ZFHidden server control. It overrides only identity, display and markup
' members, leaving configuration panels, validation and field configuration to
' ControlProviderBase.
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers

Namespace ControlDefinitions

Public Class ZHiddenFields
    Inherits ControlProviderBase

    Public Const MODULEID As String = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6"
    Public Overrides ReadOnly Property Identifier As String
        Get
            Return MODULEID
        End Get
    End Property

    Public Overrides ReadOnly Property Titulo As String
        Get
            Return Management.MngGlossary.GetText("hiddenfield")
        End Get
    End Property

    Public Overrides ReadOnly Property NomeControle As String
        Get
            Return "Hidden"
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

    Public Overrides ReadOnly Property ContextMode As ControlProviderBase.ControlContextUsage
        Get
            Return ControlContextUsage.Backend
        End Get
    End Property

    Public Overrides ReadOnly Property Hidden As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ControlDeclarations As Generic.IEnumerable(Of String)
        Get
            ' Uses the same Register directive as the button and drop-down list, so all three tags
            ' resolve through the twu prefix to the same assembly.
            Return {"<%@ Register TagPrefix=""twu"" Namespace=""Lorvavex.Forms.Toolbox.ServerControls"" Assembly=""Lorvavex.Forms.Toolbox"" %>"}
        End Get
    End Property

    Public Overrides ReadOnly Property ControlTag As String
        Get
            ' Once {0} is replaced by an id, "hid1" for example gives <twu:ZFHidden id="hid1"
            ' runat="server" />.
            Return "<twu:ZFHidden id=""{0}"" runat=""server"" />"
        End Get
    End Property
End Class
End Namespace
