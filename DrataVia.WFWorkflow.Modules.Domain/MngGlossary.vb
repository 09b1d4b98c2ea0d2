''' <summary>
''' Looks up text by key through one module-level LocalGlossary instance, always passing Nothing as
''' the second argument.
''' </summary>
Public Module MngGlossary
    Dim MyGlossary As LocalGlossary = New LocalGlossary

    Public Function GetText(ByVal TextKey As String) As String
        Return MyGlossary.GetText(TextKey, Nothing)
    End Function
End Module
