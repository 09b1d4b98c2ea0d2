' Keeps the whole list in ViewState and returns the current page's slice through PageDataItems.
' RenderContents writes postback links that carry a page index as the event argument. On postback,
' RaisePostBackEvent checks that index against PageCount, stores it in CurrentPage and raises
' PageChanged so the page can rebind. Every setting lives in ViewState under its own key and falls
' back to a default when unset. Assigning DataSource resets CurrentPage to 0, so set the list
' before choosing a page.
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Pages a list held by the control itself: the page sets DataSource once, binds PageDataItems and
''' rebinds them on PageChanged. The list is kept in ViewState, so its items must be serializable.
''' The links are laid out by Separators and Navigation inside the RootElement tag.
''' </summary>
<ToolboxData("<{0}:WebPaging runat=server></{0}:WebPaging>")>
Public Class WebPaging
    Inherits WebControl
    Implements IPostBackEventHandler

    Public Event PageChanged As EventHandler

    Public Property PageSize As Integer
        Get
            ' Defaults to 10 rows per page when never set.
            Return If(ViewState("PageSize") Is Nothing, 10, CInt(ViewState("PageSize")))
        End Get
        Set(value As Integer)
            ViewState("PageSize") = value
        End Set
    End Property

    ''' <summary>Zero-based index of the page shown.</summary>
    Public Property CurrentPage As Integer
        Get
            Return If(ViewState("CurrentPage") Is Nothing, 0, CInt(ViewState("CurrentPage")))
        End Get
        Set(value As Integer)
            ViewState("CurrentPage") = value
        End Set
    End Property

    Public Property Separators As SeparatorOption
        Get
            Return If(ViewState("Separators") Is Nothing, SeparatorOption.None, CType(ViewState("Separators"), SeparatorOption))
        End Get
        Set(value As SeparatorOption)
            ViewState("Separators") = value
        End Set
    End Property

    Public Property Navigation As NavigationOption
        Get
            Return If(ViewState("Navigation") Is Nothing, NavigationOption.AllNeededOnly, CType(ViewState("Navigation"), NavigationOption))
        End Get
        Set(value As NavigationOption)
            ViewState("Navigation") = value
        End Set
    End Property

    Public Property RootElement As PagingRootElement
        Get
            Return If(ViewState("RootElement") Is Nothing, PagingRootElement.Div, CType(ViewState("RootElement"), PagingRootElement))
        End Get
        Set(value As PagingRootElement)
            ViewState("RootElement") = value
        End Set
    End Property

    ''' <summary>
    ''' Setting a new list goes back to the first page.
    ''' </summary>
    Public Property DataSource As IEnumerable
        Get
            Return CType(ViewState("DataSource"), ArrayList)
        End Get
        Set(value As IEnumerable)
            ' Copies the items into an ArrayList, so later changes to the caller's collection do
            ' not reach the stored list.
            ViewState("DataSource") = If(value Is Nothing, Nothing, New ArrayList(value.Cast(Of Object)().ToList()))
            CurrentPage = 0
        End Set
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            Dim items As ArrayList = ViewState("DataSource")
            ' With no list, or a PageSize of zero or less, there are no pages, so nothing renders
            ' and every postback is ignored.
            If items Is Nothing OrElse PageSize <= 0 Then Return 0
            ' The division is floating-point before rounding up, e.g. 23 items with PageSize 10
            ' gives 2.3, which becomes 3 pages.
            Return CInt(Math.Ceiling(items.Count / PageSize))
        End Get
    End Property

    Public ReadOnly Property PageDataItems As IEnumerable
        Get
            Dim items As ArrayList = ViewState("DataSource")
            If items Is Nothing Then Return New ArrayList()
            ' For CurrentPage 2 and PageSize 10, this skips 20 items and returns up to the next
            ' 10. A page past the end yields an empty list.
            Return items.Cast(Of Object)().Skip(CurrentPage * PageSize).Take(PageSize).ToList()
        End Get
    End Property

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim page As Integer
        ' A non-numeric or out-of-range argument is dropped silently, without changing the page or
        ' raising PageChanged.
        If Integer.TryParse(eventArgument, page) AndAlso page >= 0 AndAlso page < PageCount Then
            CurrentPage = page
            RaiseEvent PageChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            ' Picks the outer tag that WebControl renders around the contents.
            Select Case RootElement
                Case PagingRootElement.P : Return HtmlTextWriterTag.P
                Case PagingRootElement.Ul : Return HtmlTextWriterTag.Ul
                Case Else : Return HtmlTextWriterTag.Div
            End Select
        End Get
    End Property

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        Dim count As Integer = PageCount
        ' With one page or none, the root tag is still written, but it stays empty.
        If count <= 1 Then Exit Sub
        Dim always As Boolean
        ' Navigation is tested as bit flags. The "Always" bits show a link on every page, while
        ' the "NeededOnly" bits hide it on the edge page it would point to.
        always = (Navigation And NavigationOption.FirstAndLastAlways) <> 0
        If always OrElse ((Navigation And NavigationOption.FirstAndLastNeededOnly) <> 0 AndAlso CurrentPage > 0) Then RenderLink(writer, 0, "&laquo;", SeparatorOption.FirstAndLast)
        always = (Navigation And NavigationOption.PreviousAndNextAlways) <> 0
        ' On page 0 with the Always flag set, Math.Max keeps this link pointing at page 0.
        If always OrElse ((Navigation And NavigationOption.PreviousAndNextNeededOnly) <> 0 AndAlso CurrentPage > 0) Then RenderLink(writer, Math.Max(CurrentPage - 1, 0), "&lsaquo;", SeparatorOption.PreviousAndNext)
        For i As Integer = 0 To count - 1
            RenderLink(writer, i, (i + 1).ToString(), SeparatorOption.PageNumbers)
        Next
        ' Reuses the previous/next flag computed above, so the next link follows the same setting
        ' as the previous link.
        If always OrElse ((Navigation And NavigationOption.PreviousAndNextNeededOnly) <> 0 AndAlso CurrentPage < count - 1) Then RenderLink(writer, Math.Min(CurrentPage + 1, count - 1), "&rsaquo;", SeparatorOption.PreviousAndNext)
        ' Recomputed because `always` was overwritten by the previous/next test.
        always = (Navigation And NavigationOption.FirstAndLastAlways) <> 0
        If always OrElse ((Navigation And NavigationOption.FirstAndLastNeededOnly) <> 0 AndAlso CurrentPage < count - 1) Then RenderLink(writer, count - 1, "&raquo;", SeparatorOption.FirstAndLast)
    End Sub

    Private Sub RenderLink(writer As HtmlTextWriter, pageIndex As Integer, text As String, kind As SeparatorOption)
        If RootElement = PagingRootElement.Ul Then writer.RenderBeginTag(HtmlTextWriterTag.Li)
        ' Only the numbered link of the current page becomes a non-clickable span with class
        ' "current". First, previous, next and last links stay clickable even when they point to
        ' the current page.
        If pageIndex = CurrentPage AndAlso kind = SeparatorOption.PageNumbers Then
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "current")
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
        Else
            ' The page index is the postback argument that RaisePostBackEvent parses.
            writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, pageIndex.ToString()))
            writer.RenderBeginTag(HtmlTextWriterTag.A)
        End If
        writer.Write(text)
        writer.RenderEndTag()
        If RootElement = PagingRootElement.Ul Then writer.RenderEndTag()
        ' The separator is written after each link whose kind is set in Separators, including the
        ' final one. In Ul mode it falls outside the li element.
        If (Separators And kind) <> 0 Then writer.Write(" | ")
    End Sub

End Class
