' Abstract base whose subclasses are each exported through MEF, and each one supplies a named
' ASP.NET control.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Configuration.Provider
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Subclasses become MEF exports of this base type without needing their own Export attribute.
''' </summary>
<InheritedExport>
Public MustInherit Class ThemeConfigPanelProvider

    Protected Friend MustOverride Function Create() As System.Web.UI.Control

    Protected Friend MustOverride ReadOnly Property Name() As String

End Class
