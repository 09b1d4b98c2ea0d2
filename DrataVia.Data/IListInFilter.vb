' Filter holding a property name, an untyped value list and a NotIn flag.
Option Strict

Imports System.Collections

Public Interface IListInFilter
    Inherits IFilter

    Property Values() As ArrayList
    Property NotIn() As Boolean

End Interface
