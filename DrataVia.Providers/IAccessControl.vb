' Settings for implementers: an owner, admin and global flags, a result cap, switches for users,
' roles and role groups, string-encoded disabled and selected values, styling, and Initialize.
Imports System.Web.UI.WebControls

Public Interface IAccessControl
    Property Owner() As Integer
    Property AdmMode() As Boolean
    Property IncludeGlobal() As Boolean
    Property MaxResults() As Integer
    Property EnableUser() As Boolean
    Property EnableRole() As Boolean
    Property EnableRoleGroup() As Boolean
    Property DisableItems() As String
    Property SelectedValues() As String
    Property CSSClass() As String
    Property Width() As Unit
    Property Height() As Unit
    Sub Initialize()
End Interface
