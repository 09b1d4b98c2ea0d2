' Holds fixed GUID strings that identify the SOAP and REST service modules.
Namespace ServiceModules
    Public Module Constants
        Public Const SOAPModuleGuid As String = "E8588324-A835-408D-A85B-41803920A1E2"
        Public Const RESTModuleGuid As String = "A89369F6-55F7-4854-B216-79F394BAB6EE"
    End Module
End Namespace
