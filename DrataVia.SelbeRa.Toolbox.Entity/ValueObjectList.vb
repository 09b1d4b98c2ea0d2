Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' ArrayList of value objects that is also its own enumerator and can expose one page at a time.
''' Set isPaged, PageSize and CurrentPage, then call MakePage to compute the page count and the
''' current page's offset and length. The indexer shifts indices by that offset and Count returns
''' that length, while MyBase keeps the full list. MakePage must be called again after adding items
''' or changing page settings, because nothing else updates these values. Sorting uses a stored
''' comparer that the Sort overloads replace.
''' </summary>
Public Class ValueObjectList
  Inherits System.Collections.ArrayList
  Implements IEnumerator, IDisposable

  'index position in the list for enumeration (ienumerator)
  Dim intPosition As Integer = -1
  'the current page being shown
  Dim intCurrentPage As Integer
  'is the list paged?
  Dim blnisPaged As Boolean
  'the calculated number of pages
  Dim intPageCount As Integer
  'the number of items in a page
  Dim intPageSize As Integer
  'the number of records in the list that were returned
  'something can have something set as page size, yet there are less records available
  Dim intRecordCount As Integer
  'how to compare this type of objects
  Dim objComparer As IComparer = New ListComparer
  'used for paging operations
  Dim intBegin As Integer
  ''' <summary>
  ''' Length of the current page slice, set by MakePage and, when unpaged, by Count.
  ''' </summary>
  Dim intEnd As Integer

  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)

  End Sub

  ''' <summary>
  ''' Starts on page 1 with 20 items per page; paging stays off until isPaged is set.
  ''' </summary>
  Public Sub New()
    Me.CurrentPage = 1
    Me.PageSize = 20
  End Sub

#Region "IEnumerator"

  Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
    ' Stops at Count - 1, so when paged the walk covers only the page length, and Current reads
    ' through the offset indexer.
    Dim blnValue As String = intPosition < (Me.Count - 1)

    If blnValue Then intPosition += 1
    Return blnValue
  End Function

  Public Sub Reset() Implements IEnumerator.Reset
    intPosition = -1
  End Sub

  Public ReadOnly Property Current() As Object Implements IEnumerator.Current
    Get
      Return Me(intPosition)
    End Get
  End Property

#End Region


#Region "Methods for Paging"

  ''' <summary>
  ''' Indices are relative to the current page: with PageSize 20 on page 3, index 0 reads base item
  ''' 40.
  ''' </summary>
  Default Public Overloads Property Item(ByVal intIndex As Integer) As Object
    Get
      Return (MyBase.Item((intIndex + intBegin)))
    End Get
    Set(ByVal Value As Object)
      MyBase.Item((intIndex + intBegin)) = Value
    End Set
  End Property

  Public Property Comparer() As IComparer
    Get
      Return objComparer
    End Get
    Set(Value As IComparer)
      objComparer = Value
    End Set
  End Property

  Public Property CurrentPage() As Int32
    Get
      Dim intValue As Integer = intCurrentPage

      If intCurrentPage < 1 Then intValue = 1
      ' Clamped on read only. Before MakePage, PageCount is 0, so the constructor's page 1 reads
      ' back as 0.
      If intCurrentPage > Me.PageCount Then intValue = PageCount

      Return intValue
    End Get
    Set(ByVal Value As Int32)
      intCurrentPage = Value
    End Set
  End Property

  Public Property PageSize() As Int32
    Get
      Return intPageSize
    End Get
    Set(ByVal Value As Int32)
      intPageSize = Value
    End Set
  End Property

  Public ReadOnly Property RecordCount() As Int32
    Get
      ' Zero means not yet computed, so the total is captured on first read and not refreshed
      ' after later adds.
      If intRecordCount = 0 Then
        intRecordCount = MyBase.Count
      End If

      Return intRecordCount
    End Get
  End Property

  Public Property isPaged() As Boolean
    Get
      Return blnisPaged
    End Get
    Set(ByVal Value As Boolean)
      blnisPaged = Value
    End Set
  End Property

  Public Overloads ReadOnly Property Count() As Int32
    Get
      ' Unpaged, this is the full list; paged, it is the page length from the last MakePage, or 0
      ' if MakePage never ran.
      If Not blnisPaged Then intEnd = MyBase.Count
      Return intEnd
    End Get
  End Property

  Public ReadOnly Property PageCount() As Int32
    Get
      Return intPageCount
    End Get
  End Property

  Public Overloads Sub Add(ByVal objItem As DrataVia.SelbeRa.Toolbox.Entity.IValueObject)
    MyBase.Add(objItem)
  End Sub

  Sub MakePage()
    intEnd = MyBase.Count
    intBegin = 0
    If blnisPaged Then
      ' A page size of 0 turns the whole list into a single page.
      If intPageSize = 0 Then intPageSize = MyBase.Count
      If intCurrentPage = 0 Then intCurrentPage = 1
      ' 45 items at size 20 gives Int(2.25)=2, plus 1 for the remainder, so 3 pages; page 3 begins
      ' at 40 and its length is cut from 20 to 5.
      intPageCount = Int(MyBase.Count / intPageSize)
      If MyBase.Count Mod intPageSize > 0 And MyBase.Count > intPageSize Then intPageCount += 1
      ' With 7 items at size 20, the division gives 0 and the remainder is not counted, so this
      ' sets 1 page.
      If MyBase.Count > 0 And intPageCount = 0 Then intPageCount = 1
      intBegin = (intCurrentPage - 1) * intPageSize
      intEnd = intPageSize
      If intEnd + intBegin > MyBase.Count Then intEnd = MyBase.Count - intBegin
    End If
    ' Enumeration restarts because the slice may have moved.
    intPosition = -1
  End Sub

  Public Overloads Sub Clear()
    ' Only the enumeration position resets; page offsets and the cached record count are kept.
    Me.Reset()
    MyBase.Clear()
  End Sub

  ''' <summary>
  ''' Sorts the whole underlying list, not just the current page; the comparer starts as a new
  ''' ListComparer.
  ''' </summary>
  Public Overloads Sub Sort()
    MyBase.Sort(Me.Comparer)
  End Sub
  Public Overloads Sub Sort(ByVal Comparer As System.Collections.IComparer)
    Me.Comparer = Comparer
    Me.Sort()
  End Sub

  ''' <summary>
  ''' Replaces the stored comparer, so later parameterless Sort calls keep using this property
  ''' ordering.
  ''' </summary>
  Public Overloads Sub Sort(ByVal PropertyName As String)
    Me.Comparer = New ListComparer(PropertyName)
    Me.Sort()
  End Sub
  Public Overloads Sub Sort(ByVal PropertyName As String, ByVal Desc As Boolean)
    Me.Comparer = New ListComparer(PropertyName, Desc)
    Me.Sort()
  End Sub
#End Region
End Class
