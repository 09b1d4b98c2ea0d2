' Glossary factory subclass whose shared Text creates a fresh instance on each call to look up a
' key, optionally for a culture.
Imports DrataVia.Globalization

Public Class LocalGlossary
    Inherits GlossaryFactory

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shared Function Text(ByVal key As String, Optional ByVal culture As String = Nothing) As String
        Return New LocalGlossary().GetText(key, culture)
    End Function
End Class
