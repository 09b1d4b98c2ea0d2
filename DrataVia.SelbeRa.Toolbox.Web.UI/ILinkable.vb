''' <summary>
''' A form control that reloads itself when a control it is linked to changes.
''' </summary>
Public Interface ILinkable

    Overloads Sub Refresh(Optional ByVal dependenciesOnly As Boolean = False)

End Interface
