Imports System.Collections.Specialized
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports Telerik.Web.UI
Imports Xunit

Namespace Stubs

    ''' <summary>The stand-ins for Telerik's controls bind, hold, select and render what the pages give them.</summary>
    Public Class TelerikStubsTests

        Private Shared Function Render(ctl As Control) As String
            Dim sw As New StringWriter()
            ctl.RenderControl(New HtmlTextWriter(sw))
            Return sw.ToString()
        End Function

        Private Shared Function People() As DataTable
            Dim table As New DataTable()
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("Age", GetType(Integer))
            table.Rows.Add("Ana", 30)
            table.Rows.Add("Bruno", 41)
            table.Rows.Add("Carla", 25)
            Return table
        End Function

        Private Shared Function NewGrid() As RadGrid
            Dim grid As New RadGrid() With {.ID = "grd", .AutoGenerateColumns = False}
            grid.MasterTableView.Columns.Add(New GridBoundColumn() With {.DataField = "Name", .HeaderText = "Nome"})
            grid.MasterTableView.Columns.Add(New GridBoundColumn() With {.DataField = "Age", .HeaderText = "Idade"})
            Return grid
        End Function

        Private Shared Function DataRows(html As String) As String()
            Return Regex.Matches(html, "<tr class=""rg(Alt)?Row[^>]*>(.*?)</tr>", RegexOptions.Singleline) _
                .Cast(Of Match)().Select(Function(m) Regex.Replace(m.Groups(2).Value, "\s+", "")).ToArray()
        End Function

        <Fact>
        Public Sub RadGrid_BindsADataTable_AndRendersOneRowPerRecord()
            Dim grid = NewGrid()
            Dim bound As New List(Of String)
            AddHandler grid.ItemDataBound, Sub(s, e)
                                               If TypeOf e.Item Is GridDataItem Then bound.Add(CType(e.Item, GridDataItem)("Name").Text)
                                           End Sub
            grid.DataSource = People()
            grid.DataBind()

            Dim html = Render(grid)
            Assert.Equal({"Ana", "Bruno", "Carla"}, bound.ToArray())
            Assert.Equal(3, grid.Items.Count)
            Assert.Equal({"<td>Ana</td><td>30</td>", "<td>Bruno</td><td>41</td>", "<td>Carla</td><td>25</td>"}, DataRows(html))
            Assert.Contains("Nome", html)
        End Sub

        <Fact>
        Public Sub RadGrid_WithPaging_AsksNeedDataSourceAndShowsOnlyTheCurrentPage()
            Dim grid = NewGrid()
            grid.AllowPaging = True
            grid.PageSize = 2
            grid.CurrentPageIndex = 1
            AddHandler grid.NeedDataSource, Sub(s, e) grid.DataSource = People()
            grid.Rebind()

            Assert.Equal(2, grid.PageCount)
            Assert.Equal({"<td>Carla</td><td>25</td>"}, DataRows(Render(grid)))
        End Sub

        <Fact>
        Public Sub RadComboBox_SelectsAnItem_AndTakesAPostedChoiceBack()
            Dim combo As New RadComboBox() With {.ID = "cbo"}
            combo.Items.Add(New RadComboBoxItem("Um", "1"))
            combo.Items.Add(New RadComboBoxItem("Dois", "2"))
            combo.Items.Add(New RadComboBoxItem("Três", "3"))

            combo.SelectedValue = "2"
            Assert.Equal("2", combo.SelectedValue)
            Assert.Equal("Dois", combo.SelectedItem.Text)
            Assert.Contains("<option value=""2"" selected=""selected"">Dois</option>", Render(combo))

            Dim changedTo As String = Nothing
            AddHandler combo.SelectedIndexChanged, Sub(s, e) changedTo = e.Value
            Dim posted As New NameValueCollection From {{combo.UniqueID, "3"}}
            If combo.LoadPostData(combo.UniqueID, posted) Then combo.RaisePostDataChangedEvent()
            Assert.Equal("3", combo.SelectedValue)
            Assert.Equal("3", changedTo)
        End Sub

    End Class

End Namespace
