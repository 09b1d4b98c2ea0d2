' Groups a list of filters under a collection name, added one at a time.
Option Strict

Imports System.Collections.Generic

Public Interface ISubFilter

    Property CollectionName() As String
    Property ListFilters() As List(Of IFilter)
    Sub AddFilter(ByVal Filter As IFilter)

End Interface
