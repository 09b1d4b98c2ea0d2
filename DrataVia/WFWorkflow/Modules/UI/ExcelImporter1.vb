' Configures an Excel import activity: it uploads a workbook into a per-activity folder, reads the
' column list of one sheet with ExcelDataReader, and lets the user name and type those columns in
' a repeater before saving. On the first request Page_Load clears the form, then LoadActivity
' refills it from the JSON stored under the activity's "CONFIG" key. The user then uploads a file
' with btnFileExcel_Click, refreshes columns with btnUpdateColumns_Click (which calls
' LoadColumnOriginalValues and enables OK), and saves with btnOK_Click. Saving reads the repeater
' rows back into the JSON config and into an XML format string for two attachment definitions,
' then updates the activity.
Option Infer On

Imports System.IO
Imports DrataVia.DataAccess
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Namespace WFWorkflow.Modules.UI

    Public Class ExcelImporter1
        Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory


        Protected WithEvents lblModuleName As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' Parsed as a Boolean in btnUpdateColumns_Click and passed on as isFileReloading; an empty
        ''' or unparsable value counts as False.
        ''' </summary>
        Protected WithEvents hidField As System.Web.UI.WebControls.HiddenField
        ''' <summary>
        ''' Holds the page and column selection as "page|col;col", for example "2|1;3", written by
        ''' btnUpdateColumns_Click and LoadActivity.
        ''' </summary>
        Protected WithEvents hidPageColumns As System.Web.UI.WebControls.HiddenField
        Protected WithEvents lblName As System.Web.UI.WebControls.Label
        Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
        Protected WithEvents reqName As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents lblAlias As System.Web.UI.WebControls.Label
        Protected WithEvents txtAlias As System.Web.UI.WebControls.TextBox
        Protected WithEvents reqAlias As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents lblFileExcel As System.Web.UI.WebControls.Label
        Protected WithEvents uplFileExcel As System.Web.UI.WebControls.FileUpload
        Protected WithEvents btnFileExcel As System.Web.UI.WebControls.Button
        Protected WithEvents btnRemoveFileExcel As System.Web.UI.WebControls.LinkButton
        Protected WithEvents lnkFileExcel As System.Web.UI.WebControls.HyperLink
        Protected WithEvents lblPageIndex As System.Web.UI.WebControls.Label
        Protected WithEvents txtPageIndex As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblPageIndexMsg As System.Web.UI.WebControls.Label
        Protected WithEvents lblColumnIndex As System.Web.UI.WebControls.Label
        Protected WithEvents txtColumnIndex As System.Web.UI.WebControls.TextBox
        Protected WithEvents Label1 As System.Web.UI.WebControls.Label
        Protected WithEvents chkUseFirstRowColumnNames As System.Web.UI.WebControls.CheckBox
        Protected WithEvents btnUpdateColumns As System.Web.UI.WebControls.Button
        Protected WithEvents lbltexto As System.Web.UI.WebControls.Label
        Protected WithEvents HTMLContent As DrataVia.WFWorkflow.Services.UI.LorvavexHTMLEditor
        Protected WithEvents lblacesso As System.Web.UI.WebControls.Label
        Protected WithEvents listaacesso As DrataVia.ServerControls.AccessList
        Protected WithEvents lblColumnConfig As System.Web.UI.WebControls.Literal
        Protected WithEvents lstColumns As System.Web.UI.WebControls.Repeater
        Protected WithEvents btnOK As System.Web.UI.WebControls.Button
        Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton

        ''' <summary>
        ''' Serialized to JSON and stored under the "CONFIG" key by btnOK_Click, then read back by
        ''' LoadActivity. ColumnIndex keeps the raw semicolon-separated selection text, in which a
        ''' leading "0" means all columns.
        ''' </summary>
        <Serializable()>
        Public Class ExcelConfig
            Property PageIndex As Integer
            Property ColumnIndex As String
            Property IsFirstRowColumnNames As Boolean
            Property FileName As String
            Property ColumnsConfig As List(Of ExcelColumnConfig)
            Property Text As String
            Property ListaAcesso As String
        End Class

        ''' <summary>
        ''' ColumnIndex is the 0-based position of the column in the sheet. ColumnType is a type
        ''' name string, set to "System.String" when read from the file, and it must match a value
        ''' in the row's ddlColumnType list.
        ''' </summary>
        <Serializable()>
        Public Class ExcelColumnConfig
            Property ColumnIndex As Integer
            Property ColumnName As String
            Property ColumnType As String
        End Class

#Region "Declaração de Propriedades"

        Public Overrides ReadOnly Property ModuloGuid() As String
            Get
                Return "BA01C413-589D-44D0-BF47-981A85BBC389"
            End Get
        End Property

        ''' <summary>
        ''' A plain auto-property on the page instance, so it is empty again on every request and is
        ''' reloaded by each method that uses it.
        ''' </summary>
        Private Property ActivityExcel As DrataVia.WFWorkflow.Objects.Atividade

#End Region

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            ' Setup runs only on the first request; on postbacks the controls keep their values
            ' from view state.
            If Not Page.IsPostBack Then
                btnFileExcel.Attributes.Add("onclick", String.Format("return confirmReplaceFile('{0}');", MngGlossary.GetText("confirmReplaceFileUpload")))
                btnRemoveFileExcel.Attributes.Add("onclick", String.Format("return confirm('{0}')", MngGlossary.GetText("confirmRemoveFileUpload")))
                ClearFields()
                LoadActivity()
                TrataRegionalizacao()
            End If

        End Sub

        Protected Sub btnFileExcel_Click(sender As Object, e As EventArgs) Handles btnFileExcel.Click

            ' GetFileName strips any client-side path, so only the bare name is checked and
            ' stored.
            If Not uplFileExcel.HasFile OrElse Not IsExcelFileName(Path.GetFileName(uplFileExcel.FileName)) Then
                Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert('{0}')", MngGlossary.GetText("notemplateselected")), True)
            Else

                Dim basePath = Server.MapPath("/")

                ' The target is an "ATV{ItemId}" folder under the process admin path. Backslashes
                ' become slashes so the same string works both for MapPath and as the link URL.
                Dim applicationPath = System.IO.Path.Combine(DrataVia.WFWorkflow.Services.Processo.GetAdminPath(DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId), False), String.Format("ATV{0}", ItemId)).Replace("\", "/")
                Dim uploadPath = Server.MapPath(applicationPath)

                If Not Directory.Exists(uploadPath) Then Directory.CreateDirectory(uploadPath)

                ' Existing files are deleted only when a file link is already shown, which keeps a
                ' single workbook per activity folder. If the link is empty, any leftover files
                ' stay in place.
                If Not String.IsNullOrWhiteSpace(lnkFileExcel.NavigateUrl) AndAlso Directory.GetFiles(uploadPath).Any Then
                    Dim files = Directory.GetFiles(uploadPath)
                    For Each item In files
                        File.Delete(item)
                    Next
                End If

                Dim fileName = Path.GetFileName(uplFileExcel.FileName)

                ' A file with the same name in the folder is overwritten.
                File.WriteAllBytes(Path.Combine(uploadPath, fileName), uplFileExcel.FileBytes)
                lnkFileExcel.NavigateUrl = Path.Combine(applicationPath, fileName).Replace("\", "/")
                lnkFileExcel.Text = fileName
                btnRemoveFileExcel.Visible = True
                hidField.Value = "True"
                ' Resets the page, column and repeater fields and disables OK, so the new file's
                ' columns must be refreshed before saving.
                ClearFields()
            End If
        End Sub

        ''' <summary>
        ''' Reads and join the several columns selected for loading all the file
        ''' </summary>
        ''' <param name="sender">Default param</param>
        ''' <param name="e">Default param</param>

        Protected Sub btnUpdateColumns_Click(sender As Object, e As EventArgs) Handles btnUpdateColumns.Click
            ' This one variable receives the parsed page number first and then each parsed column
            ' number in turn.
            Dim columnIndex As Integer = 0

            Dim pageColumns As String = String.Empty

            ' Spaces are removed so input like "1; 3" parses. Blank fields default to page 1 and
            ' column "0", meaning all columns.
            txtPageIndex.Text = txtPageIndex.Text.Replace(" ", String.Empty)
            txtColumnIndex.Text = txtColumnIndex.Text.Replace(" ", String.Empty)

            If String.IsNullOrWhiteSpace(txtPageIndex.Text) Then
                txtPageIndex.Text = "1"
            End If
            If String.IsNullOrWhiteSpace(txtColumnIndex.Text) Then
                txtColumnIndex.Text = "0"
            End If


            If Not Integer.TryParse(txtPageIndex.Text, columnIndex) Then
                Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert('{0}')", MngGlossary.GetText("numericpageindexrequired")), True)
                Exit Sub
            Else
                ' Example: page "2" and columns "1;3" build "2|1;3;", and the trailing ";" is
                ' removed below to give "2|1;3". Column text always yields at least one number, so
                ' the string always ends in ";" before the removal.
                pageColumns &= columnIndex.ToString & "|"
            End If

            Dim columns = txtColumnIndex.Text.Split(";")

            For ColIndex = 0 To columns.Count - 1
                ' An empty piece, such as the one after a trailing ";" in "1;", fails TryParse and
                ' shows the alert.
                If Not Integer.TryParse(columns.ElementAt(ColIndex), columnIndex) Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert(""{0}"")", MngGlossary.GetText("numericcolumnsindex")), True)
                    Exit Sub
                Else
                    pageColumns &= columnIndex.ToString & ";"
                End If
            Next
            hidPageColumns.Value = pageColumns.Remove(pageColumns.Length - 1, 1)
            Dim isFileReloading = False
            Boolean.TryParse(hidField.Value, isFileReloading)
            ' Nothing is passed as originalColumns, so no earlier column types are carried over;
            ' the rows are rebuilt from the file.
            LoadColumnOriginalValues(Nothing, isFileReloading)
            hidField.Value = String.Empty

            btnOK.Enabled = True


        End Sub

        Protected Sub lstColumns_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles lstColumns.ItemDataBound

            ' Header, footer and separator rows have no data item and are skipped.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem OrElse e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then

                Dim currentColumn = TryCast(e.Item.DataItem, ExcelColumnConfig)
                Dim itemColumnIndex = TryCast(e.Item.FindControl("lblColumnIndex"), System.Web.UI.WebControls.Label)
                Dim itemColumnName = TryCast(e.Item.FindControl("txtColumnName"), System.Web.UI.WebControls.TextBox)
                Dim itemColumnType = TryCast(e.Item.FindControl("ddlColumnType"), System.Web.UI.WebControls.DropDownList)

                If currentColumn IsNot Nothing Then
                    itemColumnIndex.Text = currentColumn.ColumnIndex.ToString
                    itemColumnName.Text = currentColumn.ColumnName
                    ' The stored ColumnType must exist in the dropdown list for this assignment to
                    ' select it.
                    itemColumnType.SelectedValue = currentColumn.ColumnType
                    ' Name editing is enabled when the header row supplies the names; otherwise
                    ' the textbox keeps whatever state the template gives it.
                    If chkUseFirstRowColumnNames.Checked Then
                        itemColumnName.Enabled = True
                    End If

                End If


            End If
        End Sub

        Protected Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

            If String.IsNullOrWhiteSpace(txtName.Text) Then
                Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert('{0}')", MngGlossary.GetText("activitynamerequired")), True)
            Else

                Dim pageIndex = 0
                If String.IsNullOrWhiteSpace(txtPageIndex.Text) OrElse Not Integer.TryParse(txtPageIndex.Text, pageIndex) Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert('{0}')", MngGlossary.GetText("numericpageindexrequired")), True)
                    Exit Sub
                End If
                txtColumnIndex.Text = txtColumnIndex.Text.Replace(" ", String.Empty)
                Dim columnIndex As Double = 0
                ' The column text is checked by deleting the semicolons and parsing what remains
                ' as one number, so "1;3" is tested as "13".
                If String.IsNullOrWhiteSpace(txtColumnIndex.Text) OrElse Not Double.TryParse(txtColumnIndex.Text.Replace(";", String.Empty), columnIndex) Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert(""{0}"")", MngGlossary.GetText("numericcolumnsindex")), True)
                    Exit Sub
                End If

                ' The alias defaults to the cleaned, upper-cased activity name. If cleaning leaves
                ' nothing, the XML root falls back to "EXCELIMPORTER_" plus ItemId.
                If String.IsNullOrWhiteSpace(txtAlias.Text) Then
                    txtAlias.Text = Library.Text.ClearString(txtName.Text).ToUpperInvariant
                End If

                Dim columnNamesRoot = Library.Text.ClearString(txtAlias.Text).ToUpperInvariant

                If String.IsNullOrWhiteSpace(columnNamesRoot) Then
                    columnNamesRoot = "EXCELIMPORTER_" & ItemId.ToString
                End If

                Dim currentColumns As New List(Of ExcelColumnConfig)
                Dim itemFormatXMLExcel As New XElement("EXCELIMPORTER")


                ' Each repeater row becomes one ExcelColumnConfig and one XML child element named
                ' after the column. For a root "SALES" and column "AMOUNT", sourcepath is
                ' "SALES/Item/@AMOUNT". XElement requires the column name to be a valid XML name.
                For itemIndex = 0 To lstColumns.Items.Count - 1

                    Dim itemColumnIndex = TryCast(lstColumns.Items(itemIndex).FindControl("lblColumnIndex"), System.Web.UI.WebControls.Label)
                    Dim itemColumnName = TryCast(lstColumns.Items(itemIndex).FindControl("txtColumnName"), System.Web.UI.WebControls.TextBox)
                    Dim itemColumnType = TryCast(lstColumns.Items(itemIndex).FindControl("ddlColumnType"), System.Web.UI.WebControls.DropDownList)

                    ' Rows are read from the posted controls, so any names and types the user
                    ' edited are what get saved.
                    currentColumns.Add(New ExcelColumnConfig With {.ColumnIndex = Integer.Parse(itemColumnIndex.Text), .ColumnName = itemColumnName.Text, .ColumnType = itemColumnType.SelectedValue})

                    itemFormatXMLExcel.Add(New XElement(itemColumnName.Text, New XAttribute("type", "A"),
                                                               New XAttribute("pkey", "0"),
                                                               New XAttribute("sourcepath", String.Format("{0}/Item/@{1}", columnNamesRoot, itemColumnName.Text))))
                Next

                ' With no rows, the config stores a null column list instead of an empty one.
                If Not currentColumns.Any Then
                    currentColumns = Nothing
                End If

                Dim activityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
                Dim actAnexos = New List(Of DrataVia.WFWorkflow.Objects.AtividadeAnexo)

                ' The first attachment carries the column XML as its format, or an empty string
                ' when no column elements were added.
                Dim attExcel = New DrataVia.WFWorkflow.Objects.AtividadeAnexo With {.AliasAnexo = txtAlias.Text, .Atividade = activityInfo, .FormatoAnexo = If(itemFormatXMLExcel.Descendants Is Nothing OrElse Not itemFormatXMLExcel.Descendants.Any, String.Empty, itemFormatXMLExcel.ToString).ToString, .Nome = txtName.Text, .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.PDF}
                actAnexos.Add(attExcel)

                Dim attExcelFile = New DrataVia.WFWorkflow.Objects.AtividadeAnexo With {.AliasAnexo = String.Format("{0}.xls", txtAlias.Text), .Atividade = activityInfo, .FormatoAnexo = "<file/>", .Nome = String.Format("{0} / {1}", MngGlossary.GetText("impfile"), txtName.Text), .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Arquivo}
                actAnexos.Add(attExcelFile)

                activityInfo.Nome = txtName.Text
                ' Replaces the activity's attachment list with exactly these two entries.
                activityInfo.Anexos = actAnexos

                Dim excelImporterConfig As New ExcelConfig

                excelImporterConfig.ColumnsConfig = currentColumns
                excelImporterConfig.ColumnIndex = txtColumnIndex.Text
                excelImporterConfig.FileName = lnkFileExcel.NavigateUrl
                excelImporterConfig.IsFirstRowColumnNames = chkUseFirstRowColumnNames.Checked
                excelImporterConfig.PageIndex = Integer.Parse(txtPageIndex.Text)
                excelImporterConfig.Text = Me.HTMLContent.Content
                excelImporterConfig.ListaAcesso = listaacesso.SelectedValues


                ' The JSON written here is what LoadActivity parses on the next visit.
                Dim newConfig = Newtonsoft.Json.JsonConvert.SerializeObject(excelImporterConfig)

                activityInfo.GravaConfiguracao("CONFIG", newConfig)

                DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activityInfo)
                CloseAndRefresh()
            End If

        End Sub

#Region "Métodos para controlar a tela"

        Private Sub TrataRegionalizacao()

            lblacesso.Text = DrataVia.Globalization.Glossary.GetText("accesslist", Nothing)
            lbltexto.Text = DrataVia.Globalization.Glossary.GetText("text", Nothing)
            btnUpdateColumns.Text = MngGlossary.GetText("refreshColumns")
            btnFileExcel.Text = MngGlossary.GetText("loadpdffile")
            lblAlias.Text = MngGlossary.GetText("attalias")
            lblColumnConfig.Text = MngGlossary.GetText("columnconfig")
            lblColumnIndex.Text = MngGlossary.GetText("columnnumberstoimport")
            lblName.Text = MngGlossary.GetText("name")
            lblPageIndex.Text = MngGlossary.GetText("pagenumbertoimport")
            chkUseFirstRowColumnNames.Text = MngGlossary.GetText("usefirstrowcolumnnames")
            btnCancel.Value = MngGlossary.GetText("cancel")

            btnCancel.Attributes.Add("onClick", "CancelEdit();")

            reqName.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required", Nothing)
            reqAlias.ErrorMessage = DrataVia.Globalization.Glossary.GetText("required", Nothing)

        End Sub

        Private Sub LoadActivity()

            ' Loads the activity by ItemId; if nothing is found, the form stays as ClearFields
            ' left it.
            ActivityExcel = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

            If ActivityExcel IsNot Nothing Then
                Dim excelConfig As New ExcelConfig

                txtAlias.Text = ActivityExcel.AliasAnexo
                txtName.Text = ActivityExcel.Nome

                Dim strConfig = ActivityExcel.LeConfiguracao("CONFIG", String.Empty)

                ' Anything after the last "}" is cut off so that trailing characters do not break
                ' deserialization. If there is no "}" at all, the text is passed on unchanged.
                If Not strConfig.EndsWith("}") Then
                    Dim lastChar = strConfig.LastIndexOf("}")
                    If lastChar > -1 Then
                        strConfig = strConfig.Substring(0, lastChar + 1)
                    End If
                End If

                excelConfig = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ExcelConfig)(strConfig)

                ' A missing or empty configuration leaves the fields cleared.
                If excelConfig IsNot Nothing Then

                    lnkFileExcel.NavigateUrl = excelConfig.FileName
                    ' The link text is the part after the last slash or backslash, so
                    ' "/admin/ATV7/data.xlsx" shows "data.xlsx".
                    lnkFileExcel.Text = IIf(String.IsNullOrWhiteSpace(excelConfig.FileName), String.Empty, excelConfig.FileName.Substring(excelConfig.FileName.LastIndexOfAny({"\"c, "/"c}) + 1)).ToString
                    btnRemoveFileExcel.Visible = Not String.IsNullOrEmpty(lnkFileExcel.NavigateUrl)
                    txtColumnIndex.Text = excelConfig.ColumnIndex
                    txtPageIndex.Text = excelConfig.PageIndex.ToString
                    ' Rebuilds the hidden "page|columns" value in the same form
                    ' btnUpdateColumns_Click writes.
                    hidPageColumns.Value = excelConfig.PageIndex.ToString & "|" & excelConfig.ColumnIndex
                    chkUseFirstRowColumnNames.Checked = excelConfig.IsFirstRowColumnNames
                    Me.HTMLContent.Content = excelConfig.Text
                    Me.listaacesso.SelectedValues = excelConfig.ListaAcesso

                    ' Binding the saved columns fires lstColumns_ItemDataBound for each row, which
                    ' fills the index, name and type controls.
                    lstColumns.DataSource = excelConfig.ColumnsConfig
                    lstColumns.DataBind()

                End If
            End If

        End Sub

        ''' <summary>
        ''' Opens the linked workbook, lists every column of the chosen sheet, filters that list by
        ''' the selection in txtColumnIndex, optionally copies column types from originalColumns,
        ''' and binds the result to the repeater.
        ''' </summary>
        Private Sub LoadColumnOriginalValues(originalColumns As ExcelColumnConfig(), isFileReloading As Boolean)
            ' The page number is 1-based and was already checked as an integer by the caller.
            Dim pageIndex = Integer.Parse(txtPageIndex.Text)

            Dim filePhysicalPath = Me.Page.Server.MapPath(lnkFileExcel.NavigateUrl)

            Dim fileStreamObject As FileStream = Nothing
            Dim excelReaderObject As ExcelDataReader.IExcelDataReader = Nothing
            Dim fullColumns As New List(Of ExcelColumnConfig)

            Try

                fileStreamObject = File.Open(filePhysicalPath, FileMode.Open)

                ' The reader is chosen by extension: binary for .xls, OpenXml for .xlsx and .xlsm.
                ' Any other extension leaves the reader Nothing, so the call below throws and the
                ' Catch block logs it.
                If filePhysicalPath.ToLower.EndsWith("xls") Then
                    excelReaderObject = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(fileStreamObject)
                ElseIf filePhysicalPath.ToLower.EndsWith("xlsx") OrElse filePhysicalPath.ToLower.EndsWith("xlsm") Then
                    excelReaderObject = ExcelDataReader.ExcelReaderFactory.CreateOpenXmlReader(fileStreamObject)
                End If

                Dim fileContent As DataSet
                ' With UseHeaderRow, the first sheet row supplies the DataColumn names and is not
                ' treated as data.
                If chkUseFirstRowColumnNames.Checked Then
                    fileContent = excelReaderObject.AsDataSet(New ExcelDataReader.ExcelDataSetConfiguration() With {
                        .ConfigureDataTable = Function(tableReader) New ExcelDataReader.ExcelDataTableConfiguration() With {.UseHeaderRow = True}
                    })
                Else
                    fileContent = excelReaderObject.AsDataSet
                End If

                ' A page number beyond the sheet count shows an alert and exits. Finally still
                ' disposes the stream, and the repeater keeps its previous rows.
                If pageIndex > fileContent.Tables.Count Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "alerta", String.Format("alert('{0}');", MngGlossary.GetText("sheetnumbernotfound")), True)
                    Exit Sub
                End If

                Dim sheet = fileContent.Tables(pageIndex - 1)

                For fileColumnIndex = 0 To sheet.Columns.Count - 1

                    ' Without a header row, columns are named "Coluna1", "Coluna2" and so on from
                    ' their 1-based position, while ColumnIndex stays 0-based.
                    Dim originalColumnName = "Coluna" & (fileColumnIndex + 1).ToString

                    If chkUseFirstRowColumnNames.Checked Then
                        originalColumnName = sheet.Columns(fileColumnIndex).ColumnName
                    End If

                    fullColumns.Add(New ExcelColumnConfig With {.ColumnIndex = fileColumnIndex, .ColumnName = Library.Text.ClearString(originalColumnName), .ColumnType = GetType(String).ToString})
                Next


                excelReaderObject.Close()

            Catch ex As Exception
                ' Any read failure is logged with the file path, and the method continues with
                ' whatever columns were collected, possibly none.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Excel Import", String.Format("Error importing file {0}.{1}{2}", filePhysicalPath, vbCrLf, ex.ToString), CType(111000, Monitoring.EventCodes), Nothing)
            Finally
                If fileStreamObject IsNot Nothing Then
                    fileStreamObject.Dispose()
                End If

                If excelReaderObject IsNot Nothing AndAlso Not filePhysicalPath.ToLower.EndsWith("xls") Then
                    excelReaderObject.Dispose()
                End If

            End Try

            Dim remainingColumns As List(Of ExcelColumnConfig) = New List(Of ExcelColumnConfig)

            Dim selColumns = txtColumnIndex.Text.Split(";")

            ' A first selection of "0" keeps every column. Otherwise the 1-based numbers map to
            ' 0-based indexes, so "1;3" picks columns 0 and 2, in the order typed. Numbers past
            ' the sheet width are skipped, and repeated numbers add the same column again.
            If Not selColumns.ElementAt(0).Equals("0") Then


                For selColIndex = 0 To selColumns.Count - 1
                    Dim selectedIndex = Integer.Parse(selColumns.ElementAt(selColIndex))
                    Dim itemColumn = (From l In fullColumns Where l.ColumnIndex.ToString.Equals((selectedIndex - 1).ToString) Select l).FirstOrDefault
                    If itemColumn IsNot Nothing Then
                        remainingColumns.Add(itemColumn)
                    End If
                Next
            Else
                remainingColumns = fullColumns
            End If

            ' Column types are carried over by matching ColumnIndex only when not reloading a file
            ' and when earlier columns were actually supplied.
            If Not isFileReloading AndAlso originalColumns IsNot Nothing AndAlso originalColumns.Count > 0 Then

                For remColIndex = 0 To remainingColumns.Count - 1
                    Dim curColumnIndex = remainingColumns.ElementAt(remColIndex).ColumnIndex

                    Dim itemColumn = (From l In originalColumns Where l.ColumnIndex = curColumnIndex Select l).FirstOrDefault

                    If itemColumn IsNot Nothing Then
                        remainingColumns.ElementAt(remColIndex).ColumnType = itemColumn.ColumnType
                    End If


                Next

            End If

            lstColumns.DataSource = remainingColumns
            lstColumns.DataBind()

        End Sub

        ''' <summary>
        ''' The extension comparison ignores case, so "DATA.XLSX" is accepted.
        ''' </summary>
        Private Shared Function IsExcelFileName(fileName As String) As Boolean
            Dim extension = Path.GetExtension(fileName)
            Return String.Equals(extension, ".xls", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(extension, ".xlsx", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(extension, ".xlsm", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub ClearFields()
            ' OK stays disabled until the columns are refreshed again.
            btnOK.Enabled = False

            hidField.Value = String.Empty
            hidPageColumns.Value = String.Empty
            txtPageIndex.Text = String.Empty
            txtColumnIndex.Text = String.Empty
            chkUseFirstRowColumnNames.Checked = False
            lstColumns.DataSource = Nothing
            lstColumns.DataBind()

        End Sub

#End Region

        ''' <summary>
        ''' Clears the stored alias format and configuration of the activity, deletes the linked
        ''' file, then reloads the form with the file link and remove button cleared.
        ''' </summary>
        Protected Sub btnRemoveFileExcel_Click(sender As Object, e As EventArgs)

            ' This first lookup only decides whether the activity exists; the update is applied to
            ' a second, separately loaded instance.
            ActivityExcel = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)

            If ActivityExcel IsNot Nothing Then

                Dim actInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
                actInfo.AliasAnexo = txtAlias.Text
                actInfo.FormatoAnexo = String.Empty
                actInfo.Nome = txtName.Text
                actInfo.ClearConfig()
                DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(actInfo)

            End If

            Dim basePath = Server.MapPath("/")

            ' The link is resolved against the site root by dropping its first character, which
            ' assumes it starts with "/", as the links built in btnFileExcel_Click do.
            If Not String.IsNullOrWhiteSpace(lnkFileExcel.NavigateUrl) AndAlso IO.File.Exists(IO.Path.Combine(basePath, lnkFileExcel.NavigateUrl.Substring(1))) Then
                IO.File.Delete(IO.Path.Combine(basePath, lnkFileExcel.NavigateUrl.Substring(1)))
            End If

            ClearFields()
            ' LoadActivity can set the link again from whatever configuration remains, so the link
            ' and button are cleared explicitly afterwards.
            LoadActivity()
            lnkFileExcel.Text = String.Empty
            lnkFileExcel.NavigateUrl = String.Empty
            btnRemoveFileExcel.Visible = False

        End Sub


    End Class

End Namespace
