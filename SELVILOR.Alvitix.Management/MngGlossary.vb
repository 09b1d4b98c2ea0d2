' Routes every text lookup by key through one shared LocalGlossary instance.
Imports DrataVia.Globalization

Public Class LocalGlossary
    Inherits GlossaryFactory


End Class


Public Class MngGlossary
    Private Shared MyGlossary As New LocalGlossary

    Shared Function GetText(TextKey As String) As String

        Return MyGlossary.GetText(TextKey, Nothing)
    End Function

End Class
