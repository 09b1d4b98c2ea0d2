' This user control edits a list of REST API header entries, each with a key, a value and a test
' value, shown as rows of a repeater. The Items getter rebuilds the list from the text boxes in
' each data row, and the setter rebinds the repeater to a given list. The add and remove handlers
' read the current list through Items, change it, and write it back. That way, text typed into
' existing rows is kept across the rebind. Labels are localized only on the first load.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.SelbeRa.Management
Imports DrataVia.Objects


Namespace DrataVia.SelbeRa.UI
Public Class RestApiHeaders
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Regionalization()
    End Sub


    Public Sub Regionalization()
        If Not Page.IsPostBack Then
            litName.Text = MngGlossary.GetText("name")
            litValue.Text = MngGlossary.GetText("msgvalue")
            litTestValue.Text = MngGlossary.GetText("testvalue")
            btnAdd.Text = MngGlossary.GetText("add")
            btnAdd.ToolTip = MngGlossary.GetText("addparam")
            ' The entry is found by its displayed text, so after it is relabeled on first load
            ' this lookup returns Nothing.
            If ddlKeys.Items.FindByText("CUSTOM") IsNot Nothing Then
                ddlKeys.Items.FindByText("CUSTOM").Text = MngGlossary.GetText("customheader")
            End If
        End If
    End Sub

    Friend Property Items As IList(Of RestApi.ParamInfo)
        Get
            Dim res As New List(Of RestApi.ParamInfo)
            For Each item As RepeaterItem In rptItems.Items
                ' Header, footer and separator rows are skipped, so each entry matches one data
                ' row in display order.
                If item.ItemType = ListItemType.Item OrElse item.ItemType = ListItemType.AlternatingItem Then
                    res.Add(New RestApi.ParamInfo With {.Key = ReadText(item, "txtKey"), .Value = ReadText(item, "txtValue"), .TestValue = ReadText(item, "txtTest")})
                End If
            Next
            Return res
        End Get
        Set(ByVal value As IList(Of RestApi.ParamInfo))
            rptItems.DataSource = Nothing
            rptItems.DataSource = value
            ' DataBind recreates every row, so edits not first read through the getter are lost.
            rptItems.DataBind()
        End Set
    End Property

    Private Function ReadText(ByVal item As RepeaterItem, ByVal name As String) As String
        Dim res As String = String.Empty
        Dim tc As ITextControl = TryCast(item.FindControl(name), ITextControl)
        If tc IsNot Nothing Then
            ' A missing control or a Nothing text gives an empty string, so no field of an entry
            ' is ever Nothing.
            res = If(tc.Text, String.Empty)
        End If
        Return res
    End Function

    Private Sub rptItems_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptItems.ItemCommand
        If "remove".Equals(e.CommandName, StringComparison.OrdinalIgnoreCase) Then
            Dim items As IList(Of RestApi.ParamInfo) = Me.Items
            ' With 3 entries, ItemIndex 3 fails this check, and the list is rebound unchanged.
            If items.Count > e.Item.ItemIndex Then
                items.RemoveAt(e.Item.ItemIndex)
            End If
            Me.Items = items
        End If
    End Sub

    Protected Sub Add_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The new row's key is preset from the dropdown's selection, while its value and test
        ' value start empty.
        Dim pi As New RestApi.ParamInfo With {.Key = If(ddlKeys.SelectedValue, String.Empty), .Value = String.Empty, .TestValue = String.Empty}
        Dim items As IList(Of RestApi.ParamInfo) = Me.Items
        items.Add(pi)
        Me.Items = items
    End Sub
End Class
End Namespace
