' Abstract base for MEF-exported map providers. Each subclass lists MobilePlace entries near a
' latitude and longitude, and the base class derives a URL-style Key from the provider's name.
Imports System.Text.RegularExpressions
Imports System.ComponentModel.Composition
Imports DrataVia.Library

<InheritedExport()>
Public MustInherit Class MobileMapProvider

  Public MustOverride ReadOnly Property Name As String

  Private _key As String
  Public ReadOnly Property Key As String
    Get
      ' Computed lazily and cached. If the result is blank, it is recomputed on the next read.
      If String.IsNullOrWhiteSpace(_key) Then
        ' Falls back to the type's full name when Name is Nothing. After ClearString, each run of
        ' characters outside a-z and 0-9 (case-insensitive) becomes a single hyphen.
        _key = Regex.Replace(Text.ClearString(If(Name, Me.GetType().FullName)), "(?is)[^a-z0-9]+", "-")
      End If
      Return _key
    End Get
  End Property

  Public MustOverride Function ListPlaces(ByVal latitude As Double, ByVal longitude As Double) As IEnumerable(Of MobilePlace)

  Class MobilePlace
    Public Overridable Property Latitude As Double
    Public Overridable Property Longitude As Double
    Public Overridable Property Name As String
    Public Overridable Property Description As String
    Public Overridable Property Url As String
    Public Overridable Property Image As String
    Public Overridable Property Html As String
  End Class
End Class
