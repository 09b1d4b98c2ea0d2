' Returns the text that a new DocumentationGen builds through LoadContent for a process id.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Module Documentation

    Public Function GetDocumentation(processId As Integer) As String

        Dim engine As New DocumentationGen

        Return engine.LoadContent(processId)
    End Function


End Module
