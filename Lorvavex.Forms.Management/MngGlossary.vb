' Resolves glossary text by key through one shared LocalGlossary, which adds nothing to
' GlossaryFactory.
Imports DrataVia.Globalization

Public Class LocalGlossary
    Inherits GlossaryFactory

End Class

Public Class MngGlossary

    Private Shared MyGlossary As New LocalGlossary()

    Public Shared Function GetText(TextKey As String) As String
        Return MyGlossary.GetText(TextKey, Nothing)
    End Function

End Class
