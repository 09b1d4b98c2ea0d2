' Looks up glossary text by key through one shared LocalGlossary instance, passing Nothing as the
' second argument.
Imports DrataVia.Globalization

Public Class LocalGlossary
    Inherits GlossaryFactory

End Class
Public Class MngGlossary
    Private Shared MyGlossary As New LocalGlossary
    Public Shared Function GetText(ByVal TextKey As String) As String
        Return MyGlossary.GetText(TextKey, Nothing)
    End Function
End Class
