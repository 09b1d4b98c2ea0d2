' Declares the members each action must supply: an identifier, a title, an enabled flag, a config
' control name and a multi-instance flag. InheritedExport makes every subclass a MEF export of
' ActionProvider.
Imports System.ComponentModel.Composition
Namespace Providers
<Serializable()> _
<InheritedExport>
Public MustInherit Class ActionProvider
    Inherits System.Web.UI.UserControl

    Public MustOverride ReadOnly Property Identifier As String
    Public MustOverride ReadOnly Property Title As String
    Public MustOverride ReadOnly Property Enabled As Boolean
    Public MustOverride ReadOnly Property ConfigControl As String
    Public MustOverride ReadOnly Property SupportsMultipleInstance As Boolean
    ''' <summary>
    ''' Optional, and returns Nothing unless overridden.
    ''' </summary>
    Public Overridable ReadOnly Property ExecutionControl As String
        Get
            Return Nothing
        End Get
    End Property
    Public MustOverride Sub Initialize(formCfg As Lorvavex.Forms.Structs.ContentModuleConfig)
    Public MustOverride Function GetConfiguration() As String

End Class
End Namespace
