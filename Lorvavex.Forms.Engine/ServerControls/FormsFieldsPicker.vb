' Builds a Telerik combo box that lets users pick a form field or context variable and stores the
' chosen item's path token as its value. ListAllItems collects context variables and this form's
' field entries, then sorts them. ItemsRequestedHandler filters and pages that list for
' load-on-demand requests. The Value setter uses the same list to turn a stored path or identifier
' back into one selected item. Init and Load must both run so the client handler name and the
' script that defines it are set up together.
Imports System.Text
Imports Telerik.Web.UI
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Management
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ServerControls
    Public Class FormsFieldsPicker
        Inherits RadComboBox

        ''' <summary>
        ''' Embedded image data URI used as the ImageUrl of every form-field item, so no separate
        ''' image file is needed.
        ''' </summary>
        Const FIELDICON As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABkAAAAZCAYAAADE6YVjAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAGlSURBVHgBvZU/VsJAEMZnFuw5QipfSm9AbiA3MPTwiL2GKIUlvCfQiicg3gBvQBmxEG6AHU9kx90Ywh8x2U14fEU2mZfsb2c2+w3ACYRwRJk1zwJiV4T0yTkN3vve+KgQs9ZqisHbCRLaQe/mufhnJYBW0mQc2HjSvfUTAHdi5SUCaIiMOuJ5AzmvtSpiGEKKCgCyBP5BAKdq0HcHUbwhYfI+hjCENpBMkQaANPsPQsBGCoDm78s0jSGm4xnwDYZgzN96bhUUlAII4xzxOoashURzUJAKQMYnfTcsKwNNqQLWcW1IFoAWJCtAGZIHoAQxnQdDB2DW7+3ozKlDYLW05EBEL2mAC8crCSt5YkTt7SmKqRCKbWYkbQeRXRKBsw+QWkQnfF/pEISydAJEbEtTIYriCXugDyEwtp5mBNxHYL4AjEBRCplQaDOLAvenHU/JEbQhwaNaSZKkbSu5IYRYghxafZ0d/D5uv2a99RFucko/SRYri4sllvsadF1rHd3sCUFVEIciGztX65eNasXt7dDObNJCcLmsiN6crWyI0zx/YS79AAV1CIDKTUQvAAAAAElFTkSuQmCC"

        ''' <summary>
        ''' Items fetched per on-demand request; 0 or less turns off paging and virtual scrolling in
        ''' Load.
        ''' </summary>
        Private _PagerSize As Integer = 10
        Property PagerSize() As Integer
            Get
                Return Me._PagerSize
            End Get
            Set(ByVal value As Integer)
                Me._PagerSize = value
            End Set
        End Property

        ''' <summary>
        ''' Kept in ViewState so it survives postbacks; reads 0 until it is set.
        ''' </summary>
        Public Property FormId() As Integer
            Get
                If (Me.ViewState("FormId") Is Nothing) Then
                    Return 0
                End If
                Return Me.ViewState("FormId")
            End Get
            Set(ByVal value As Integer)
                Me.ViewState.Add("FormId", value)
            End Set
        End Property

        ''' <summary>
        ''' When true, ListAllItems starts from the context variables before it adds form fields;
        ''' defaults to False.
        ''' </summary>
        Public Property IncludeContext() As Boolean
            Get
                If (Me.ViewState("IncludeContext") Is Nothing) Then
                    Return False
                End If
                Return Me.ViewState("IncludeContext")
            End Get
            Set(ByVal value As Boolean)
                Me.ViewState.Add("IncludeContext", value)
            End Set
        End Property

        ''' <summary>
        ''' When true, fields whose module uses Hidden context mode are listed even if their alias
        ''' lacks "guid".
        ''' </summary>
        Public Property IncludeAfterSave() As Boolean
            Get
                If (Me.ViewState("IncludeAfterSave") Is Nothing) Then
                    Return False
                End If
                Return Me.ViewState("IncludeAfterSave")
            End Get
            Set(ByVal value As Boolean)
                Me.ViewState.Add("IncludeAfterSave", value)
            End Set
        End Property

        Private Sub FormsContextPicker_Init(sender As Object, e As EventArgs) Handles Me.Init
            ' This name must match the function that LoadScripts registers, or opening the
            ' dropdown would call an undefined client function.
            Me.OnClientDropDownOpened = "OnClientDropDownOpenedHandler"
        End Sub

        Private Sub FormsContextPicker_Load(sender As Object, e As EventArgs) Handles Me.Load
            Me.MarkFirstMatch = True
            Me.EnableLoadOnDemand = True
            ' Delay before a typed-text request is sent, so each keystroke does not trigger a
            ' round trip.
            Me.ItemRequestTimeout = 800

            ' The handler is attached on every Load, which is needed because event wiring does not
            ' persist across postbacks.
            AddHandler Me.ItemsRequested, AddressOf ItemsRequestedHandler

            If String.IsNullOrWhiteSpace(Me.EmptyMessage) Then
                Me.EmptyMessage = MngGlossary.GetText("addvalue")
            End If

            ' With the default PagerSize of 10 and no Height set, the dropdown gets 20 px per
            ' item, so 200 px.
            If Me.PagerSize > 0 Then
                If Me.Height.Value = 0 Then
                    Me.Height = Unit.Pixel(20 * Me.PagerSize)
                End If

                Me.ShowMoreResultsBox = True
                Me.EnableVirtualScrolling = True
                Me.ItemsPerRequest = Me.PagerSize
            Else
                Me.ItemsPerRequest = 0
            End If

            LoadScripts()
        End Sub

        ''' <summary>
        ''' Registers one client script and one style block; keying both by GetType(String) and a
        ''' fixed name means several pickers on a page add them only once.
        ''' </summary>
        Private Sub LoadScripts()
            Dim script As New StringBuilder

            script.AppendLine()
            script.AppendLine("function OnClientDropDownOpenedHandler(sender, eventArgs) {")
            ' An empty dropdown is left as it is; otherwise the items are requested again with the
            ' current text each time it opens.
            script.AppendLine("    if (sender.get_items().get_count() == 0) {")
            script.AppendLine("        return;")
            script.AppendLine("    } else {")
            script.AppendLine("        sender.requestItems(sender.get_text(), true);")
            script.AppendLine("    }")
            script.AppendLine("}")

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(String), "FormsFieldsPicker", script.ToString, True)

            Dim style As New StringBuilder

            style.AppendLine("<STYLE>")
            style.AppendLine("  .RadComboBoxDropDown .rcbImage{")
            style.AppendLine("      width:20px;")
            style.AppendLine("      height:20px;")
            style.AppendLine("  }")
            style.AppendLine("</STYLE>")

            ' The last argument is False because the text already carries its own STYLE tags.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(String), "FormsFieldsPickerCSS", style.ToString, False)
        End Sub

        ''' <summary>
        ''' Telerik calls this for each load-on-demand request; e.NumberOfItems is how many items
        ''' the client already holds, and it acts as the paging offset.
        ''' </summary>
        Sub ItemsRequestedHandler(sender As Object, e As RadComboBoxItemsRequestedEventArgs)
            Dim rc As RadComboBox = sender

            Dim lista As IEnumerable(Of ContextVariable) = ListAllItems()

            If Not String.IsNullOrWhiteSpace(e.Text) Then
                ' An exact case-insensitive name match keeps the full list, so picking an item and
                ' reopening shows everything instead of just that item; otherwise a
                ' case-insensitive substring filter applies.
                If (Not lista.Where(Function(i) i.Name.Equals(e.Text, StringComparison.InvariantCultureIgnoreCase)).Select(Function(i) i).Any) Then
                    lista = lista.Where(Function(i) i.Name.ToLower.Contains(e.Text.ToLower)).Select(Function(i) i)
                End If
            End If

            ' No matches returns the glossary "constvalue" message and adds nothing.
            If lista Is Nothing OrElse lista.Count = 0 Then
                e.Message = MngGlossary.GetText("constvalue")
                Exit Sub
            End If

            Dim numTotalItems As Integer = lista.Count
            ' Example: 25 matches, ItemsPerRequest 10, NumberOfItems 20 gives 30, which is capped
            ' to 25; Skip 20 Take 10 then returns the last 5, and EndOfItems becomes true.
            Dim numLimitItems As Integer = (e.NumberOfItems + Me.ItemsPerRequest)

            ' With paging off, the whole list is sent in one response and the count equals the
            ' total.
            If numLimitItems > numTotalItems OrElse Me.ItemsPerRequest = 0 Then
                numLimitItems = numTotalItems
            End If

            If Me.ItemsPerRequest <> 0 Then
                lista = lista.Select(Function(i) i).Skip(e.NumberOfItems).Take(Me.ItemsPerRequest)
            End If

            For Each item In lista
                Dim _default = New RadComboBoxItem With {
                    .Text = item.Name,
                    .Value = item.Path,
                    .ToolTip = item.Description,
                    .ImageUrl = item.Icon
                }
                ' Skips items the collection already reports as present, so they are not added
                ' twice.
                If Not rc.Items.Contains(_default) Then
                    rc.Items.Add(_default)
                End If
            Next

            e.EndOfItems = (numLimitItems = numTotalItems)
            ' Shows progress such as "20 / 25" in the more-results box.
            e.Message = String.Format("{0} / {1}", numLimitItems, numTotalItems)
            e.Context.Add("searchText", "searchText")
        End Sub

        ''' <summary>
        ''' Context variables come first (if enabled), then one or two entries per aliased field;
        ''' the result is sorted by Category and then Name.
        ''' </summary>
        Public Function ListAllItems() As IEnumerable(Of ContextVariable)
            Dim res As New List(Of ContextVariable)

            If Me.IncludeContext Then
                res = ContextManager.ListContextVariables(Nothing).ToList
            End If

            ' An unknown FormId leaves only the context variables, or an empty list.
            Dim form As Objects.FormularioConfig = FormConfigManager.GetInfo(Me.FormId)

            If form IsNot Nothing Then
                Dim fields As IEnumerable(Of Structs.ControlConfig) = Configuration.ConfigurationManager.GetFieldsConfiguration(form, False)

                If fields IsNot Nothing AndAlso fields.Any Then
                    ' Maps uppercase module identifiers to modules so field lookups ignore case;
                    ' two modules whose identifiers differ only by case would make Add throw.
                    Dim dic As New Dictionary(Of String, Providers.ControlProviderBase)
                    ' Modules in Invisible context mode are left out, so their fields are dropped
                    ' by the filter below.
                    Dim modules = FormModule.ListModules(True).Where(Function(m) m.ContextMode <> Providers.ControlProviderBase.ControlContextUsage.Invisible).Select(Function(m) m)

                    For Each [mod] As Providers.ControlProviderBase In modules
                        dic.Add([mod].Identifier.ToUpper, [mod])
                    Next

                    FormModule.ListModules(True)
                    ' Keeps only fields whose module is in the map, so the dic lookup at the alias
                    ' check cannot miss.
                    fields = fields.Where(Function(f) dic.Keys.Contains(f.ModuleIdentifier.ToUpper)).Select(Function(f) f)

                    If fields IsNot Nothing AndAlso fields.Any Then
                        For Each fd As Structs.ControlConfig In fields
                            ' Fields without an alias are skipped because the Path token is built
                            ' from the alias.
                            If Not String.IsNullOrWhiteSpace(fd.Apelido) Then
                                Dim [mod] As Providers.ControlProviderBase = dic(fd.ModuleIdentifier.ToUpper)
                                ' Example: field title "Nome" in a module titled "Texto" becomes
                                ' "Nome (Texto)".
                                Dim title As String = String.Format("{0} ({1})", fd.TituloOuApelido, [mod].Titulo)

                                Select Case [mod].ContextMode
                                    ' Text mode offers only the text form, e.g. alias "Nome" and
                                    ' Identifier 7 give Path "$$Nome|TXT$$" and ContextIdentifier
                                    ' "##7|TXT##".
                                    Case Providers.ControlProviderBase.ControlContextUsage.Text
                                        res.Add(New ContextVariable With {
                                                    .Category = "AAFormFields",
                                                    .ContextIdentifier = String.Format("##{0}|TXT##", fd.Identifier),
                                                    .Name = String.Format("{0} [{1}]", title, MngGlossary.GetText("text")),
                                                    .Path = String.Format("$${0}|TXT$$", fd.Apelido),
                                                    .Icon = FIELDICON
                                                })

                                    ' ALL mode offers both the plain token and the |TXT token for
                                    ' the same field.
                                    Case Providers.ControlProviderBase.ControlContextUsage.ALL
                                        res.Add(New ContextVariable With {
                                                    .Category = "AAFormFields",
                                                    .ContextIdentifier = String.Format("##{0}##", fd.Identifier),
                                                    .Name = title,
                                                    .Path = String.Format("$${0}$$", fd.Apelido),
                                                    .Icon = FIELDICON
                                                })

                                        res.Add(New ContextVariable With {
                                                    .Category = "AAFormFields",
                                                    .ContextIdentifier = String.Format("##{0}|TXT##", fd.Identifier),
                                                    .Name = String.Format("{0} [{1}]", title, MngGlossary.GetText("text")),
                                                    .Path = String.Format("$${0}|TXT$$", fd.Apelido),
                                                    .Icon = FIELDICON
                                                })

                                    Case Providers.ControlProviderBase.ControlContextUsage.Visible
                                        res.Add(New ContextVariable With {
                                                 .Category = "AAFormFields",
                                                 .ContextIdentifier = String.Format("##{0}##", fd.Identifier),
                                                 .Name = title,
                                                 .Path = String.Format("$${0}$$", fd.Apelido),
                                                 .Icon = FIELDICON
                                             })

                                    Case Providers.ControlProviderBase.ControlContextUsage.Hidden
                                        ' The "guid" check ignores case, so an alias such as
                                        ' "RecordGuid" is always listed.
                                        If (Me.IncludeAfterSave) OrElse (fd.Apelido.ToLower.Contains("guid")) Then
                                            res.Add(New ContextVariable With {
                                                     .Category = "AAFormFields",
                                                     .ContextIdentifier = String.Format("##{0}##", fd.Identifier),
                                                     .Name = title,
                                                     .Path = String.Format("$${0}$$", fd.Apelido),
                                                     .Icon = FIELDICON
                                                 })
                                        End If
                                End Select
                            End If
                        Next
                    End If
                End If
            End If

            ' The ordering query is lazy, so each enumeration reruns the sort over res.
            Return res.Select(Function(c) c).OrderBy(Function(c) c.Category).ThenBy(Function(c) c.Name)
        End Function

        Public Overloads Property Value() As String
            Get
                ' Prefers the selected item's Path, then trimmed free text when custom text is
                ' allowed, else an empty string.
                Dim selectedVal As String = Me.SelectedValue

                If Not String.IsNullOrWhiteSpace(selectedVal) Then
                    Return selectedVal
                ElseIf Me.AllowCustomText AndAlso Me.Text IsNot Nothing Then
                    Return Me.Text.Trim
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                ' Resets text, selection and items so the control holds at most the one item added
                ' below.
                Me.Text = String.Empty
                Me.ClearSelection()
                Me.Items.Clear()

                If Not String.IsNullOrWhiteSpace(value) Then
                    Dim opcoes = ListAllItems()

                    ' Matches by Path first and then by ContextIdentifier, so setting "##7##"
                    ' selects the field item and Value then returns its "$$...$$" path.
                    Dim pais = opcoes.Where(Function(i) i.Path = value).Select(Function(i) i).FirstOrDefault
                    If pais Is Nothing Then pais = opcoes.Where(Function(i) i.ContextIdentifier = value).Select(Function(i) i).FirstOrDefault

                    If pais Is Nothing Then
                        ' Values with no matching item are kept as plain text, so Value only
                        ' returns them when AllowCustomText is on.
                        Me.Text = value
                    Else
                        Me.Items.Add(New RadComboBoxItem With {
                                         .Text = pais.Name,
                                         .Value = pais.Path,
                                         .ToolTip = pais.Description,
                                         .ImageUrl = pais.Icon,
                                         .Selected = True
                                     })
                    End If
                End If
            End Set
        End Property

    End Class
End Namespace
