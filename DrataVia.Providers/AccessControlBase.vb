' Abstract web user control for choosing access entries. Subclasses supply properties for the
' owner id and for which entry kinds (users, roles, role groups) are offered. They also cover
' result limits, disabled and selected values held as strings, and size and style, and they
' implement Initialize and ClearSelection.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public MustInherit Class AccessControlBase
    Inherits UserControl
    Public MustOverride Property Owner As Integer
    Public MustOverride Property AdmMode As Boolean
    Public MustOverride Property IncludeGlobal() As Boolean
    Public MustOverride Property MaxResults() As Integer
    Public MustOverride Property EnableUser() As Boolean
    Public MustOverride Property EnableRole() As Boolean
    Public MustOverride Property EnableRoleGroup() As Boolean
    Public MustOverride Property DisableItems() As String
    Public MustOverride Property SelectedValues() As String
    Public MustOverride Property CSSClass() As String
    Public MustOverride Property Width() As Unit
    Public MustOverride Property Height() As Unit
    Public MustOverride Property AdvView() As Boolean
    Public MustOverride Property EmptyMessage() As String


    Public MustOverride Sub Initialize()
    Public MustOverride Sub ClearSelection()
End Class
