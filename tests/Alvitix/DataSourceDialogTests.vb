Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports Xunit

''' <summary>
''' The mobile form designer's data source dialog (008): a procedure source reads the procedure's
''' parameters from the database and a test run lists the columns it returns. The rows come from
''' the reports' filter table (db/80_seldania.sql, procedure rep_ListFiltro).
''' </summary>
Public Class DataSourceDialogTests

    Shared Sub New()
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    Private Shared Function NewProcedureSource() As UI.DataSourceProcedure
        Dim control As New UI.DataSourceProcedure
        control.DataSourceInfo = New ProcedureDS With {.ProcedureName = "rep_ListFiltro", .ConnectionStringAlias = "ConnectionString"}
        Return control
    End Function

    Private Shared Function ParamsFor(reportId As Integer) As List(Of Objects.DataSource.Parameter)
        Dim params As List(Of Objects.DataSource.Parameter) = Management.DataSource.GetProcedureParams("ConnectionString", "rep_ListFiltro").ToList
        params.ForEach(Sub(p) p.TestValue = reportId.ToString)
        Return params
    End Function

    <Fact>
    Public Sub ProcedureSourceTestListsTheColumnsItReturns()
        Dim reportId As Integer = -New Random().Next(1000, Integer.MaxValue)
        Try
            Call New DLFiltros().Add(New confFiltros With {.RepNCodigo = reportId, .CampoAlias = "NOME", .Operacao = "=", .ValorComparacao = "Ana", .TipoComparacao = "T"})
            Dim control As UI.DataSourceProcedure = NewProcedureSource()
            Dim params As List(Of Objects.DataSource.Parameter) = ParamsFor(reportId)
            Assert.Equal({"IN_RELATORIOID"}, params.Select(Function(p) p.Name))

            Dim columns As IEnumerable(Of Objects.DataSource.ReturnValue) = control.TestDataSource(params)

            Assert.Equal({"FIL_N_CODIGO", "FIL_N_REP_N_CODIGO", "FIL_C_CAM_C_ALIAS", "FIL_C_OPERACAO", "FIL_C_VALOR_COMPARACAO", "FIL_C_TIPO_COMPARACAO"}, columns.Select(Function(c) c.Name))
            Assert.Equal("String", columns.Single(Function(c) c.Name = "FIL_C_CAM_C_ALIAS").Type)
            Dim kept As New ProcedureDS(control.DataSourceInfo)
            Assert.Equal(6, kept.ReturnValues.Count)
            Assert.Equal(reportId.ToString, kept.Parameters.Single.TestValue)
        Finally
            DLReports.DeleteReport(reportId)
        End Try
    End Sub

    <Fact>
    Public Sub ProcedureSourceWithNoRowsKeepsNoColumns()
        Dim control As UI.DataSourceProcedure = NewProcedureSource()

        Assert.Null(control.TestDataSource(ParamsFor(-1)))
        Assert.Null(New ProcedureDS(control.DataSourceInfo).ReturnValues)
    End Sub

End Class
