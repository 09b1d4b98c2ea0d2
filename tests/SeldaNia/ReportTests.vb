' Tests the dynamic reports' data layer directly against the database: column settings and their
' reordering, a procedure call whose parameters come as one comma-separated string, and the
' form-guid lookup, which answers Nothing for a table name holding a statement or for record zero.
' Each test removes its rows in Finally.
Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports Xunit

''' <summary>
''' Dynamic reports (DrataVia.SeldaNia.Management) against the MariaDB database of db/ (connection alias "SelbeRa", which
''' falls back to "ConnectionString"). Each test works on a report of its own negative content id.
''' </summary>
Public Class ReportTests

    Private Shared Function NewContentId() As Integer
        ' Next excludes its upper bound, so ids run from -1000 to -2147483646 and the negation
        ' never overflows.
        Return -New Random().Next(1000, Integer.MaxValue)
    End Function

    <Fact>
    Public Sub ColumnsKeepTheirSettingsAndSwapTheirOrder()
        Dim contentId As Integer = NewContentId()
        Dim campos As New DLCampos
        Try
            campos.AtualizaCamposProc(New confCampos With {.RepNCodigo = contentId, .cAlias = "NOME", .Apelido = "Nome", .Width = 30, .Visible = 1, .Ordem = 1, .Acesso = ""})
            campos.AtualizaCamposProc(New confCampos With {.RepNCodigo = contentId, .cAlias = "IDADE", .Apelido = "Idade", .Width = 10, .Visible = 0, .Ordem = 2, .Acesso = ""})

            ' NOME with -1 against IDADE swaps their order values 1 and 2, so the list below reads
            ' IDADE, NOME.
            Assert.True(New DLReports().AlteraOrdem(contentId, "NOME", -1, "IDADE"))

            Dim lista As DataTable = campos.List(contentId)
            Assert.Equal({"IDADE", "NOME"}, lista.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
            Dim idade As confCampos = campos.GetInfo_Apelido(contentId, -1, "Idade")
            Assert.Equal("IDADE", idade.cAlias)
            Assert.Equal(10, idade.Width)
            Assert.Equal(0S, idade.Visible)
        Finally
            ' Deletes both columns, and the count after the block checks that none remain.
            Assert.True(campos.DelCampos(contentId))
        End Try
        Assert.Equal(0, campos.List(contentId).Rows.Count)
    End Sub

    <Fact>
    Public Sub ProcedureReportPassesItsValuesAsWritten()
        Dim contentId As Integer = NewContentId()
        Try
            ' The five comma-separated values go to rep_AddFiltros in its parameter order, and the
            ' filter read back shows they arrive unchanged.
            DLReports.ExecutaProcedure("rep_AddFiltros", $"Nome,{contentId},=,Ana,T", "SelbeRa")
            Dim filtro As DataRow = Assert.Single(New DLFiltros().ListFiltro(contentId).Rows.Cast(Of DataRow))
            Assert.Equal("Nome", filtro("FIL_C_CAM_C_ALIAS"))
            Assert.Equal("Ana", filtro("FIL_C_VALOR_COMPARACAO"))
        Finally
            DLReports.DeleteReport(contentId)
        End Try
    End Sub

    <Fact>
    Public Sub FormGuidIsNotLookedUpForAnUnsafeTableNameOrNoRecord()
        Assert.Null(DLReports.GetReportFormGuid("Clientes; DROP TABLE RREP_REPORTS", 1))
        Assert.Null(DLReports.GetReportFormGuid("RREP_REPORTS", 0))
    End Sub

End Class
