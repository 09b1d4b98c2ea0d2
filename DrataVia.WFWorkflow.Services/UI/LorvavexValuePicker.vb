' Offers workflow context variables in a Telerik combo box, loading them on demand, filtering them
' by the typed text, and paging them when a page size is set. Load turns on load-on-demand and
' wires ItemsRequestedHandler. That handler calls GetAllItems, which scopes the context manager to
' ProcessId and lists variables from the providers chosen by the four Show flags. ProcessId lives
' in ViewState and so survives postbacks, while the Show flags and PagerSize are plain fields that
' must be set on every request before Load. The file also holds a user-control base that registers
' startup scripts through any enclosing UpdatePanel and resolves subprocess ids, and a thin
' subclass of the domain context item.
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Text
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Domain.Context
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.ContextManagement

Namespace UI
    ''' <summary>
    ''' Each item's Text is the variable's Name and its Value is the variable's Path, so a selected
    ''' value is a path, and typed text can stand as a free value.
    ''' </summary>
    <Obsolete("Utilize LorvavexContextList e/ou LorvavexContextCategories")>
    Public Class LorvavexValuePicker
        Inherits RadComboBox


#Region "Properties"

        Private myDropDown As RadComboBox

        ''' <summary>
        ''' An unset flag reads as True, so every provider is offered by default, and assigning
        ''' Nothing restores that default; the other three Show properties follow the same pattern.
        ''' </summary>
        Private _ShowLorvavexProperties As Boolean?
        Public Property ShowLorvavexProperties() As Boolean?
            Get
                If Not _ShowLorvavexProperties.HasValue Then
                    Return True
                End If
                Return _ShowLorvavexProperties
            End Get
            Set(ByVal value As Boolean?)
                _ShowLorvavexProperties = value
            End Set
        End Property

        Private _ShowPortalProperties As Boolean?
        Public Property ShowPortalProperties() As Boolean?
            Get
                If Not _ShowPortalProperties.HasValue Then
                    Return True
                End If
                Return _ShowPortalProperties
            End Get
            Set(ByVal value As Boolean?)
                _ShowPortalProperties = value
            End Set
        End Property

        Private _ShowDataValues As Boolean?
        Public Property ShowDataValues() As Boolean?
            Get
                If Not _ShowDataValues.HasValue Then
                    Return True
                End If
                Return _ShowDataValues
            End Get
            Set(ByVal value As Boolean?)
                _ShowDataValues = value
            End Set
        End Property

        Private _ShowActivities As Boolean?
        Public Property ShowActivities() As Boolean?
            Get
                If Not _ShowActivities.HasValue Then
                    Return True
                End If
                Return _ShowActivities
            End Get
            Set(ByVal value As Boolean?)
                _ShowActivities = value
            End Set
        End Property


        ''' <summary>
        ''' Kept in ViewState so the load-on-demand callback still knows the process; reads as 0
        ''' until it is set.
        ''' </summary>
        Public Property ProcessId() As Integer
            Get
                If Me.ViewState("ProcessId") Is Nothing Then
                    Return 0
                Else
                    Return CType(Me.ViewState("ProcessId"), Integer)
                End If
            End Get
            Set(ByVal value As Integer)
                Me.ViewState.Add("ProcessId", value)
            End Set
        End Property

        ''' <summary>
        ''' Paging is enabled in Load only when this is positive; the default 0 adds every match at
        ''' once.
        ''' </summary>
        Private _PagerSize As Integer
        Public Property PagerSize() As Integer
            Get
                Return _PagerSize
            End Get
            Set(ByVal value As Integer)
                _PagerSize = value
            End Set
        End Property

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Returns Nothing when all four flags are True, which GetAllItems treats as no provider
        ''' filter; otherwise it returns the keys for the True flags, e.g. only ShowActivities False
        ''' gives REQUESTINFO, CTXPORTAL and CTXWORKFLOWDATA.
        ''' </summary>
        Private Function GetSelectedProviders() As IEnumerable(Of String)
            If ShowLorvavexProperties.Value Then
                If ShowPortalProperties.Value Then
                    If ShowDataValues.Value Then
                        If ShowActivities.Value Then
                            Return Nothing
                        End If
                    End If
                End If
            End If
            Dim ProviderList = New List(Of String)
            If ShowLorvavexProperties.Value Then
                ProviderList.Add("REQUESTINFO")
            End If
            If ShowPortalProperties.Value Then
                ProviderList.Add("CTXPORTAL")
            End If
            If ShowDataValues.Value Then
                ProviderList.Add("CTXWORKFLOWDATA")
            End If
            If ShowActivities.Value Then
                ProviderList.Add("CTXACTIVITY")
            End If
            Return ProviderList
        End Function

        ''' <summary>
        ''' Replaces the list with one item for the given path so it can be shown without a
        ''' callback; blank input only empties the list and selects nothing.
        ''' </summary>
        Public Sub SetSelectedValue(ByVal selValue As String)
            Items.Clear()
            If Not String.IsNullOrWhiteSpace(selValue) Then
                ' Fetches the full variable list and matches Path exactly; a path not found is
                ' kept as a free item whose Text and Value are both the input.
                Dim item = GetAllItems().Where(Function(i) i.Path = selValue).Select(Function(i) i).FirstOrDefault
                If item Is Nothing Then
                    Items.Add(New RadComboBoxItem With {.Text = selValue, .Value = selValue})
                Else
                    Items.Add(New RadComboBoxItem With {.Text = item.Name,
                                                        .Value = item.Path,
                                                        .ToolTip = item.Description,
                                                        .ImageUrl = LorvavexContextList.GetItemIcon(item)})
                End If
                Me.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Text and items are also emptied, because GetSelectedValue falls back to Text and would
        ''' otherwise still return a typed value.
        ''' </summary>
        Public Overrides Sub ClearSelection()
            Me.Text = String.Empty
            Me.Items.Clear()
            MyBase.ClearSelection()
        End Sub

        ''' <summary>
        ''' Prefers the selected path; when none is selected, it returns the trimmed typed text, so
        ''' "  abc " gives "abc", and null text gives an empty string.
        ''' </summary>
        Public Function GetSelectedValue() As String
            If String.IsNullOrWhiteSpace(SelectedValue) Then
                If Text IsNot Nothing Then
                    Return Text.Trim
                End If
                Return String.Empty
            End If
            Return SelectedValue
        End Function

#End Region

        ''' <summary>
        ''' This name must match the function that LoadScripts registers.
        ''' </summary>
        Private Sub LorvavexValuePicker_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
            Me.OnClientDropDownOpened = "OnClientDropDownOpenedHandler"
        End Sub

        ''' <summary>
        ''' The handler is attached on every request because event wiring is not persisted between
        ''' postbacks.
        ''' </summary>
        Private Sub LorvavexValuePicker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            MarkFirstMatch = True
            EnableLoadOnDemand = True
            AddHandler Me.ItemsRequested, AddressOf Me.ItemsRequestedHandler
            If String.IsNullOrWhiteSpace(EmptyMessage) Then
                EmptyMessage = MngGlossary.GetText("selvalue")
            End If
            If Me.PagerSize > 0 Then
                If Me.Height.Value = 0 Then
                    ' When no height is set, rows are sized at 20px each, so PagerSize 10 gives
                    ' 200px.
                    Me.Height = Unit.Pixel(20 * Me.PagerSize)
                End If
                Me.ShowMoreResultsBox = True
                Me.EnableVirtualScrolling = True
                Me.ItemsPerRequest = Me.PagerSize
            End If
            LoadScripts()
        End Sub

        ''' <summary>
        ''' Both blocks are keyed, so several pickers on one page emit them once. The script block
        ''' passes True to get script tags added, while the style block passes False because it
        ''' writes its own STYLE tags.
        ''' </summary>
        Private Sub LoadScripts()
            Dim sb = New StringBuilder
            sb.AppendLine()
            sb.AppendLine("function OnClientDropDownOpenedHandler(sender, eventArgs) {")
            sb.AppendLine("    if (sender.get_items().get_count() == 0) {")
            sb.AppendLine("        return;")
            sb.AppendLine("    } else {")
            ' When items are already loaded, opening the drop-down asks the server again with the
            ' current text, so the list matches what was typed; an empty list is left alone.
            sb.AppendLine("        sender.requestItems(sender.get_text(), true);")
            sb.AppendLine("    }")
            sb.AppendLine("}")
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(System.String), "LorvavexValuePicker", sb.ToString(), True)

            Dim sb2 = New StringBuilder
            sb2.AppendLine("<STYLE>")
            sb2.AppendLine("  .RadComboBoxDropDown .rcbImage{")
            sb2.AppendLine("      width:20px;")
            sb2.AppendLine("      height:20px;")
            sb2.AppendLine("  }")
            sb2.AppendLine("</STYLE>")
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(System.String), "LorvavexValuePickerCSS", sb2.ToString(), False)
        End Sub

        ''' <summary>
        ''' Filters case-insensitively on a substring of Name and then pages. For example, with 45
        ''' matches, ItemsPerRequest 20 and 40 items already loaded, endOffset is 60 clamped to 45,
        ''' Skip 40 Take 20 adds 5 items, EndOfItems becomes True, and the message reads " 45 itens
        ''' de 45".
        ''' </summary>
        Public Sub ItemsRequestedHandler(ByVal sender As Object, ByVal e As RadComboBoxItemsRequestedEventArgs)
            Dim combo As RadComboBox = CType(sender, RadComboBox)
            Dim items = Me.GetAllItems()
            If Not String.IsNullOrWhiteSpace(e.Text) Then
                items = items.Where(Function(i) i.Name.ToLower.Contains(e.Text.ToLower)).Select(Function(i) i)
            End If

            Dim itemCount = items.Count

            ' With no match, no items are added and only the message is set, leaving the typed
            ' text to stand as a free value.
            If itemCount = 0 Then
                e.Message = "Valor fixo"
                Return
            End If

            ' Without paging, the end is the full count, so the first request already reaches the
            ' end.
            Dim endOffset As Integer = If(Me.ItemsPerRequest > 0, e.NumberOfItems + ItemsPerRequest, itemCount)
            If endOffset > itemCount Then
                endOffset = itemCount
            End If

            ' Paging applies only when ItemsPerRequest is set, which Load does only for a positive
            ' PagerSize. Otherwise (the combo's default -1, or 0) every match is added at once.
            If Me.ItemsPerRequest > 0 Then
                items = items.Select(Function(i) i).Skip(e.NumberOfItems).Take(ItemsPerRequest)

            End If

            For Each i In items
                Dim itemOfData As New RadComboBoxItem
                itemOfData.Text = i.Name
                itemOfData.Value = i.Path
                itemOfData.ToolTip = i.Description
                itemOfData.ImageUrl = LorvavexContextList.GetItemIcon(i)
                If Not combo.Items.Contains(itemOfData) Then
                    combo.Items.Add(itemOfData)
                End If
            Next

            ' Once True, the combo stops requesting further pages.
            e.EndOfItems = endOffset = itemCount
            e.Message = $" {endOffset} itens de {itemCount}"
        End Sub

        Public Function GetAllItems() As IEnumerable(Of ContextVariable)
            ' The context manager's parameters are set from ProcessId, with the other three as -1,
            ' on every call before variables are listed.
            DrataVia.WFWorkflow.Domain.Context.ContextManager.SetParams(Me.ProcessId, -1, -1, -1)
            Dim ReqInfo = GetSelectedProviders()

            If ReqInfo Is Nothing Then
                Return DrataVia.Library.ContextManagement.ContextManager.ListContextVariables(Nothing)

            Else
                Return DrataVia.Library.ContextManagement.ContextManager.ListContextVariablesbyProvider(ReqInfo, Nothing)
            End If

        End Function

    End Class

    ''' <summary>
    ''' Abstract base for workflow user controls, giving them script registration that works under
    ''' partial postbacks and helpers for reading subprocess ids.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class LorvavexComponentFactory
        Inherits System.Web.UI.UserControl

#Region "ModuleStartupScript"

        ''' <summary>
        ''' Inside an UpdatePanel, the script is registered with ScriptManager against that panel so
        ''' it runs after a partial postback; otherwise it goes through the page. True makes the
        ''' script tags get added.
        ''' </summary>
        Public Sub SetModuleStartupScript(ByVal scriptKey As String, ByVal startupContent As String)
            Dim parentUpdatePanel As UpdatePanel = GetParentUpdatePanel()
            If parentUpdatePanel IsNot Nothing Then
                ScriptManager.RegisterStartupScript(parentUpdatePanel, parentUpdatePanel.GetType(), scriptKey, startupContent, True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType(), scriptKey, startupContent, True)
            End If

        End Sub

        ''' <summary>
        ''' Walks up the parents and returns the nearest control whose type is exactly UpdatePanel,
        ''' so subclasses are not matched; returns Nothing when it reaches the root without finding
        ''' one.
        ''' </summary>
        Private Function GetParentUpdatePanel() As UpdatePanel
            Dim myParent As Control = Me
            Dim resp As UpdatePanel = Nothing

            Do While myParent.Parent IsNot Nothing

                myParent = myParent.Parent
                If myParent.GetType Is GetType(UpdatePanel) Then
                    resp = CType(myParent, UpdatePanel)
                    Exit Do
                End If
            Loop

            Return resp
        End Function
#End Region

#Region "Conditions"

        ''' <summary>
        ''' Recupera o id do subprocesso
        ''' </summary>
        ''' <param name="ExecParams">Parametros em execucao</param>
        Public Function GetSubProcessId(ByVal ExecParams As Execucao.ExecParametros) As Integer
            ' Returns 0 when any link in the chain is missing; an EtapaItem that is not an
            ' EtapaItemBase makes the CType throw.
            If ExecParams Is Nothing OrElse ExecParams.ItemInfo Is Nothing OrElse ExecParams.ItemInfo.EtapaItem Is Nothing Then
                Return 0
            End If
            Return CType(ExecParams.ItemInfo.EtapaItem, EtapaItemBase).SubProcessId
        End Function

        Public Function GetSubProcessId(ByVal ItemParams As Execucao.ItemParametro) As Integer
            ' This overload for item parameters hands the lookup to ItemProcesso.SubProcess.
            Return ItemProcesso.SubProcess.GetSubProcessId(ItemParams)
        End Function

#End Region

    End Class
End Namespace

''' <summary>
''' A context value offered in the pickers; the domain's ContextInformationObject under the name
''' the services use.
''' </summary>
Public Class ContextDropDownItem
    Inherits DrataVia.WFWorkflow.Domain.ContextInformationObject

    Public Sub New(itValue As String, itType As String, identifier As String, itModule As String, itImage As String)
        ' All five arguments are passed through to the base constructor unchanged.
        MyBase.New(itValue, itType, identifier, itModule, itImage)
    End Sub
End Class
