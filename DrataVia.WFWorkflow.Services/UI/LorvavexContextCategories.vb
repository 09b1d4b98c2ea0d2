Imports Telerik.Web.UI

Namespace UI

    ''' <summary>
    ''' A combo box listing the categories of the context variables of a process, loaded on demand.
    ''' Picking a category posts back, so a LorvavexContextList can be filtered by it.
    ''' </summary>
    Public Class LorvavexContextCategories
        Inherits RadComboBox

        Public Property ProcessId As Integer
            Get
                ' Returns 0 until set; the value survives postbacks in ViewState.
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

        Private Sub LorvavexContextCategories_Load(sender As Object, e As EventArgs) Handles Me.Load

            AutoPostBack = True
            EnableLoadOnDemand = True
            AddHandler ItemsRequested, AddressOf ItemsRequestedHandler

            If String.IsNullOrWhiteSpace(EmptyMessage) Then
                EmptyMessage = MngGlossary.GetText("selvalue")
            End If

        End Sub

        Public Sub ItemsRequestedHandler(sender As Object, e As RadComboBoxItemsRequestedEventArgs)
            Dim ddl = DirectCast(sender, RadComboBox)

            For Each category As String In ListAllItems().OrderBy(Function(c) c)
                If ddl.Items.FindItemByValue(category) Is Nothing Then
                    ddl.Items.Add(New RadComboBoxItem(category, category))
                End If
            Next

            e.EndOfItems = True
        End Sub

        Public Function ListAllItems() As IEnumerable(Of String)
            ' The providers list the variables of the current process, so it is set first.
            DrataVia.WFWorkflow.Domain.Context.ContextManager.SetParams(ProcessId, -1, -1, -1)

            Return DrataVia.Library.ContextManagement.ContextManager.ListContextCategories()
        End Function

    End Class

End Namespace
