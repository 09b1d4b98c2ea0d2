' Runs DAContext commands against the "WFFramework" database. They use the stored procedures
' wfr_DACheckAdd and wfr_DACheckList, plus plain SQL on WFDAC_CHECKITEM. Each test uses a
' GUID-based prefix and counts only rows whose name starts with it, so rows from other tests or
' runs do not change the numbers. Transaction tests follow the order StartSession,
' BeginTransaction, commands, Commit or Rollback, with DestroySession in Finally. Other tests
' cover type mapping, the older DrataVia.Data.DataAccess layer, failing commands and picking a
' result table by index.
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports Xunit

Namespace DataAccess

    ''' <summary>
    ''' DAContext against the MariaDB database of db/ (connection alias "WFFramework", MySQL provider).
    ''' </summary>
    Public Class DAContextTests
        Private Const ConnectionAlias As String = "WFFramework"

        ''' <summary>
        ''' Builds a new command on each call, because the output parameter DAC_N_ID receives the
        ''' new row's id and is read back from that same command object.
        ''' </summary>
        Private Shared Function AddCommand(ByVal name As String) As DACommand
            Dim cmd As New DACommand("wfr_DACheckAdd") With {.CommandType = CommandType.StoredProcedure}
            cmd.Parameters.Add(New DAParameter("DAC_C_NAME", name, DATypes.Varchar))
            cmd.Parameters.Add(New DAParameter("DAC_N_ID", DATypes.Int32) With {.Direction = ParameterDirection.Output})
            Return cmd
        End Function

        Private Shared Function CountItems(ByVal prefix As String) As Integer
            ' The parameter is added as NAME and is referenced as @NAME in the SQL text.
            Dim cmd As New DACommand("SELECT COUNT(*) FROM WFDAC_CHECKITEM WHERE DAC_C_NAME LIKE @NAME")
            cmd.Parameters.Add(New DAParameter("NAME", prefix & "%", DATypes.Varchar))
            ' The count comes back as an Object and is converted with CInt.
            Return CInt(DAContext.ExecuteScalar(ConnectionAlias, cmd))
        End Function

        <Fact>
        Public Sub StoredProcedureWithInputAndOutputParameters()
            Dim prefix As String = "sp-" & Guid.NewGuid().ToString("N")
            Dim add As DACommand = AddCommand(prefix & "-a")

            DAContext.ExecuteNonQuery(ConnectionAlias, add)
            ' The output value is on the command once ExecuteNonQuery returns.
            Dim newId As Integer = CInt(add.Parameters("DAC_N_ID").Value)
            Assert.True(newId > 0)

            Dim list As New DACommand("wfr_DACheckList") With {.CommandType = CommandType.StoredProcedure}
            list.Parameters.Add(New DAParameter("NAME_PREFIX", prefix, DATypes.Varchar))
            list.Parameters.Add(New DAParameter("TOTAL", DATypes.Int32) With {.Direction = ParameterDirection.Output})
            Dim table As DataTable = DAContext.ExecuteDataTable(ConnectionAlias, list)

            ' The prefix belongs to this test only, so exactly one row matches it.
            Assert.Equal(1, table.Rows.Count)
            Assert.Equal(newId, CInt(table.Rows(0)("DAC_N_ID")))
            Assert.Equal(prefix & "-a", CStr(table.Rows(0)("DAC_C_NAME")))
        End Sub

        <Fact>
        Public Sub ProcedureParameterLeftOutIsPassedAsNull()
            Dim prefix As String = "np-" & Guid.NewGuid().ToString("N")
            DAContext.ExecuteNonQuery(ConnectionAlias, AddCommand(prefix))

            Dim list As New DACommand("wfr_DACheckList") With {.CommandType = CommandType.StoredProcedure}
            list.Parameters.Add(New DAParameter("NAME_PREFIX", prefix, DATypes.Varchar))
            ' TOTAL is left out here, yet the procedure still runs and lists the one row.
            Dim table As DataTable = DAContext.ExecuteDataTable(ConnectionAlias, list)

            Assert.Equal(1, table.Rows.Count)
        End Sub

        <Fact>
        Public Sub RolledBackSessionLeavesNothingCommittedSessionKeepsRows()
            Dim prefix As String = "tr-" & Guid.NewGuid().ToString("N")

            Dim rolledBack As String = DAContext.ControlTransaction.StartSession(ConnectionAlias)
            Try
                DAContext.ControlTransaction.BeginTransaction(rolledBack)
                DAContext.ControlTransaction.ExecuteNonQuery(AddCommand(prefix & "-1"), rolledBack)
                DAContext.ControlTransaction.ExecuteNonQuery(AddCommand(prefix & "-2"), rolledBack)
                DAContext.ControlTransaction.RollbackTransaction(rolledBack)
            Finally
                DAContext.ControlTransaction.DestroySession(rolledBack)
            End Try
            ' After the rollback neither insert remains. The committed session below uses the same
            ' names, so it must give exactly 2.
            Assert.Equal(0, CountItems(prefix))

            Dim committed As String = DAContext.ControlTransaction.StartSession(ConnectionAlias)
            Try
                DAContext.ControlTransaction.BeginTransaction(committed)
                DAContext.ControlTransaction.ExecuteNonQuery(AddCommand(prefix & "-1"), committed)
                DAContext.ControlTransaction.ExecuteNonQuery(AddCommand(prefix & "-2"), committed)
                DAContext.ControlTransaction.CommitTransaction(committed)
            Finally
                DAContext.ControlTransaction.DestroySession(committed)
            End Try
            Assert.Equal(2, CountItems(prefix))
        End Sub

        <Fact>
        Public Sub SessionClosedWithOpenTransactionIsRolledBack()
            Dim prefix As String = "cl-" & Guid.NewGuid().ToString("N")

            Dim session As String = DAContext.ControlTransaction.StartSession(ConnectionAlias)
            DAContext.ControlTransaction.BeginTransaction(session)
            DAContext.ControlTransaction.ExecuteNonQuery(AddCommand(prefix), session)
            ' DestroySession is called with no commit or rollback. The count of 0 shows that the
            ' open transaction was rolled back.
            DAContext.ControlTransaction.DestroySession(session)

            Assert.Equal(0, CountItems(prefix))
        End Sub

        <Fact>
        Public Sub NativeTypesMapThroughTheSessionProvider()
            ' Native type names match regardless of case: "varchar" and "BIGINT" both map.
            Assert.Equal(DATypes.Varchar, DAContext.GetDAType(ConnectionAlias, "varchar"))
            Assert.Equal(DATypes.Int64, DAContext.GetDAType(ConnectionAlias, "BIGINT"))
            ' An unknown name is reported, not thrown: the proxy falls back to Boolean.
            Assert.Equal(DATypes.Boolean, DAContext.GetDAType(ConnectionAlias, "geometry"))
        End Sub

        <Fact>
        Public Sub OldDataLayerRunsThroughTheSameProviders()
            Dim prefix As String = "old-" & Guid.NewGuid().ToString("N")
            Dim da As New DrataVia.Data.DataAccess()
            Dim session As String = da.StartSession(ConnectionAlias)
            Try
                Dim add As DACommand = AddCommand(prefix)
                ' The old layer returns 1 for the one row the procedure inserted, and it fills the
                ' output parameter the same way.
                Assert.Equal(1, da.ExecuteNonQuery(add, session))
                Assert.True(CInt(add.Parameters("DAC_N_ID").Value) > 0)
                ' The old layer reports a failing command as -1 instead of throwing.
                Assert.Equal(-1, da.ExecuteNonQuery(New DACommand("DELETE FROM WFDAC_NO_SUCH_TABLE"), session))
                ' A batch that fails after its first result gives an empty DataSet, not that first table.
                Assert.Equal(0, da.ExecuteDataSet(New DACommand("SELECT 1 AS FIRST_TABLE; SELECT * FROM WFDAC_NO_SUCH_TABLE"), session).Tables.Count)
            Finally
                ' The session is closed in Finally. No transaction was begun, so the insert is
                ' still counted afterwards.
                da.Close(session)
            End Try
            Assert.Equal(1, CountItems(prefix))
        End Sub

        <Fact>
        Public Sub FailingCommandIsRaisedToTheCaller()
            Dim cmd As New DACommand("SELECT * FROM WFDAC_NO_SUCH_TABLE")
            ' ThrowsAny accepts any exception type, and only the message naming the missing table
            ' is checked.
            Assert.Contains("WFDAC_NO_SUCH_TABLE", Assert.ThrowsAny(Of Exception)(Sub() DAContext.ExecuteDataTable(ConnectionAlias, cmd)).Message)
        End Sub

        <Fact>
        Public Sub DataTableByIndexIsTheRequestedResultTable()
            ' two result tables in one batch: the index picks the second
            Dim cmd As New DACommand("SELECT 1 AS FIRST_TABLE; SELECT 2 AS SECOND_TABLE")
            ' The index is a Short and is zero-based, so 1 picks the table of the second SELECT.
            Dim table As DataTable = DAContext.ExecuteDataTable(ConnectionAlias, cmd, CShort(1))

            Assert.True(table.Columns.Contains("SECOND_TABLE"))
            Assert.Equal(2, CInt(table.Rows(0)("SECOND_TABLE")))
        End Sub

    End Class

End Namespace
