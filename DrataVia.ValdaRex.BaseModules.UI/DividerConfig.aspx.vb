Imports System.Web.UI.WebControls
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the divider module (Divider.ConfigPage): the block's columns, each with its name,
''' width, order and whether it holds contents, as the module lays them out side by side.
''' </summary>
Partial Public Class DividerConfig
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    ''' <summary>
    ''' The column being edited; 0 while a new one is being entered.
    ''' </summary>
    Private Property SelectedId As Integer
        Get
            Return If(ViewState("SelectedId") Is Nothing, 0, CInt(ViewState("SelectedId")))
        End Get
        Set(value As Integer)
            ViewState("SelectedId") = value
        End Set
    End Property

    Private Sub DividerConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            TrataRegionalization()
            ListDividers()
            ClearDivider()
        End If
        Page.Title = Glossary.GetText("configuration", Nothing)
    End Sub

    Private Sub TrataRegionalization()
        lblname.Text = Glossary.GetText("name", Nothing)
        lblwidth.Text = Glossary.GetText("width", Nothing)
        lblorder.Text = Management.MngGlossary.GetText("order")
        chkhascontent.Text = Glossary.GetText("content", Nothing)
        btnsave.Text = Glossary.GetText("save", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Column indexes must match the column order declared in the grid markup.
        grdDividers.Columns(0).HeaderText = Glossary.GetText("name", Nothing)
        grdDividers.Columns(1).HeaderText = Glossary.GetText("width", Nothing)
        grdDividers.Columns(2).HeaderText = Management.MngGlossary.GetText("order")
        grdDividers.Columns(3).HeaderText = Glossary.GetText("content", Nothing)
    End Sub

    Private Sub ListDividers()
        grdDividers.DataSource = Management.Divider.List(ContentId)
        grdDividers.DataBind()
    End Sub

    ''' <summary>
    ''' Empties the fields for a new column, placed after the last one.
    ''' </summary>
    Private Sub ClearDivider()
        SelectedId = 0
        txtname.Text = String.Empty
        txtwidth.Text = String.Empty
        txtorder.Text = CStr(grdDividers.Rows.Count + 1)
        chkhascontent.Checked = True
    End Sub

    Private Sub grdDividers_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdDividers.RowCommand
        If Not IsNumeric(e.CommandArgument) Then Return
        ' A column of another content is neither loaded nor deleted.
        Dim divider As ValueObjects.Divider = Management.Divider.GetInfo(CInt(e.CommandArgument))
        If divider Is Nothing OrElse divider.ContentId <> ContentId Then Return
        Select Case e.CommandName
            Case "EditDivider"
                SelectedId = divider.Id
                txtname.Text = If(divider.Name, String.Empty)
                txtwidth.Text = If(divider.Width, String.Empty)
                txtorder.Text = CStr(divider.Order)
                chkhascontent.Checked = divider.HasContent
            Case "DeleteDivider"
                Management.Divider.Delete(divider.Id)
                ListDividers()
                ClearDivider()
        End Select
    End Sub

    ''' <summary>
    ''' Adds the column entered, or saves the one being edited, and lists the columns again.
    ''' </summary>
    Private Sub btnsave_Click(sender As Object, e As EventArgs) Handles btnsave.Click
        If Not Page.IsValid Then Return
        Dim divider As ValueObjects.Divider = Nothing
        If SelectedId > 0 Then divider = Management.Divider.GetInfo(SelectedId)
        If divider Is Nothing OrElse divider.ContentId <> ContentId Then
            divider = New ValueObjects.Divider With {.ContentId = ContentId}
        End If
        divider.Name = txtname.Text.Trim()
        divider.Width = txtwidth.Text.Trim()
        divider.Order = If(String.IsNullOrWhiteSpace(txtorder.Text), 0, CInt(txtorder.Text))
        divider.HasContent = chkhascontent.Checked
        If divider.Id > 0 Then
            Management.Divider.Update(divider)
        Else
            Management.Divider.Create(divider)
        End If
        ListDividers()
        ClearDivider()
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        EditorManager1.CloseRefresh()
    End Sub

End Class
