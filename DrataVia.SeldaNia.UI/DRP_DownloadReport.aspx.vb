' Serves a report download. The page reads the ExportType request value and sends the report held
' in session as a delimited text file or as an HTML table saved with an .xls name, then ends the
' response. A caller must first put the result DataSet in Session("DTResult"). For Excel it may
' also set Title, HasFooter and the parallel ArrayListFiltros/ArrayListValores lists, and the
' Excel path removes all these keys, so each export uses them up. Before writing, both paths pass
' the bytes to the current FileDownloadProvider. If its OnBeforeDownload returns True, the page
' writes nothing. Errors are logged through Monitoring.Events.
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia
Imports DrataVia.SeldaNia.Management


Partial Public Class Download : Inherits System.Web.UI.Page

#Region "Eventos"

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clearing first keeps buffered page output out of the file, and Response.End stops the
        ' page lifecycle once the export has been written.
        Response.Clear()
        ' The request value is converted straight to ExportType; a value that matches no branch of
        ' the Select Case in Export leaves the response empty.
        Dim objType As ExportType = CType(Me.Request("ExportType"), ExportType)
        Export(objType)
        Response.End()
    End Sub

    Private Sub GridExcel_ItemDataBound(ByVal sender As Object, _
   ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridExcel.ItemDataBound
        ' Runs during GridExcel.DataBind in Export, while HasFooter is still in session;
        ' GerarExcel removes it only afterwards. Each column is summed down its rows, so a column
        ' holding "3", "&nbsp;" and "4.5" gets 7.5 in its footer.
        If Session("HasFooter") IsNot Nothing AndAlso CBool(Session("HasFooter")) _
        AndAlso e.Item.ItemType = ListItemType.Footer AndAlso GridExcel.Items.Count > 0 Then
            Dim decCount As Decimal = 0
            ' The column count comes from the first data row, which the Items.Count > 0 guard
            ' ensures exists.
            For j As Integer = 0 To GridExcel.Items(0).Cells.Count - 1
                For i As Integer = 0 To GridExcel.Items.Count - 1
                    ' A column is totalled only if every cell is numeric, blank or "&nbsp;".
                    ' The first other cell resets the total and leaves that column's footer
                    ' empty.
                    If IsNumeric(GridExcel.Items(i).Cells(j).Text) OrElse GridExcel.Items(i).Cells(j).Text.Trim = "" OrElse GridExcel.Items(i).Cells(j).Text.Trim = "&nbsp;" Then
                        Dim intContador As Decimal = 0
                        If GridExcel.Items(i).Cells(j).Text.Trim <> "" AndAlso _
                            GridExcel.Items(i).Cells(j).Text.Trim <> "&nbsp;" Then
                            ' The text goes to a Decimal through VB's implicit conversion, after
                            ' IsNumeric above has accepted it.
                            intContador = GridExcel.Items(i).Cells(j).Text
                        End If
                        decCount += intContador
                    Else
                        decCount = 0
                        Exit For
                    End If
                Next
                ' Only a positive total is written, so a column that sums to zero or to a negative
                ' amount keeps an empty footer cell.
                If decCount > 0 Then
                    e.Item.Cells(j).Text = decCount
                End If
                decCount = 0
            Next
        End If
    End Sub

#End Region

#Region "Métodos"
    Private Function BuildDrmSourceContext() As Providers.FileDownloadSourceContext
        Dim requestedContentId As Integer = 0

        ' A missing, non-numeric, zero or negative ContentId gives Nothing, so the provider
        ' receives no source context.
        If Integer.TryParse(Me.Request("ContentId"), requestedContentId) AndAlso requestedContentId > 0 Then
            Return New Providers.FileDownloadSourceContext() With {.ContentId = requestedContentId}
        Else
            Return Nothing
        End If

    End Function

    Private Function DataTableInicial() As DataTable
        ' Builds a new table from the session DataSet's first table rather than changing it in
        ' place, because DateTimeOffset columns must change type to String.
        Dim dtSession As DataTable = CType(Session("DTResult"), DataSet).Tables(0)
        Dim dtInicial As New DataTable
        For Each column As DataColumn In dtSession.Columns
            If column.DataType Is GetType(DateTimeOffset) Then
                dtInicial.Columns.Add(column.ColumnName, GetType(String))
            Else
                dtInicial.Columns.Add(column.ColumnName, column.DataType)
            End If

        Next

        For Each row As DataRow In dtSession.Rows
            Dim rowNova As DataRow
            rowNova = dtInicial.NewRow()

            For Each column As DataColumn In dtSession.Columns
                Dim columnName As String = column.ColumnName
                If column.DataType Is GetType(DateTimeOffset) Then
                    If Not IsDBNull(row(columnName)) Then
                        ' The clock time is kept as stored and the offset is dropped, so 14:30:05
                        ' at +02:00 and 14:30:05 at -03:00 both print 14:30:05.
                        rowNova(columnName) = CType(row(columnName), DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss") ' conversão de data com conteúdo
                    Else
                        rowNova(columnName) = String.Empty ' data vazia (apagada)
                    End If
                Else
                    rowNova(columnName) = row(columnName)
                End If
            Next
            dtInicial.Rows.Add(rowNova)
        Next

        ' For RelType "F" the first column is removed after copying, so it neither appears in the
        ' grid nor counts toward the colspan passed to GerarExcel.
        If Me.Request("RelType") = "F" Then ' Extratificado
            If dtInicial.Columns.Count > 0 Then dtInicial.Columns.RemoveAt(0)
        End If
        ' After this the session no longer holds the result, so the Excel export can run only once
        ' per stored result; a second call finds no DataSet.
        Session.Remove("DTResult") ' Libera a Memória da Sessão
        DataTableInicial = dtInicial
    End Function

    Private Sub GerarExcel(ByVal intTotalColunas As Integer, ByVal strTituloRelatorio As String, _
        ByVal objArrayListFiltros As ArrayList, ByVal objArrayListValores As ArrayList, ByVal strFilename As String)
        Try

            Dim objStringWriter As New System.IO.StringWriter()
            Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
            Dim objHtmlForm As New System.Web.UI.HtmlControls.HtmlForm()
            ' The download file name comes from the cleaned title, and an empty result falls back
            ' to "Result".
            Dim strTemp As String = Library.Text.ClearString(CStr(Session("Title")))
            If strTemp.Trim() = "" Then
                strTemp = "Result"
            End If
            Session.Remove("Title")
            Me.EnableViewState = False

            Dim tb As System.Web.UI.HtmlControls.HtmlForm

            tb = objHtmlForm
            ' The heading and filter cells use the placeholders "a11a" and "b11b" as colspan.
            ' Further down both are replaced by the column count, so with 5 columns they become
            ' colspan="5" and span the whole grid.
            tb.InnerHtml += " <table border=""1"">" & System.Environment.NewLine
            tb.InnerHtml += "  <tr>" & System.Environment.NewLine
            tb.InnerHtml += "      <td align=""center"" colspan=""a11a""><b><font face=""arial"" color=""black"" size=""3"">" + strTituloRelatorio + "</font></b></td>" & System.Environment.NewLine
            tb.InnerHtml += "  </tr>" & System.Environment.NewLine
            tb.InnerHtml += " </table>" & System.Environment.NewLine
            ' Labels and values are paired by index, so the values list needs at least as many
            ' entries as the filters list; otherwise the indexing throws and the error is logged.
            If objArrayListFiltros IsNot Nothing AndAlso objArrayListValores IsNot Nothing Then
                tb.InnerHtml += " <table border=""1"">" & System.Environment.NewLine
                For count As Integer = 0 To objArrayListFiltros.Count - 1
                    tb.InnerHtml += "     <tr>" & System.Environment.NewLine
                    tb.InnerHtml += "         <td align=""left"" colspan=""b11b""><font face=""arial"" size=""2""><b>" & objArrayListFiltros(count) & ":</b>   " & objArrayListValores(count) & "</font></td>" & System.Environment.NewLine
                    tb.InnerHtml += "     </tr>" & System.Environment.NewLine
                Next
                tb.InnerHtml += " </table>" & System.Environment.NewLine
            End If

            tb.InnerHtml = tb.InnerHtml.Replace("a11a", intTotalColunas)
            tb.InnerHtml = tb.InnerHtml.Replace("b11b", intTotalColunas)

            tb = Nothing

            ' HasFooter is removed only here, after DataBind has already read it in
            ' GridExcel_ItemDataBound.
            Session.Remove("HasFooter")

            ' GridExcel is placed inside a form that belongs to the page, so it renders as a
            ' normal server control into the string writer instead of the response.
            Me.Controls.Add(objHtmlForm)
            objHtmlForm.Controls.Add(GridExcel)
            objHtmlForm.RenderControl(objHtmlTextWriter)
            Me.EnableViewState = False

            ' Strips the hidden __VIEWSTATE input from the rendered markup so it does not appear
            ' in the spreadsheet.
            Dim lstrOutput As String = System.Text.RegularExpressions.Regex.Replace(objStringWriter.ToString(), "<input[^>]*id=\""(__VIEWSTATE)\""[^>]*>", String.Empty, Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim FileName As String = strTemp & ".xls"
            Dim dFileDownload = Providers.FileDownloadProvider.Current
            ' If OnBeforeDownload returns True the provider has taken over the download and
            ' nothing is written. Otherwise the HTML is sent with an Excel content type and an
            ' .xls name in the server's default encoding.
            If dFileDownload IsNot Nothing AndAlso dFileDownload.OnBeforeDownload(New Providers.FileDownloadArgs With {
                .ModuleGuid = New Guid("6D680019-DBDE-44c3-8807-F908F8929FD2"),
                .FileName = FileName,
                .FileStream = New MemoryStream(Encoding.Default.GetBytes(lstrOutput)),
                .SourceContext = BuildDrmSourceContext
            }) Then
                Return
            End If
            Response.ClearContent()
            Response.ContentEncoding = System.Text.Encoding.Default
            Response.ContentType = "application/vnd.ms-excel"
            Response.Charset = ""
            Response.AddHeader("Content-Disposition", "attachment; filename=" & FileName)
            Response.Write(lstrOutput)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SeldaNia.UI.GerarExcel", ex.ToString(), CType(Monitoring.EventCodes.SeldaNia, Monitoring.EventCodes), Nothing)
        End Try
    End Sub

    Private Sub Export(ByVal objType As ExportType)

        Try
            '' Exporta os dados de acordo com o formato escolhido
            Select Case objType
                Case ExportType.CSV
                    ' CSV and TXT work on a copy of the session table and leave DTResult in
                    ' session, unlike the Excel path.
                    Dim dsExport As DataTable = CType(Session("DTResult"), DataSet).Tables(0).Copy()
                    ExportFlatFile(dsExport, ExportType.CSV, GeraNomeArquivo() + ".CSV")
                Case ExportType.TXT
                    Dim dsExport As DataTable = CType(Session("DTResult"), DataSet).Tables(0).Copy()
                    ExportFlatFile(dsExport, ExportType.TXT, GeraNomeArquivo() + ".TXT")
                Case ExportType.Excel
                    Dim strTitulorel As String = String.Empty
                    ' The filter lists are read and removed from session at once, so they apply to
                    ' this one export only.
                    Dim objArrayListFiltros As ArrayList = CType(Session("ArrayListFiltros"), ArrayList)
                    Dim objArrayListValores As ArrayList = CType(Session("ArrayListValores"), ArrayList)
                    Session.Remove("ArrayListFiltros")
                    Session.Remove("ArrayListValores")
                    Dim strFilename As String = "RelatorioExcel"

                    Try

                        ' Title is read here because GerarExcel removes it from session later.
                        strTitulorel = CType(Session("Title"), String)

                        If Session("HasFooter") IsNot Nothing AndAlso CBool(Session("HasFooter")) Then
                            GridExcel.ShowFooter = True
                        End If

                        Dim dtInicial As DataTable = DataTableInicial()

                        GridExcel.DataSource = dtInicial
                        GridExcel.DataBind()
                        GerarExcel(dtInicial.Columns.Count, strTitulorel, objArrayListFiltros, _
                            objArrayListValores, strFilename)

                    Catch ex As Exception
                        Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SeldaNia.UI.Export", ex.ToString(), CType(Monitoring.EventCodes.SeldaNia, Monitoring.EventCodes), Nothing)
                    End Try
            End Select
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SeldaNia.UI.Export", ex.ToString(), CType(Monitoring.EventCodes.SeldaNia, Monitoring.EventCodes), Nothing)
        End Try

    End Sub

    Private Sub ExportFlatFile(ByVal dsExport As DataTable, ByVal FormatType As ExportType, ByVal FileName As String)

        Try
            Dim dFileDownload = Providers.FileDownloadProvider.Current

            Response.Clear()
            Response.Buffer = True
            Response.ContentType = "application/octet-stream"

            Response.AppendHeader("content-disposition", "attachment; filename=" & FileName)
            ' Output is UTF-16 (Encoding.Unicode), and the provider stream below uses the same
            ' encoding, so both routes give the same bytes.
            Response.ContentEncoding = System.Text.Encoding.Unicode

            Dim csvDelimiter As String = Library.Settings.GetSetting("SeldaNia.CsvDelimiter", ";")
            ' For CSV, every value is wrapped in double quotes. TXT writes values bare and
            ' takes its separator from SeldaNia.TextDelimiter.
            Dim delimitador As String = """"

            If FormatType = ExportType.TXT Then
                delimitador = String.Empty
                csvDelimiter = Library.Settings.GetSetting("SeldaNia.TextDelimiter", ";")
            End If

            Dim csv As New System.Text.StringBuilder
            Dim intColIni As Integer = 0

            '' Verifica se a primeira coluna será exportada
            If dsExport.Columns(0).ColumnName.ToLower = "codautsys" Then
                ' A first column named codautsys, in any letter case, is left out of both the
                ' header and the data.
                intColIni = 1
            End If

            '' Escreve o cabeçalho de colunas
            If Integer.Parse(Library.Settings.GetSetting("SeldaNia.HabilitaCabecalho", "1")) = 1 Then
                ' Reached only when SeldaNia.HabilitaCabecalho parses to 1; a non-numeric setting
                ' makes Integer.Parse throw.
                For c As Integer = intColIni To dsExport.Columns.Count - 1
                    ' The format puts the quote, or nothing for TXT, on both sides of each name
                    ' and the delimiter after it. Every line therefore ends with a delimiter:
                    ' columns Id and Name give "Id";"Name"; in CSV.
                    csv.AppendFormat("{2}{0}{2}{1}", dsExport.Columns(c).ColumnName, csvDelimiter, delimitador)
                Next
                csv.AppendLine()
            End If

            '' Escreve as linhas de dados
            For Each row In dsExport.Rows
                For c As Integer = intColIni To dsExport.Columns.Count - 1
                    ' Only CSV doubles inner quotes. For example, a value ab"c is written as
                    ' "ab""c"; in CSV and as ab"c; in TXT.
                    csv.AppendFormat("{2}{0}{2}{1}", If(FormatType = ExportType.CSV, Convert.ToString(row(c)).Replace("""", """"""), row(c)), csvDelimiter, delimitador)
                Next
                csv.AppendLine()
            Next

            ' The same provider handshake as the Excel path: True means the provider handles the
            ' file and the response body stays empty.
            If dFileDownload IsNot Nothing AndAlso dFileDownload.OnBeforeDownload(New Providers.FileDownloadArgs With {
                .ModuleGuid = New Guid("6D680019-DBDE-44c3-8807-F908F8929FD2"),
                .FileName = FileName,
                .FileStream = New MemoryStream(Encoding.Unicode.GetBytes(csv.ToString())),
                .SourceContext = BuildDrmSourceContext
            }) Then
                Return
            End If

            Response.Write(csv.ToString())
        Catch tex As System.Threading.ThreadAbortException
            Dim msg As String = tex.Message
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' When Reports.NomeArquivoExportado is "1", the name is "Pedido-" followed by day, month and
    ''' year, a dash, then hour, minute and second. Each part under two digits gets a leading zero,
    ''' so day 5, month 3 and 09:07:03 give "Pedido-0503", then the year, then "-090703". Otherwise
    ''' the name is the session title or "Result", and callers append the extension.
    ''' </summary>
    Public Function GeraNomeArquivo() As String
        Dim Data As String = ""
        Dim Dia As String
        Dim filename As String

        If Library.Settings.GetSetting("Reports.NomeArquivoExportado", "") = "1" Then
            Dia = CStr(System.DateTime.Now.Day)

            If Dia.Length < 2 Then
                Dia = "0" & Dia
            End If

            Data = Data & Dia

            Dim Mes As String = CStr(System.DateTime.Now.Month)

            If Mes.Length < 2 Then
                Mes = "0" & Mes
            End If

            Data = Data & Mes

            Dim Ano As String = CStr(System.DateTime.Now.Year)

            If Ano.Length < 2 Then
                Ano = "0" & Ano
            End If

            Data = Data & Ano
            Data = Data & "-"

            Dim Hora As String = CStr(System.DateTime.Now.Hour)

            If Hora.Length < 2 Then
                Hora = "0" & Hora
            End If

            Data = Data & Hora

            Dim Minuto As String = CStr(System.DateTime.Now.Minute)

            If Minuto.Length < 2 Then
                Minuto = "0" & Minuto
            End If

            Data = Data & Minuto

            Dim Segundo As String = CStr(System.DateTime.Now.Second)

            If Segundo.Length < 2 Then
                Segundo = "0" & Segundo
            End If

            Data = Data & Segundo
            filename = "Pedido-" & Data

        Else
            If Library.Settings.GetSetting(Of Boolean)("Reports.UseExportedTitleAsFileName", False) Then
                ' Session("Title") is read but not removed here, unlike in GerarExcel.
                filename = CType(Session("Title"), String)
            Else
                filename = "Result"
            End If

        End If

        Return filename
    End Function

#End Region

End Class
