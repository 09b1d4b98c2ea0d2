Imports System.Data

Public Class CSVHelperReports

    Public Function Export(ByVal ds As DataSet, ByVal exportcolumnheadings As Boolean) As String
        Dim retstring As String

        Dim linha As String = "" ' Cabeçalho da Planilha
        Dim dados As String = "" ' Corpo da Planilha
        Dim linhaExcel As String = ""

        '' Verifica se tem cabeçalho primeiro e depois os dados
        If exportcolumnheadings = True Then

            For Each dataColumn As DataColumn In ds.Tables(0).Columns
                linha += """" & dataColumn.ColumnName & """" + ";"
            Next

            ' This drops the trailing ";". The table needs at least one column, or Substring
            ' gets length -1 and throws.
            linha = linha.Substring(0, linha.Length - 1)
        End If

        '' Depois os dados
        For Each DataRow As DataRow In ds.Tables(0).Rows

            Dim items() As Object = DataRow.ItemArray

            For i As Integer = 0 To items.Length - 1
                ' A value is quoted when it contains ";" or a double quote, and its quotes are doubled. CRLF pairs
                ' become spaces; lone line feeds stay.
                If items(i).ToString.IndexOf(";") >= 0 OrElse items(i).ToString.IndexOf("""") >= 0 Then
                    linhaExcel += """" + items(i).ToString.Replace(vbCrLf, " ").Replace("""", """""") + """" + ";"
                Else
                    linhaExcel += items(i).ToString.Replace(vbCrLf, " ") + ";"
                End If
            Next

            ' Every row, the last included, ends with CRLF.
            dados += linhaExcel.Substring(0, linhaExcel.Length - 1) + vbCrLf
            linhaExcel = ""
        Next

        If exportcolumnheadings = True Then
            retstring = linha & vbCrLf & dados
        Else
            retstring = dados
        End If

        Return retstring
    End Function

End Class
