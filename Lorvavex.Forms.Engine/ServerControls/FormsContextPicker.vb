' Implements a Telerik combo box that offers context variables and a form's data-source return
' values as selectable paths, loaded on demand in pages. On Load it sets load-on-demand, sizing
' and paging from PagerSize, registers a client script and style, and attaches
' ItemsRequestedHandler. Each items request calls ListAllItems, which rebuilds the full list from
' the context manager and the configuration of the form in FormId, then filters and slices it.
' Value converts between a stored path and the displayed item.
Imports System.Text
Imports System.Web.UI.WebControls
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Management
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace ServerControls
    Public Class FormsContextPicker
        Inherits RadComboBox


#Region "Private Variables"
        Dim myDropDown As RadComboBox
        ''' <summary>
        ''' Page size for load-on-demand; the constructor sets 10, and zero or less turns paging off
        ''' in Load.
        ''' </summary>
        Private _PagerSize As Integer
#End Region

#Region "Public Properties"
        Public Sub New()
            PagerSize = 10
        End Sub

        Public Property PagerSize As Integer
            Get
                Return _PagerSize
            End Get
            Set(value As Integer)
                _PagerSize = value
            End Set
        End Property


        ''' <summary>
        ''' Kept in ViewState so it survives postbacks; it returns 0 until set, and ListAllItems
        ''' uses it to look up the form configuration.
        ''' </summary>
        Public Property FormId() As Integer
            Set(ByVal value As Integer)
                ViewState.Add("FormId", value)
            End Set
            Get
                If ViewState("FormId") Is Nothing Then
                    Return 0
                Else
                    Return ViewState("FormId")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Also kept in ViewState; it defaults to True when never set, which makes ListAllItems
        ''' include the context manager's variables.
        ''' </summary>
        Public Property IncludeContext() As Boolean
            Set(ByVal value As Boolean)
                ViewState.Add("IncludeContext", value)
            End Set
            Get
                If ViewState("IncludeContext") Is Nothing Then
                    Return True
                Else
                    Return ViewState("IncludeContext")
                End If
            End Get
        End Property

#End Region

#Region "Eventos"
        Private Sub FormsContextPicker_Init(sender As Object, e As EventArgs) Handles Me.Init
            ' Points the client dropdown-opened event at the function that LoadScripts registers
            ' during Load, so the two names must stay the same.
            OnClientDropDownOpened = "OnClientDropDownOpenedHandler"
        End Sub

        Private Sub FormsContextPicker_Load(sender As Object, e As EventArgs) Handles Me.Load
            MyBase.MarkFirstMatch = True
            MyBase.EnableLoadOnDemand = True
            MyBase.ItemRequestTimeout = 800

            'serão carregados todos os itens e depois eles serão demonstrados parcialmente com paginação
            AddHandler ItemsRequested, AddressOf Me.ItemsRequestedHandler

            If String.IsNullOrWhiteSpace(Me.EmptyMessage) Then
                MyBase.EmptyMessage = MngGlossary.GetText("addvalue")
            End If

            ' Example: a PagerSize of 10 with no height set gives a 200-pixel dropdown, room for
            ' ten 20-pixel rows. A PagerSize of 0 sets ItemsPerRequest to 0, which
            ' ItemsRequestedHandler reads as sending everything at once.
            If PagerSize > 0 Then
                If MyBase.Height.Value = 0 Then
                    MyBase.Height = Unit.Pixel((20 * PagerSize))
                End If
                MyBase.ShowMoreResultsBox = True
                MyBase.EnableVirtualScrolling = True
                MyBase.ItemsPerRequest = PagerSize
            Else
                MyBase.ItemsPerRequest = 0
            End If
            LoadScripts()
        End Sub

        Private Sub LoadScripts()
            Dim sbObject As StringBuilder = New StringBuilder
            sbObject.AppendLine()
            sbObject.AppendLine("function OnClientDropDownOpenedHandler(sender, eventArgs) {")
            sbObject.AppendLine("    if (sender.get_items().get_count() == 0) {")
            sbObject.AppendLine("        return;")
            sbObject.AppendLine("    } else {")
            sbObject.AppendLine("        sender.requestItems(sender.get_text(), true);")
            sbObject.AppendLine("    }")
            sbObject.AppendLine("}")
            ' Registered under a fixed type and key, so several pickers on one page emit the
            ' function only once. When the list already holds items, opening the dropdown asks the
            ' server for items again using the current text.
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "FormsContextPicker", sbObject.ToString(), True)

            Dim sbCSS As StringBuilder = New StringBuilder
            sbCSS.AppendLine("<STYLE>")
            sbCSS.AppendLine("  .RadComboBoxDropDown .rcbImage{")
            sbCSS.AppendLine("      width:20px;")
            sbCSS.AppendLine("      height:20px;")
            sbCSS.AppendLine("  }")
            sbCSS.AppendLine("</STYLE>")
            ' The last argument False means no script tags are added, so the STYLE markup is
            ' written to the page as it stands; it sizes item images to 20 by 20 pixels.
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "FormsContextPickerCSS", sbCSS.ToString(), False)

        End Sub

        '''<summary>Método executado conforme itens são requisitados para o componente</summary>
        Public Sub ItemsRequestedHandler(sender As Object, e As RadComboBoxItemsRequestedEventArgs)
            Dim combo As RadComboBox = CType(sender, RadComboBox)
            ' The full list is rebuilt on every request; the filtering and paging below work on it
            ' in memory.
            Dim allItems As IEnumerable(Of ContextVariable) = ListAllItems()

            ' If the typed text equals some name exactly, ignoring case, the whole list is kept,
            ' so a picked item still shows alongside all others. Otherwise only names containing
            ' the text, compared case-insensitively, remain.
            If Not String.IsNullOrWhiteSpace(e.Text) Then
                If (allItems.Where(Function(i) i.Name.Equals(e.Text, StringComparison.InvariantCultureIgnoreCase))).Select(Function(i) i).Any = False Then
                    allItems = allItems.Where(Function(i) i.Name.ToLower.Contains(e.Text.ToLower)).Select(Function(i) i)
                End If
            End If

            ' With no items or no matches, only a message is returned and nothing is added to the
            ' combo.
            If allItems Is Nothing OrElse allItems.Count = 0 Then
                e.Message = MngGlossary.GetText("constvalue")
                Exit Sub
            End If

            ' NumberOfItems is how many items the client already holds, so it marks the start of
            ' the next page. Example: 25 items, ItemsPerRequest 10 and NumberOfItems 20 give an
            ' endOffset of 30, which is clamped to 25.
            Dim itemOffset As Integer = e.NumberOfItems
            Dim endOffset As Integer = itemOffset + Me.ItemsPerRequest
            Dim itemsCount As Integer = allItems.Count

            If endOffset > itemsCount OrElse Me.ItemsPerRequest = 0 Then
                endOffset = itemsCount
            End If

            If Not Me.ItemsPerRequest = 0 Then
                ' In the example above, Skip 20 and Take 10 yield the last 5 items.
                allItems = allItems.Select(Function(i) i).Skip(e.NumberOfItems).Take(Me.ItemsPerRequest)
            End If

            For Each member As ContextVariable In allItems
                Dim item As RadComboBoxItem = New RadComboBoxItem With {
                    .Text = member.Name,
                    .Value = member.Path,
                    .ToolTip = member.Description,
                    .ImageUrl = member.Icon}
                If Not combo.Items.Contains(item) Then
                    combo.Items.Add(item)
                End If
            Next

            ' EndOfItems becomes true once the page reaches the last item (25 = 25 in the
            ' example), and the message shows loaded over total, such as 25 / 25. With paging off,
            ' both numbers equal the total.
            e.EndOfItems = endOffset = itemsCount
            e.Message = String.Format("{0} / {1}", endOffset, itemsCount)
            CType(e.Context, IDictionary(Of String, Object)).Add("searchText", "searchText")
        End Sub

        Public Function ListAllItems() As IEnumerable(Of ContextVariable)
            Dim listaContexto As New List(Of ContextVariable)
            If Me.IncludeContext Then
                listaContexto = ContextManager.ListContextVariables(Nothing).ToList
            End If

            Dim configFormulario As FormularioConfig = FormConfigManager.GetInfo(FormId)

            ' An unknown or unset FormId yields no configuration, leaving only the context
            ' variables, or an empty list when IncludeContext is False.
            If configFormulario IsNot Nothing Then
                Dim dataSources As IEnumerable(Of DataSourceConfig) = Configuration.ConfigurationManager.GetDataSourcesConfig(configFormulario)
                If Not dataSources Is Nothing AndAlso dataSources.Any Then
                    For Each cfgDataSource As DataSourceConfig In dataSources
                        ' Data sources without return values add nothing.
                        If cfgDataSource.ReturnValues IsNot Nothing Then
                            Dim fmt As DataSourceProvider = FormsDataSources.GetProvider(cfgDataSource.Provider)
                            ' A single return value is shown under the data source title alone,
                            ' while several are each named Title:ReturnName so they can be told
                            ' apart. Either way Path takes the form
                            ' %%|dataSourceIdentifier|accessPath%%, which is what Value stores.
                            If cfgDataSource.ReturnValues.Count = 1 Then
                                Dim returnValue As DataSourceReturn = cfgDataSource.ReturnValues.First

                                Dim dt As ContextVariable = New ContextVariable With {
                                    .Category = fmt.Identifier,
                                    .ContextIdentifier = FormId.ToString,
                                    .Icon = fmt.Icon,
                                    .IsBase64Icon = True,
                                    .Name = String.Format("{0}", cfgDataSource.Title),
                                    .Path = String.Format("%%|{0}|{1}%%", cfgDataSource.Identifier, returnValue.AccessPath)
                                }
                                listaContexto.Add(dt)
                            Else
                                For Each returnValue As DataSourceReturn In cfgDataSource.ReturnValues
                                    Dim dt As ContextVariable = New ContextVariable With {
                                        .Category = fmt.Identifier,
                                        .ContextIdentifier = FormId.ToString,
                                        .Icon = fmt.Icon,
                                        .IsBase64Icon = True,
                                        .Name = String.Format("{0}:{1}", cfgDataSource.Title, returnValue.Name),
                                        .Path = String.Format("%%|{0}|{1}%%", cfgDataSource.Identifier, returnValue.AccessPath)
                                    }

                                    listaContexto.Add(dt)
                                Next
                            End If
                        End If
                    Next
                End If
            End If

            ' Sorting by Category then Name means paging in ItemsRequestedHandler slices the same
            ' ordered list on each request, given the same sources.
            Return listaContexto.Select(Function(c) c).OrderBy(Function(c) c.Category).ThenBy(Function(c) c.Name)
        End Function

        Public Property Value As String
            Set(value As String)
                ' The setter first clears the text, selection and items, so any earlier value is
                ' dropped even when the new value is empty.
                MyBase.Text = String.Empty
                MyBase.ClearSelection()
                MyBase.Items.Clear()

                If Not String.IsNullOrWhiteSpace(value) Then
                    ' Looks up the path across the full list; a path with no match is kept as
                    ' plain text instead of becoming an item.
                    Dim ctx As ContextVariable = ListAllItems.Where(Function(i) i.Path = value).Select(Function(i) i).FirstOrDefault

                    If ctx Is Nothing Then
                        MyBase.Text = value
                    Else
                        MyBase.Items.Add(New RadComboBoxItem With {.Text = ctx.Name, .Value = ctx.Path, .ToolTip = ctx.Description, .ImageUrl = ctx.Icon, .Selected = True})
                    End If
                End If
            End Set
            Get
                ' The getter prefers the selected item's path, falls back to the trimmed typed
                ' text only when custom text is allowed, and otherwise returns an empty string.
                Dim comboValue As String = MyBase.SelectedValue
                If Not String.IsNullOrWhiteSpace(comboValue) Then
                    Return comboValue
                ElseIf MyBase.AllowCustomText AndAlso MyBase.Text IsNot Nothing Then
                    Return MyBase.Text.Trim
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region


    End Class


End Namespace
