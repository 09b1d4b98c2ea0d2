''' <summary>
''' A list control whose items show or hide the DIVs named in their DependencyValue.
''' </summary>
Public Interface IDivObserver

    Property IsLinkableRefresh As Boolean
    Property ItemAlreadyChanged As Boolean

    Overloads Sub Update(ByVal Value As Object)
    Overloads Sub Update(ByVal Value As Object, ByVal isValueFromDB As Boolean)
    Overloads Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False)

End Interface
