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

    Public Enum ControlContextUsage
        NotAvailable
        Value
        ValueandText
        TextOnly
        AfterSave
    End Enum

    Public MustOverride ReadOnly Property Identifier As String
    Public MustOverride ReadOnly Property Titulo As String
    Public MustOverride ReadOnly Property NomeControle As String
    Public MustOverride ReadOnly Property Icone As String
    Public MustOverride ReadOnly Property ImagemControle As String
    Public MustOverride ReadOnly Property ControlDeclarations As IEnumerable(Of String)
    Public MustOverride ReadOnly Property ControlTag As String
    Public MustOverride ReadOnly Property ContextMode As ControlContextUsage
    Public MustOverride Sub SetupConfiguration(controlsCollection As Dictionary(Of String, Control))
    Public MustOverride Function GetFieldConfig(configuration As Interfaces.IControlConfig) As Object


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
