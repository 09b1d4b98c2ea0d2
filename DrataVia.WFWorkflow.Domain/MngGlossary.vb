' Looks up glossary text through one module-level LocalGlossary instance shared by every caller,
' either as plain text or with a replacement value applied.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes


Public Module MngGlossary
    Dim MyGlossary As New LocalGlossary

    Public Function GetText(TextKey As String) As String
        Return MyGlossary.GetText(TextKey)
    End Function

    Public Function GetText(textKey As String, replaceValue As String) As String
        Return MyGlossary.GetTextAndReplace(textKey, replaceValue)
    End Function

End Module
