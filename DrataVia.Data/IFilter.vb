' Base contract shared by every filter kind: a settable property name.
Option Strict

Public Interface IFilter

    Property PropertyName() As String

End Interface
