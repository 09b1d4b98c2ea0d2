' Exposes the module's GUID as a single shared string constant.
Namespace Objects
Public Class Constants
    Public Const ModuleGuid = "1b34d0fa-d951-425a-97f7-7f1c6652794d"
End Class
End Namespace
