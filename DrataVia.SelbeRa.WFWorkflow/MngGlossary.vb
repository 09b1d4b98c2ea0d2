''' <summary>
''' Texts of the old forms' workflow steps and pages: they stand in the old forms' glossary
''' (SelbeRa.Management.MngGlossary), which these files read by the short name.
''' </summary>
Public Module MngGlossary
    Public Function GetText(ByVal TextKey As String) As String
        Return Management.MngGlossary.GetText(TextKey)
    End Function
End Module
