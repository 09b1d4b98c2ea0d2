' Holds the id, type label, name and picture of one identity.
Namespace ViewModels

    Public Class Identity

        Public Property Id As Integer
        Public Property IdentityType As String
        Public Property Name As String
        Public Property Picture As String

    End Class

End Namespace
