' Serializable holder for an email action's settings, as plain string properties with no checks.
Namespace FormsModules
    <Serializable()>
    Public Class EmailActionConfig
        Public Property FormAlias As String
        Public Property SelectedDIVs As String
        Public Property Destination As String
        Public Property Title As String
        Public Property Message As String
    End Class
End Namespace
