' Edits a list of REST call parameters shown as repeater rows, each with a name text box, a value
' chosen from a context list and a test value. The posted rows are the only store of the list:
' Items reads them back into new ServiceParameter objects, and assigning Items rebinds the
' repeater from a list. Add and remove read Items, change that list and assign it back, so values
' typed into other rows are kept. ProcessId is kept in view state and is passed to each row's list
' during binding, so it must be set before Items is assigned.
Imports System.Web.UI
Imports DrataVia.Library
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Modules.Domain.MngGlossary

Namespace WFWorkflow.Modules.UI
Public Class RestApiParameters
    Inherits System.Web.UI.UserControl
#Region "Properties"
    ''' <summary>
    ''' Kept in view state between postbacks; 0 when never set.
    ''' </summary>
    Public Property ProcessId() As Integer
        Get
            If ViewState("ProcessId") Is Nothing Then
                Return 0
            Else
                Return ViewState("ProcessId")
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("ProcessId", Value)
        End Set
    End Property
#End Region

#Region "Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Regionalization()
    End Sub

    Public Sub Regionalization()
        ' Labels and the add button are localized on the first request only.
        If Not Page.IsPostBack Then
            litParameters.Text = GetText("parameters")
            litName.Text = GetText("name")
            litValue.Text = GetText("msgvalue")
            litTestValue.Text = GetText("testvalue")
            btnAdd.Text = GetText("restaddparam")
            btnAdd.ToolTip = GetText("addparam")
        End If
    End Sub

    Public Function GetText(ByVal key As String) As String
        Return Domain.MngGlossary.GetText(key)
    End Function
#End Region

#Region "Items"
    ''' <summary>
    ''' Each item or alternating row becomes one parameter typed as String. Header, footer and
    ''' separator rows are skipped, and controls that cannot be found give empty strings.
    ''' </summary>
    Friend Property Items() As IEnumerable(Of Library.Services.ServiceParameter)
        Get
            Dim result As New List(Of Library.Services.ServiceParameter)
            For Each ri As RepeaterItem In rptItems.Items
                If ri.ItemType = ListItemType.Item OrElse ri.ItemType = ListItemType.AlternatingItem Then
                    result.Add(New Library.Services.ServiceParameter() With
                    {
                        .ParameterName = ReadText(ri, "txtKey"),
                        .ParameterType = GetType(String),
                        .ParameterValue = ReadListValue(ri, "ddlParValue"),
                        .TestValue = ReadText(ri, "txtTest")
                    })
                End If
            Next
            Return result
        End Get

        Set(ByVal value As IEnumerable(Of Library.Services.ServiceParameter))
            rptItems.DataSource = value
            ' DataBind recreates the rows and raises rptItems_ItemDataBound for each entry, which
            ' copies the entry into the row controls.
            rptItems.DataBind()
        End Set
    End Property

    ''' <summary>
    ''' Empty string when the named control is missing, is not an ITextControl, or holds null text.
    ''' </summary>
    Private Function ReadText(ByVal item As RepeaterItem, ByVal name As String) As String
        Dim result As String = String.Empty
        Dim tc As ITextControl = TryCast(item.FindControl(name), ITextControl)

        If tc IsNot Nothing Then result = If(tc.Text, String.Empty)

        Return result
    End Function

    ''' <summary>
    ''' Same fallback rule as ReadText, applied to the list's selected value.
    ''' </summary>
    Private Function ReadListValue(ByVal item As RepeaterItem, ByVal name As String) As String
        Dim result As String = String.Empty
        Dim control As Services.UI.LorvavexContextList = TryCast(item.FindControl(name), Services.UI.LorvavexContextList)
        If control IsNot Nothing Then result = If(control.GetSelectedValue(), String.Empty)
        Return result
    End Function

    Private Sub rptItems_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptItems.ItemCommand
        ' Uses the clicked row's ItemIndex against the list rebuilt from the rows; the count check
        ' skips an index beyond the end. Example: three rows and a click in row 2 leaves rows 0
        ' and 1.
        If "remove".Equals(e.CommandName, StringComparison.OrdinalIgnoreCase) Then
            Dim items As List(Of Library.Services.ServiceParameter) = Me.Items.ToList
            Dim itemIndex = e.Item.ItemIndex
            If items.Count > itemIndex Then items.RemoveAt(e.Item.ItemIndex)

            Me.Items = items
        End If
    End Sub

    Protected Sub Add_Click(sender As Object, e As EventArgs)
        ' Unlike the header editor, a new parameter starts with an empty name for the user to
        ' type.
        Dim newItem As New Library.Services.ServiceParameter() With
       {
           .ParameterName = String.Empty,
           .ParameterType = GetType(String),
           .ParameterValue = String.Empty,
           .TestValue = String.Empty
       }

        Dim items As List(Of Library.Services.ServiceParameter) = Me.Items.ToList
        items.Add(newItem)
        Me.Items = items
    End Sub

    Private Sub rptItems_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptItems.ItemDataBound
        ' Header, footer and separator rows have no data item, so they are skipped.
        If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Exit Sub
        Dim item As Library.Services.ServiceParameter = CType(e.Item.DataItem, Library.Services.ServiceParameter)

        ' CType without null checks means every row template must have txtKey, ddlParValue,
        ' txtTest and btnRemove.
        Dim txtKey As TextBox = CType(e.Item.FindControl("txtKey"), TextBox)
        txtKey.Text = item.ParameterName

        Dim ddlValue As Services.UI.LorvavexContextList = CType(e.Item.FindControl("ddlParValue"), Services.UI.LorvavexContextList)
        ' The empty text and ProcessId are set on the list before the stored value is selected.
        ddlValue.EmptyMessage = "NULL"
        ddlValue.ProcessId = Me.ProcessId
        ddlValue.SetSelectedValue(item.ParameterValue)

        Dim txtTestValue As TextBox = CType(e.Item.FindControl("txtTest"), TextBox)
        txtTestValue.Text = item.TestValue

        Dim btnRemove As Button = CType(e.Item.FindControl("btnRemove"), Button)
        ' Must stay equal to the command text checked in rptItems_ItemCommand.
        btnRemove.CommandName = "remove"
        btnRemove.CommandArgument = item.ParameterName
    End Sub
#End Region

End Class
End Namespace
