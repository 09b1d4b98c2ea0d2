Namespace Abstractions.Enums

    ''' <summary>
    ''' Possible Types of Modules Output
    ''' </summary>
    Public Enum OutputTypes
        NoOutput = 0
        [Single] = 1
        ''' <summary>
        ''' No member has the value 2, so casting 2 to OutputTypes gives an unnamed value.
        ''' </summary>
        Configured = 3
        Multiple = 4

        ' Módulos que escolhem uma das saídas configuradas (regras).
        SECTION = Configured
    End Enum

    ''' <summary>
    ''' Defines the Resulting Status for a Module Execution
    ''' </summary>
    Public Enum ModuleReturnStatus
        ''' <summary>
        ''' Numbering starts at 1, so an unset ModuleReturnStatus (0) matches no member.
        ''' </summary>
        Completed = 1
        RequestInteraction = 2
        StopExecution = 3
        CloseRequest = 4
        ForceCloseRequest = 5
        ForceCloseCascade = 6
        StartStepExec = 7
        [Error] = 8
    End Enum

    Public Enum TimelineLevels
        Minimal = 0
        Basic = 1
        Common = 2
        Detailed = 3
        Trace = 4
        Hidden = 5

        ' Nível dos módulos de regras.
        RULE = Common
    End Enum

End Namespace
