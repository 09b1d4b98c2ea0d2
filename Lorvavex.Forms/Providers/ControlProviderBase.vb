Option Strict On
Option Explicit On

Imports System.ComponentModel.Composition
Imports System.Web.UI

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Extensions

Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs

Namespace Providers
''' <summary>
''' Because of InheritedExport, every subclass is exported to MEF under the ControlProviderBase
''' contract. Unlike ActionProvider, this is not a UserControl.
''' </summary>
<Serializable()> _
<InheritedExport>
Public MustInherit Class ControlProviderBase

    ''' <summary>
    ''' How a module's value can be used by other fields, data sources and expressions. The toolbox
    ''' definitions and the engine's pickers name the same five uses in their own words, so those names
    ''' stand for the five values.
    ''' </summary>
    Public Enum ControlContextUsage
        NotAvailable
        Value
        ValueandText
        TextOnly
        AfterSave
        ' Not usable: layout, buttons, files, child forms.
        Invisible = NotAvailable
        None = NotAvailable
        Container = NotAvailable
        KeepOriginal = NotAvailable
        FormFields = NotAvailable
        ' The control's value.
        Visible = Value
        Controle = Value
        ModuleHandled = Value
        Local = Value
        ' The value and the shown text (lists); the text is kept when the record is saved.
        ALL = ValueandText
        Both = ValueandText
        Anywhere = ValueandText
        ValueAndControle = ValueandText
        CRUD = ValueandText
        ' The shown text only.
        Text = TextOnly
        ' Only once the record is saved (hidden key fields).
        Hidden = AfterSave
        Backend = AfterSave
    End Enum

    Public MustOverride ReadOnly Property Identifier As String
    Public MustOverride ReadOnly Property Titulo As String
    Public MustOverride ReadOnly Property NomeControle As String
    Public MustOverride ReadOnly Property Icone As String
    Public MustOverride ReadOnly Property ImagemControle As String
    Public MustOverride ReadOnly Property ControlDeclarations As IEnumerable(Of String)
    Public MustOverride ReadOnly Property ControlTag As String
    Public MustOverride ReadOnly Property ContextMode As ControlContextUsage
    ''' <summary>
    ''' By default no settings panel is shown.
    ''' </summary>
    Public Overridable Sub SetupConfiguration(controlsCollection As Dictionary(Of String, Control))
    End Sub
    ''' <summary>
    ''' By default the control's settings are the configuration itself.
    ''' </summary>
    Public Overridable Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object
        Return configuration
    End Function


    ''' <summary>
    ''' The default category string. Subclasses override it to be grouped elsewhere.
    ''' </summary>
    Public Overridable ReadOnly Property Category As String
        Get
            Return "10-Base"
        End Get
    End Property

    Public Overridable ReadOnly Property ItemOrder As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overridable ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property Hidden As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsDBField As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property ShowOnFormGrid As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Defaults to Nothing, so only ControlTag is supplied unless a subclass overrides this.
    ''' </summary>
    Public Overridable ReadOnly Property ClosingTag As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property GridModuleIdentifier As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' By default every configuration is accepted.
    ''' </summary>
    Public Overridable Function ValidateConfig(configuration As Interfaces.IControlConfig) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Returns Nothing rather than an empty sequence. Callers must check for Nothing before
    ''' enumerating.
    ''' </summary>
    Public Overridable Function GetValidators(configuration As Interfaces.IControlConfig) As IEnumerable(Of ValidationConfig)
        Return Nothing
    End Function

    ''' <summary>
    ''' By default every value is accepted, whatever the configuration.
    ''' </summary>
    Public Overridable Function Validate(configuration As Interfaces.IControlConfig, value As String) As Boolean
        Return True
    End Function

End Class

End Namespace
