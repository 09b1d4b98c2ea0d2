' Declares two negative special-role values inside a class marked obsolete.
Imports DrataVia.Data.DAOAttributes

<Obsolete("This class is obsolete. Use DrataVia.Objects instead.")> _
Public Class Constants
    Public Sub New()
    End Sub

    Public Enum SpecialRoles
        AnonymousUsers = -6
        RegisteredUsers = -2
    End Enum

End Class
