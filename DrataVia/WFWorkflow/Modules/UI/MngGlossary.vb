Namespace WFWorkflow.Modules.UI
    ''' <summary>
    ''' Texts of the step modules' pages and controls: they stand in the step modules' glossary
    ''' (Modules.Domain.MngGlossary), which the pages here read by the short name.
    ''' </summary>
    Public Module MngGlossary
        Public Function GetText(ByVal TextKey As String) As String
            Return Domain.MngGlossary.GetText(TextKey)
        End Function
    End Module
End Namespace
