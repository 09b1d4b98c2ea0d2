' A load-on-demand Telerik combo box that lists the context variables of a process, fetched
' through ContextManager with optional provider and category filters. Load sets up paging and
' attaches the ItemsRequested handler. Each request then calls ListAllItems, narrows the result by
' the typed text, takes one page of ItemsPerRequest items and adds them with the variable's path
' as the item value. ProcessId, PagerSize and the two filter strings are kept in ViewState so they
' survive postbacks. Setting either filter empties the loaded items so the next request fills them
' again. SetSelectedValue and GetSelectedValue restore and read the selection, and both fall back
' to free text when the value matches no variable.
Imports System.Text
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Domain.Context

Namespace UI

    Public Class LorvavexContextList
        Inherits RadComboBox

        ''' <summary>
        ''' Returns 0 when never set. ListAllItems passes this value to ContextManager.SetParams
        ''' before it lists any variables.
        ''' </summary>
        Public Property ProcessId As Integer
            Get
                If Me.ViewState("ProcessId") Is Nothing Then
                    Return 0
                Else
                    Return CInt(Me.ViewState("ProcessId"))
                End If
            End Get
            Set(value As Integer)
                Me.ViewState.Add("ProcessId", value)
            End Set
        End Property

        ''' <summary>
        ''' 0, the default when unset, means no paging: Load then leaves ItemsPerRequest, height and
        ''' virtual scrolling untouched.
        ''' </summary>
        Public Property PagerSize As Integer
            Get
                If Me.ViewState("PagerSize") Is Nothing Then
                    Return 0
                Else
                    Return CInt(Me.ViewState("PagerSize"))
                End If
            End Get
            Set(value As Integer)
                Me.ViewState.Add("PagerSize", value)
            End Set
        End Property

        Public Property FilterCategories As String
            Get
                ' Returns Nothing when never set, and ListAllItems then applies no category
                ' filter.
                Return Me.ViewState("FilterCategories")
            End Get
            Set(value As String)
                Me.ViewState.Add("FilterCategories", value)
                ' Items loaded under the previous filter would be stale, so they are dropped and
                ' the next drop-down request reloads them.
                Me.Items.Clear()
            End Set
        End Property

        Public Property FilterProviders As String
            Get
                Return Me.ViewState("FilterProviders")
            End Get
            Set(value As String)
                Me.ViewState.Add("FilterProviders", value)
                Me.Items.Clear()
            End Set
        End Property

        Private Sub LorvavexContextList_Init(sender As Object, e As EventArgs) Handles Me.Init
            ' This name must match the JavaScript function that LoadScripts registers.
            OnClientDropDownOpened = "OnClientDropDownOpenedHandler"
        End Sub

        Private Sub LorvavexContextList_Load(sender As Object, e As EventArgs) Handles Me.Load

            MarkFirstMatch = True

            EnableLoadOnDemand = True
            ItemRequestTimeout = 800
            ' The handler is attached on every Load because event wiring is not kept across
            ' requests.
            AddHandler ItemsRequested, AddressOf ItemsRequestedHandler

            If String.IsNullOrWhiteSpace(EmptyMessage) Then
                EmptyMessage = MngGlossary.GetText("selvalue")
            End If

            If PagerSize > 0 Then
                ' Height is derived only when none was set. For example, PagerSize 10 with no
                ' height gives Unit.Pixel(200), 20 pixels per row.
                If Me.Height.Value = 0 Then
                    Me.Height = Unit.Pixel(20 * PagerSize)
                End If
                ShowMoreResultsBox = True
                EnableVirtualScrolling = True
                ItemsPerRequest = PagerSize
            End If

            LoadScripts()

        End Sub

        Private Sub LoadScripts()
            Dim _scriptBuilder As New StringBuilder()
            _scriptBuilder.AppendLine()
            _scriptBuilder.AppendLine("function OnClientDropDownOpenedHandler(sender, eventArgs) {")
            ' When the drop-down opens with items already loaded, it asks the server again with
            ' the current text; with no items it does nothing here.
            _scriptBuilder.AppendLine("    if (sender.get_items().get_count() == 0) {")
            _scriptBuilder.AppendLine("        return;")
            _scriptBuilder.AppendLine("    } else {")
            _scriptBuilder.AppendLine("        sender.requestItems(sender.get_text(), true);")
            _scriptBuilder.AppendLine("    }")
            _scriptBuilder.AppendLine("}")

            ' The fixed type and key register the block once per page, even when the page holds
            ' several of these controls.
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "LorvavexContextList", _scriptBuilder.ToString(), True)

            Dim stringBuilder As New StringBuilder()
            stringBuilder.AppendLine("<STYLE>")
            stringBuilder.AppendLine("  .RadComboBoxDropDown .rcbImage{")
            stringBuilder.AppendLine("      width:20px;")
            stringBuilder.AppendLine("      height:20px;")
            stringBuilder.AppendLine("  }")
            stringBuilder.AppendLine("</STYLE>")

            ' False for addScriptTags, because the block already carries its own STYLE tags.
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "LorvavexContextListCSS", stringBuilder.ToString(), False)
        End Sub

        ''' <summary>
        ''' Text and items are emptied as well as the selection, so no stale entry remains and the
        ''' next open loads the list afresh.
        ''' </summary>
        Public Overrides Sub ClearSelection()
            Text = String.Empty
            Items.Clear()
            MyBase.ClearSelection()
        End Sub

        Public Function GetSelectedValue() As String
            Dim result As String

            ' When nothing was picked from the list, the typed text is returned trimmed. For
            ' example, "  abc " gives "abc", and a null Text gives an empty string.
            If String.IsNullOrWhiteSpace(SelectedValue) Then
                If Text IsNot Nothing Then
                    result = Text.Trim
                Else
                    result = String.Empty
                End If
            Else
                result = SelectedValue
            End If

            Return result
        End Function

        Public Sub ItemsRequestedHandler(sender As Object, e As RadComboBoxItemsRequestedEventArgs)
            Dim ddl = DirectCast(sender, RadComboBox)

            ' The full list is fetched on every request, and the search and paging below run in
            ' memory over it.
            Dim _lorvavexContextVariables = ListAllItems()

            If Not String.IsNullOrWhiteSpace(e.Text) Then
                ' The match is a case-insensitive substring test on Name. If no name matches, the
                ' filter is dropped and the unfiltered list is paged instead, so typing "xyz" with
                ' no match still shows every variable.
                If _lorvavexContextVariables.Where(Function(i) i.Name.ToLower.Contains(e.Text.ToLower)).Select(Function(i) i).Any Then
                    _lorvavexContextVariables = _lorvavexContextVariables.Where(Function(i) i.Name.ToLower.Contains(e.Text.ToLower)).Select(Function(i) i)
                End If
            End If

            ' An empty result only sets the glossary message and returns, without setting
            ' EndOfItems or adding items.
            If _lorvavexContextVariables Is Nothing OrElse _lorvavexContextVariables.Count = 0 Then
                e.Message = MngGlossary.GetText("constvalue")
                Exit Sub
            End If

            Dim totalItems As Integer = _lorvavexContextVariables.Count
            ' Trace with 25 variables, ItemsPerRequest 10 and 20 items already loaded: endOffset
            ' is 30, capped to 25. Skip 20 and Take 10 then yield 5 items, the message reads "25 /
            ' 25" and EndOfItems is true. Without paging, endOffset is simply the total.
            Dim endOffset As Integer = If(ItemsPerRequest > 0, e.NumberOfItems + ItemsPerRequest, totalItems)
            If endOffset > totalItems Then endOffset = totalItems

            If ItemsPerRequest > 0 Then
                _lorvavexContextVariables = _lorvavexContextVariables.Select(Function(i) i) _
                .Skip(e.NumberOfItems) _
                .Take(ItemsPerRequest)
            End If

            For Each item In _lorvavexContextVariables
                Dim newItem As New RadComboBoxItem() With {
                    .Text = item.Name,
                    .Value = item.Path,
                    .ToolTip = item.Description,
                    .ImageUrl = GetItemIcon(item)
                }
                If Not ddl.Items.Contains(newItem) Then
                    ddl.Items.Add(newItem)
                End If
            Next

            ' EndOfItems tells the combo box to stop offering more results once the last page has
            ' been served.
            e.EndOfItems = (endOffset = totalItems)
            e.Message = $"{endOffset} / {totalItems}"

            e.Context.Add("searchText", "searchText")

        End Sub

        ''' <summary>
        ''' Empty Icon gives a fixed inline PNG data URI. A non-base64 icon not already under
        ''' /wfcontent/ (checked case-insensitively) is prefixed, so "flag.png" becomes
        ''' "/wfcontent/wfworkflow/flag.png". Base64 icons and paths such as "/WFContent/x.png" are
        ''' returned unchanged.
        ''' </summary>
        Friend Shared Function GetItemIcon(contextitem As ContextVariable) As String
            If String.IsNullOrWhiteSpace(contextitem.Icon) Then
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEYAAABGCAMAAABG8BK2AAAAK3RFWHRDcmVhdGlvbiBUaW1lAHF1aSAxIGZldiAyMDI0IDA5OjQ3OjU4IC0wMzAwgmZhQwAAAAd0SU1FB+gCAQw3Co13twQAAAAJcEhZcwAAHsEAAB7BAcNpVFMAAAAEZ0FNQQAAsY8L/GEFAAAC+lBMVEXW1tbY19bW2NjR09TQ0tPS1da2v8SNn6uDmKWBlqSQoq3Mz9LW1tiptb1WeYxAaYBFaoBCaoBGbIHP0tS9xMldfpFDan9KcIaerLWJnKhNcYasuL9lgZJtiJjY2dpifo9AaH9yjJvCyczY2Ng9aH99lKHLz9K6w8iUpK7T1tfU1teisLlSdYiuucCZqLJIbYJfgJN9lqXFzM/Y2NZ0i5o8Zn1Jb4Ryj57Eys7N0NLU1dZqhZY+aH5Vd4tdfI5CaX/S19vP19zT2NuBlqPC1OKIwvJ/vPKAvPF/u/GNwvHJ1uHa2djR1NbR2N2cx+xCrPcyqPY2qPY0qPY4qvaBwfXQ2N5AaoCWprCTxO0+qfVAq/ahyOrHzdB6kZ6yvMLG1eJutvMvp/Y6qPZMrvWtzOl1jpy7xMja2Ne/0uNitfVuuPLA0+Jwi5q20OVSsPU+qvbB1ObW2NqlyulRr/Q8qfY4qPZ2vffS2N46Zn2Owu46qvc8qPWhx+zU2dyGm6jH1uF5u/JGrfeqzOvKztFbe47E1OJltfS4wcZnhJWrzu06qPXW2tuZxe08qveDvvCNoKs+qfaSwvDU2tzM19+cx+7W2t1QcobD1OFJr/iyz+exzulSsfZxuPJjgJJlgpRIrvZPdIiFmqeIwPHQ1NXY19XH1uRsuPary+jS1NWYp7HB0+VdsvRYsPSmsrq50edXsva/0+RVsPVwu/V9k6E9rPeKwvKxu8HM1+B9vfRptfRKrvaJnKe80edXeIuxzubU2NqcyO5DrfiGwPK2wMWHmqZHrvajyu2aqrROsfdRsPa80uSszOyfsLmPpLCfsLqfx+1Cq/aAvfLO2N+Ev/KVxPDU2t7c2ti41/FmufhFrfecyPDW2dy71Omkz/Gmz/Gf0PVtu/ZEq/aSyPRDrvhGq/VAqfVtuPTO1+B8vPKEv/Fst/RKrvW0zuba2tpmtfR6vvXQ1txdtvnM09x+vvPQ1dqCvfExqfety+m81OlYtPjL1d+ny+y60uXJ1d4+2ckDAAAAAXRSTlMAQObYZgAABExJREFUeNrtlml0E1UUx+dNDEgb6HTSJaUQQ6ZrGqg6UhtaltYKglZII6lT2qqhNi2IBSWCqdgWrWBTNgURRagKKtaqqFjFBRdcqPu+71sVkNUVPMeXNvclrRzOnfngB4//+TQf5pd3//f+7wvH/a9/VV712vQPCNlx9Iha7fmL70/Ze2Sry69Su7uLpH4V/f5HiVKv8vE5u/8kfQ7T+YtT0aBff+tT1oJt07RQFM+hwxHHMa9r0kRRlAMHwxip62efNopv336G8Tb/NF8bZf7uPXuBIv/Qrc0YRXH9WMAmcM3X32zEa/u334VL+r4o7Ezg08/w+vyLL78CSsuursjpk1Wk6P0PPqwDzEcff4KMKzHzYQXfp79TtjJE8b/7HkFS0l59DfR6Jn0PvPFmfYhS8tbbXiTFuNPiju1RfluHgY7pK00t0Ov1a5EUWb/FIvZKaHtJTzi+5mWgKLu6ZORZbFk5QoiSstNBOLmzEYa9/oUXzUgK9/wGOEz+iFyJ2jvZD5Sy1huQ9krW4QkhyvilcfSjHc88CxU5n5uOpaRVCGDMU5XUXv7pdlZS7VwJSTE+ARUl2DvGEE6azSh1M588G2tv6Wiw171CRzhvw+OwHj3bq7D2Gh4dB4eJGVRO7e18jFFmzgjgKJxhSR6bmIdzDRwpXL0M7H1kWzHSXnN13nho0pB06qa5aivMne+hzdjpdVSMBnvFDonae/8DHkhS+4NYY+7JEMFecUsmtffedqD47puDpehNQ2FisqPu5LlNm+/yMXvvxlL4yjaguG+Ppk1a1MpWteuOQpy9xJx+G7N3QzWlBBZvhBXjaZyCtJcmKQYo11byhJt3y62Msr4Zm4HoCpaBm5IpRV5bC8a03LwOSSH6gaxJQinNo3zjcmiSx796DdIYW1Y2DG9OMEmk+Ep/qKSVrlXIFUP4ZDs0yXJGOaUEWtltsmw5NgPSknGsSUurgxm4fiq72hobkLtXuiZ1YZ8myc3XQaxLZtUg7ZUdVzN77SMNtKSGRrYcmhbzSIpuVE7oLOJCE113XAGzVym7ahHSXoPJDhRLqoNWMO+yy+Ffj++KBdgmxQ2D5WC5xErzJ8+5FCamrnYucvdK1ovZussLNslbUwvGOGfNxiapnC0qIbGSukkuuPAithyqsBnQJbmB4i61UR+Kz2fLoWwGdjnoTPbQBSnEZpxDf7v43KnTnCU9cp2HvCCJbTBQaAaMlEKKzpw4qVdnTZ6CtTedZUAcYQ36QCYUMBViV4w1Lx8oYweYSY9kJnJcMYqcdhprUs7puQ5VGsOMMY5KBGPEbHv8ySoUf8qpBOzNYvaqlZA40gaHSY/XTEnJyGTWJGmEiGJKalq4iScJGimW3tkIaZjGmoThcZHXcJKo6TjC0GRDZBDi4mMFUfWTkGjSRyaNGAYPiRHUKlaMMvbLpX7AwBPValBUdP/UE153gmrpjrE7iIbnv6+/AYfZzn2+4pl3AAAAAElFTkSuQmCC"
            ElseIf Not contextitem.IsBase64Icon AndAlso Not contextitem.Icon.ToLower.StartsWith("/wfcontent/") Then
                Return $"/wfcontent/wfworkflow/{contextitem.Icon}"
            End If

            Return contextitem.Icon

        End Function

        Public Sub SetSelectedValue(selValue As String)

            Dim contextvar As ContextVariable

            ' Items are cleared first, so after this call the list holds at most one item, and a
            ' blank selValue leaves it empty with nothing selected.
            Me.Items.Clear()

            If Not String.IsNullOrWhiteSpace(selValue) Then

                ' The lookup is by exact, case-sensitive Path over the same filtered list the
                ' drop-down shows.
                contextvar = ListAllItems().Where(Function(i) i.Path = selValue).Select(Function(i) i).FirstOrDefault

                If Not contextvar Is Nothing Then

                    Me.Items.Add(New RadComboBoxItem() With {
                            .Text = contextvar.Name,
                            .Value = contextvar.Path,
                            .ToolTip = contextvar.Description,
                            .ImageUrl = GetItemIcon(contextvar)})

                Else
                    ' A value that matches no variable is kept as an item whose text and value are
                    ' the raw string, so typed constants survive a round trip through
                    ' GetSelectedValue.
                    Me.Items.Add(New RadComboBoxItem() With {
                            .Text = selValue,
                            .Value = selValue
                            })
                End If
                Me.SelectedIndex = 0

            End If

        End Sub

        ''' <summary>
        ''' Both filters are split on ';' and deduplicated case-insensitively, keeping the first
        ''' spelling: "A;a;B" gives A and B. Empty segments are kept, so "a;;b" adds an empty string
        ''' once.
        ''' </summary>
        Public Function ListAllItems() As IEnumerable(Of ContextVariable)
            Dim providers As New List(Of String)
            Dim categories As List(Of String)

            If Not String.IsNullOrWhiteSpace(FilterProviders) Then
                For Each prov As String In FilterProviders.Split(";"c)
                    If Not providers.Contains(prov, StringComparer.InvariantCultureIgnoreCase) Then
                        providers.Add(prov)
                    End If
                Next
            End If

            categories = New List(Of String)

            If Not String.IsNullOrWhiteSpace(FilterCategories) Then
                For Each cat As String In FilterCategories.Split(";"c)
                    If Not categories.Contains(cat, StringComparer.InvariantCultureIgnoreCase) Then
                        categories.Add(cat)
                    End If
                Next
            End If

            ' This runs on every call, ahead of the listing, with ProcessId and -1 for the other
            ' three arguments.
            DrataVia.WFWorkflow.Domain.Context.ContextManager.SetParams(ProcessId, -1, -1, -1)

            ' When a filter string is blank, an empty list is passed for it.
            Return DrataVia.Library.ContextManagement.ContextManager.ListContextVariablesbyProvider(providers, categories)

        End Function

    End Class

End Namespace
