' Sort key made of one property name plus its direction flag.
Option Strict

Public Interface ISortCriteria

    Property PropertyName() As String
    Property Ascending() As Boolean

End Interface
