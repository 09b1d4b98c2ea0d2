' Plain data holder pairing an item name and variable with an activity id and the identifying
' name, GUID and image URL of a module.
Imports System
Imports System.ComponentModel.Composition
Imports Newtonsoft.Json

Public Class ContextItems
    Property ItemName As String
    Property ItemVariable As String
    Property ActivityId As Integer
    Property ModuleGUID As String
    Property ModuleName As String
    Property ModuleImageURL As String
End Class
