' Holds a workflow item's integer id together with its string marker value.
Namespace Markers
    Friend Structure ItemMarkerValue
        Public ItemWorkflowId As Integer
        Public MarkerValue As String
    End Structure
End Namespace
