' Lets the user bind a list control to one of the form's data sources and choose which returned
' field supplies item text and which supplies item value, plus two distinct filters. On the first
' request it localises the labels, fills the data source list, then restores earlier choices from
' the current config held by the EditorModal master. Changing the source rebuilds both field
' lists. OK validates the choices, writes them back as "%%|source|field%%" strings into that
' shared config and saves it; OK and Cancel both register a startup script that calls CancelEdit
' in the browser.
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Management
Imports DrataVia
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports Lorvavex.Forms
Imports System.Linq

Public Class ControlDataSources
    Inherits System.Web.UI.Page

#Region " Propriedades "

    ''' <summary>
    ''' Returns the master page as EditorModal; every config read and write on this page goes
    ''' through it, so the page depends on being hosted under that master.
    ''' </summary>
    Public ReadOnly Property FormControl As EditorModal
        Get
            Return Me.Master
        End Get
    End Property

#End Region

#Region " Métodos Públicos "

    Private Sub EditorPopupPage_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs only on the first request so postbacks keep the user's selections. LoadValues must
        ' follow LoadDataSources because SelectDS looks up items in the source list.
        If Not IsPostBack Then
            TrataRegionalization()
            LoadDataSources()
            LoadValues()
        End If
        lblError.Visible = False
        ' An expiry a minute in the past together with private and no-store caching makes the
        ' browser fetch the popup again instead of showing a stale copy.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub

#End Region

#Region " Métodos Privados "

    Private Sub TrataRegionalization()
        Me.Title = MngGlossary.GetText("T130")
        lblDataSourceName.Text = MngGlossary.GetText("datasources")
        lblTextField.Text = MngGlossary.GetText("T31")
        lblValueField.Text = MngGlossary.GetText("T32")
        btnOk.Text = MngGlossary.GetText("B4")
        btnCancel.Text = MngGlossary.GetText("B2")
        chkDistinctText.Text = MngGlossary.GetText("selectdistinct")
        chkDistinctValue.Text = MngGlossary.GetText("selectdistinct")

    End Sub

    Private Sub LoadDataSources()
        ' The Items.Count check stops entries being added twice. The placeholder with an empty
        ' value sits at index 0, which btnOk_Click relies on when it treats SelectedIndex > 0 as a
        ' real source. With no data sources the list stays empty.
        If FormControl.FormDataSources IsNot Nothing AndAlso FormControl.FormDataSources.Any AndAlso ddlDataSources.Items.Count <= 0 Then
            ddlDataSources.Items.Add(New ListItem(MngGlossary.GetText("selds"), String.Empty))
            For Each dataSource As Structs.DataSourceConfig In FormControl.FormDataSources
                ddlDataSources.Items.Add(New ListItem(dataSource.Title, dataSource.Identifier))
            Next
        End If
    End Sub

    Private Sub ddlDataSources_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlDataSources.SelectedIndexChanged
        UpdateFields()
    End Sub

    Private Sub UpdateFields()
        ddlTextField.Items.Clear()
        ddlValueField.Items.Clear()
        ddlTextField.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect", Nothing), ""))
        ddlValueField.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect", Nothing), ""))
        If Not String.IsNullOrWhiteSpace(ddlDataSources.SelectedValue) Then
            ' First() throws if no data source has the selected identifier. Equals compares
            ' case-sensitively.
            Dim selected As Structs.DataSourceConfig = (From ds As Structs.DataSourceConfig In FormControl.FormDataSources Where ds.Identifier.Equals(ddlDataSources.SelectedValue) Select ds).First()
            ' Both field lists get the same fields sorted by name, each with its AccessPath as the
            ' item value.
            For Each Field As Structs.DataSourceReturn In (From value As Structs.DataSourceReturn In selected.ReturnValues Select value Order By value.Name)
                ddlTextField.Items.Add(New ListItem(Field.Name, Field.AccessPath))
                ddlValueField.Items.Add(New ListItem(Field.Name, Field.AccessPath))
            Next
        End If
    End Sub

    Private Sub LoadValues()
        If FormControl.CurrentConfig IsNot Nothing Then
            chkDistinctText.Checked = FormControl.CurrentConfig.GetPropertyValue(Of Boolean)("FilterDistinctText", False)
            chkDistinctValue.Checked = FormControl.CurrentConfig.GetPropertyValue(Of Boolean)("FilterDistinctValue", False)
            Dim textSelected As String = FormControl.CurrentConfig.GetPropertyValue(Of String)("ItemTextDataSource", String.Empty)
            If Not String.IsNullOrWhiteSpace(textSelected) Then
                SelectDS(textSelected)
                ' Takes the text after the second pipe and strips the "%%" markers. For
                ' "%%|orders|Customer.Name%%" the pipes are at 2 and 9, so the substring from 10
                ' is "Customer.Name%%", which becomes "Customer.Name".
                Dim fieldSelected As String = textSelected.Substring(textSelected.IndexOf("|", textSelected.IndexOf("|") + 1) + 1).Replace("%%", String.Empty)
                If Not ddlTextField.Items.FindByValue(fieldSelected) Is Nothing Then
                    ddlTextField.ClearSelection()
                    ddlTextField.Items.FindByValue(fieldSelected).Selected = True
                End If
            End If
            Dim valueSelected As String = CType(FormControl.CurrentConfig.GetPropertyValue("ItemValueDataSource"), String)
            If Not String.IsNullOrWhiteSpace(valueSelected) Then
                SelectDS(valueSelected)
                Dim fieldSelected As String = valueSelected.Substring(valueSelected.IndexOf("|", valueSelected.IndexOf("|") + 1) + 1).Replace("%%", String.Empty)
                If Not ddlValueField.Items.FindByValue(fieldSelected) Is Nothing Then
                    ddlValueField.ClearSelection()
                    ddlValueField.Items.FindByValue(fieldSelected).Selected = True
                End If
            End If
        End If
    End Sub

    Private Sub SelectDS(ByVal dsName As String)
        Dim dsId As String = DrataVia.Library.Text.GetEnclosedContent(dsName, "|", "|", 0, False)
        ' Only reselects and rebuilds the field lists when the source differs from the current
        ' one. Otherwise restoring the value field would clear the text field selection that was
        ' just made.
        If Not dsId.Equals(ddlDataSources.SelectedValue) AndAlso Not ddlDataSources.Items.FindByValue(dsId) Is Nothing Then
            ddlDataSources.ClearSelection()
            ddlDataSources.Items.FindByValue(dsId).Selected = True
            UpdateFields()
        End If
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Both bindings are cleared only when the source and both fields are all left on their
        ' placeholders.
        If ddlDataSources.SelectedIndex < 1 AndAlso ddlTextField.SelectedIndex < 1 AndAlso ddlValueField.SelectedIndex < 1 Then
            FormControl.CurrentConfig.SetPropertyValue("ItemTextDataSource", String.Empty)
            FormControl.CurrentConfig.SetPropertyValue("ItemValueDataSource", String.Empty)
        End If
        If ddlDataSources.SelectedIndex > 0 Then
            If ddlTextField.SelectedIndex < 1 Then
                lblError.Text = MngGlossary.GetText("errtxtds")
                lblError.Visible = True
                Exit Sub
            End If
            If ddlValueField.SelectedIndex < 1 Then
                lblError.Text = MngGlossary.GetText("errvalueds")
                lblError.Visible = True
                Exit Sub
            End If
            ' Writes the same "%%|source|field%%" layout that LoadValues parses back.
            FormControl.CurrentConfig.SetPropertyValue("ItemTextDataSource", String.Format("%%|{0}|{1}%%", ddlDataSources.SelectedValue, ddlTextField.SelectedValue))
            FormControl.CurrentConfig.SetPropertyValue("ItemValueDataSource", String.Format("%%|{0}|{1}%%", ddlDataSources.SelectedValue, ddlValueField.SelectedValue))
        End If
        FormControl.CurrentConfig.SetPropertyValue("FilterDistinctText", chkDistinctText.Checked)
        FormControl.CurrentConfig.SetPropertyValue("FilterDistinctValue", chkDistinctValue.Checked)
        FormControl.SaveCurrentConfig()
        ' The page is closed on the client after saving; Cancel registers the same script under
        ' the same key without saving anything.
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

#End Region

End Class
