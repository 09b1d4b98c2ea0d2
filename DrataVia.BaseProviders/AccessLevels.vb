''' <summary>
''' The built-in access levels that stand in access lists beside the role ids: every signed-in
''' user holds WFAuthenticatedUsers, an unknown user WFGuest.
''' </summary>
Public Enum AccessLevels As Integer
    WFAuthenticatedUsers = -2
    WFGuest = -6
End Enum
