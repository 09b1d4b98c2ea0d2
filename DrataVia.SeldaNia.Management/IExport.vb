''' <summary>
''' Declares a one-method Notify contract taking ExportArgs, plus Short-backed export format codes.
''' </summary>
Public Interface IExport
    Sub Notify(ByVal args As ExportArgs)
End Interface

Public Enum ExportType As Short
    Txt = 0
    CSV = 1
    Excel = 2
End Enum
