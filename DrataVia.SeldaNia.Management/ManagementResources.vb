''' <summary>
''' Looks up glossary text by key through a single LocalGlossary instance that all
''' MngGlossary.GetText calls share.
''' </summary>
Public Class LocalGlossary
    Inherits Globalization.GlossaryFactory

End Class
Public Class MngGlossary

    Private Shared MyGlossary As New LocalGlossary()

    Public Shared Function GetText(ByVal TextKey As String) _
        As String

        Return MyGlossary.GetText(TextKey, Nothing)

    End Function
End Class
