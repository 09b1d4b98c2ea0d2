''' <summary>
''' A form control that keeps files in the form's folders; Initialized tells whether its folder
''' has been set up for the current record.
''' </summary>
Public Interface IControleDiretorios

    Property Enabled As Boolean
    Property Initialized As Boolean

End Interface
