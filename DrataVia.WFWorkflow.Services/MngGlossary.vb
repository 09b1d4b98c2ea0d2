' Thin pass-through that hands glossary text lookups, with or without a replacement value,
' straight to the domain glossary.
Imports wfd = DrataVia.WFWorkflow.Domain
Public Module MngGlossary
    Public Function GetText(ByVal TextKey As String) As String
        Return wfd.MngGlossary.GetText(TextKey)
    End Function
    Public Function GetText(ByVal textKey As String, ByVal replaceValue As String) As String
        Return wfd.MngGlossary.GetText(textKey, replaceValue)
    End Function
End Module
