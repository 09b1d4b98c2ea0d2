' Numbers the kinds of component an import can handle, stored as Short values 0 to 15, and holds
' one module's configuration string together with its identifiers.
Namespace Execucao.Export

    Public Enum ImportComponent As Short
        Process = 0
        Node = 1
        NodeLink = 2
        StepInfo = 3
        Activity = 4
        EventInfo = 5
        Link = 6
        ModuleConfig = 7
        Dependency = 8
        Marker = 9
        GPS = 10
        Observer = 11
        Filter = 12
        Email = 13
        EntryPoint = 14
        Condenser = 15
    End Enum

    ''' <summary>
    ''' As a structure, assigning or passing a ModuleConfig copies all four public fields.
    ''' </summary>
    <Serializable>
    Public Structure ModuleConfig
        Public GUID As String
        Public Name As String
        Public AtividadeId As Integer
        Public Config As String
    End Structure

End Namespace
