' This user control edits a list of REST API parameters, each with a key, a value and a test
' value, in a repeater. Items reads the list back from each data row's text boxes and writes it by
' rebinding the repeater. The add and remove handlers go through that getter and setter, so typed
' values survive the rebind. Labels are localized only on the first load.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.SelbeRa.Management
Imports DrataVia.Objects


Namespace DrataVia.SelbeRa.UI
Public Class RestApiParameters
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Regionalization()
    End Sub

    Public Sub Regionalization()
        If Not Page.IsPostBack Then
            litParameters.Text = MngGlossary.GetText("parameters")
            litName.Text = MngGlossary.GetText("name")
            litValue.Text = MngGlossary.GetText("msgvalue")
            litTestValue.Text = MngGlossary.GetText("testvalue")
            litNewParam.Text = MngGlossary.GetText("newparam")
            btnAdd.Text = MngGlossary.GetText("add")
            btnAdd.ToolTip = MngGlossary.GetText("addparam")
        End If
    End Sub

    Friend Property Items As IList(Of RestApi.ParamInfo)
        Get
            Dim res As New List(Of RestApi.ParamInfo)
            For Each item As RepeaterItem In rptItems.Items
                ' Only Item and AlternatingItem rows are read, so header and footer rows never
                ' yield entries.
                If item.ItemType = ListItemType.Item OrElse item.ItemType = ListItemType.AlternatingItem Then
                    res.Add(New RestApi.ParamInfo With {.Key = ReadText(item, "txtKey"), .Value = ReadText(item, "txtValue"), .TestValue = ReadText(item, "txtTest")})
                End If
            Next
            Return res
        End Get
        Set(ByVal value As IList(Of RestApi.ParamInfo))
            rptItems.DataSource = value
            ' Rebinding rebuilds all rows from the given list, which drops any unsaved text in the
            ' old rows.
            rptItems.DataBind()
        End Set
    End Property

    Private Function ReadText(ByVal item As RepeaterItem, ByVal name As String) As String
        Dim res As String = String.Empty
        Dim tc As ITextControl = TryCast(item.FindControl(name), ITextControl)
        If tc IsNot Nothing Then
            ' A control that is absent or not an ITextControl gives an empty string rather than
            ' Nothing.
            res = If(tc.Text, String.Empty)
        End If
        Return res
    End Function

    Private Sub rptItems_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptItems.ItemCommand
        If "remove".Equals(e.CommandName, StringComparison.OrdinalIgnoreCase) Then
            Dim items As IList(Of RestApi.ParamInfo) = Me.Items
            ' ItemIndex counts data rows from 0, so for 2 entries only indexes 0 and 1 remove
            ' anything.
            If items.Count > e.Item.ItemIndex Then
                items.RemoveAt(e.Item.ItemIndex)
            End If
            Me.Items = items
        End If
    End Sub

    Protected Sub Add_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Unlike the headers control, a new parameter always starts with an empty key for the user
        ' to fill in.
        Dim pi As New RestApi.ParamInfo With {.Key = String.Empty, .Value = String.Empty, .TestValue = String.Empty}
        Dim items As IList(Of RestApi.ParamInfo) = Me.Items
        items.Add(pi)
        Me.Items = items
    End Sub

End Class
End Namespace
