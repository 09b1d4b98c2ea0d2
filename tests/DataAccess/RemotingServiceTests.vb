' Runs DAContext and DBContext in a separate AppDomain whose configuration routes data access
' through the remoting service, and checks that results and refusals come back intact.
' RemotingServiceFixture starts the service once for the test class, unless something already
' listens on its port. It kills only a process that it started itself. Each test creates the
' domain and gets a RemotingClient proxy into it. It then calls one method that returns plain
' values and unloads the domain in Finally.
Imports System.IO
Imports System.Net.Sockets
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports Xunit

Namespace DataAccess

    ''' <summary>
    ''' Starts the remoting service (WFRemotingService) under mono-service, as the README does, and stops it
    ''' after the tests of the class.
    ''' </summary>
    Public Class RemotingServiceFixture
        Implements IDisposable

        ''' <summary>
        ''' The TCP port polled to decide whether the service is up.
        ''' </summary>
        Public Const Port As Integer = 8765
        ''' <summary>
        ''' Set only when the constructor starts the service. It stays Nothing when a running
        ''' service was found, so Dispose leaves that service alone.
        ''' </summary>
        Private _Service As Process

        Public Sub New()
            If IsListening() Then Return
            ' The service binaries sit two directories above the test output, under web/bin.
            Dim bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "web", "bin"))
            ' mono-service.exe is looked for in the directory of the assembly that holds Object.
            Dim monoService As String = Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), "mono-service.exe")
            Dim lockFile As String = Path.Combine(Path.GetTempPath(), "WFRemotingService-tests.lock")
            ' Deletes any lock file left from an earlier run before the service is started with
            ' it.
            If File.Exists(lockFile) Then File.Delete(lockFile)
            Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" -l:""{1}"" -d:""{2}"" ""{3}""", monoService, lockFile, bin, Path.Combine(bin, "WFRemotingService.exe"))) With {.UseShellExecute = False}
            _Service = Process.Start(start)
            Dim waited As Integer = 0
            ' Polls every 250 ms for at most 30000 ms (120 polls), and stops early if the process
            ' exits. A timeout raises nothing here, so a service that never listens shows up as
            ' failing tests.
            While Not IsListening() AndAlso waited < 30000 AndAlso Not _Service.HasExited
                Threading.Thread.Sleep(250)
                waited += 250
            End While
        End Sub

        Private Shared Function IsListening() As Boolean
            Try
                ' The TcpClient constructor connects at once. A refused connection raises
                ' SocketException and gives False, and Using closes the probe connection.
                Using client As New TcpClient("127.0.0.1", Port)
                    Return True
                End Using
            Catch ex As SocketException
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Service IsNot Nothing AndAlso Not _Service.HasExited Then
                _Service.Kill()
                ' Waits up to 10 seconds for the killed process to end.
                _Service.WaitForExit(10000)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Runs in an AppDomain of its own whose configuration has only DrataVia/Remoting (no connection
    ''' strings), so DAContext can reach the database only through the service.
    ''' </summary>
    Public Class RemotingClient
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Called through a proxy from the test's domain. The array holds, in order: the output id,
        ''' the listed row count, the listed id, and whether DataAccessProxy is a transparent proxy.
        ''' </summary>
        Public Function AddAndList(ByVal name As String) As Object()
            Dim add As New DACommand("wfr_DACheckAdd") With {.CommandType = CommandType.StoredProcedure}
            add.Parameters.Add(New DAParameter("DAC_C_NAME", name, DATypes.Varchar))
            add.Parameters.Add(New DAParameter("DAC_N_ID", DATypes.Int32) With {.Direction = ParameterDirection.Output})
            DAContext.ExecuteNonQuery("WFFramework", add)

            Dim list As New DACommand("wfr_DACheckList") With {.CommandType = CommandType.StoredProcedure}
            list.Parameters.Add(New DAParameter("NAME_PREFIX", name, DATypes.Varchar))
            list.Parameters.Add(New DAParameter("TOTAL", DATypes.Int32) With {.Direction = ParameterDirection.Output})
            Dim table As DataTable = DAContext.ExecuteDataTable("WFFramework", list)

            ' A transparent proxy shows that the data access object lives in the service rather
            ' than in this domain.
            Dim remote As Boolean = Runtime.Remoting.RemotingServices.IsTransparentProxy(New DataAccessProxy())
            Return New Object() {add.Parameters("DAC_N_ID").Value, table.Rows.Count, table.Rows(0)("DAC_N_ID"), remote}
        End Function

        ''' <summary>Adds a user, then a second one with the same login, through the data mapper (DBContext).</summary>
        Public Function RefusedTwin(ByVal login As String) As String()
            DrataVia.DataMapper.DBContext.AddItem(New DrataVia.Objects.User With {.Login = login, .FullName = "Remoting", .Password = "pwd-" & login, .IsApproved = True})
            Try
                DrataVia.DataMapper.DBContext.AddItem(New DrataVia.Objects.User With {.Login = login, .FullName = "Twin"})
            Catch refused As DrataVia.DataMapper.UniqueException
                ' The exception's property name and message are returned as strings. A result of
                ' Nothing means the twin was not refused.
                Return New String() {refused.PropertyName, refused.Message}
            End Try
            Return Nothing
        End Function
    End Class

    Public Class RemotingServiceTests
        Implements IClassFixture(Of RemotingServiceFixture)

        <Fact>
        Public Sub ClientConfiguredThroughDrataViaRemotingRunsCommandsThroughTheService()
            Dim setup As New AppDomainSetup With {
                .ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                .ConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RemotingClient.config")}
            ' The domain shares this assembly's base directory but uses RemotingClient.config as
            ' its configuration.
            Dim domain As AppDomain = AppDomain.CreateDomain("RemotingClient", Nothing, setup)
            Try
                ' CreateInstanceAndUnwrap builds the client inside the new domain and returns a
                ' proxy to it.
                Dim client As RemotingClient = CType(domain.CreateInstanceAndUnwrap(GetType(RemotingClient).Assembly.FullName, GetType(RemotingClient).FullName), RemotingClient)
                Dim result As Object() = client.AddAndList("rm-" & Guid.NewGuid().ToString("N"))
                Assert.True(CInt(result(0)) > 0)
                Assert.Equal(1, CInt(result(1)))
                ' The id from the output parameter must match the id of the listed row.
                Assert.Equal(CInt(result(0)), CInt(result(2)))
                ' True only when the data access object was a remoting proxy.
                Assert.True(CBool(result(3)))
            Finally
                AppDomain.Unload(domain)
            End Try
        End Sub

        <Fact>
        Public Sub DataMapperRefusalKeepsItsPropertyAndMessageThroughTheService()
            Dim setup As New AppDomainSetup With {
                .ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                .ConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RemotingClient.config")}
            Dim domain As AppDomain = AppDomain.CreateDomain("RemotingClient", Nothing, setup)
            ' "rmu" plus 10 hex digits of a new GUID.
            Dim login As String = "rmu" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Try
                Dim client As RemotingClient = CType(domain.CreateInstanceAndUnwrap(GetType(RemotingClient).Assembly.FullName, GetType(RemotingClient).FullName), RemotingClient)
                Dim refused As String() = client.RefusedTwin(login)
                Assert.NotNull(refused)
                Assert.Equal("Login", refused(0))
                Assert.Contains("already in use for property [Login]", refused(1))
            Finally
                AppDomain.Unload(domain)
                ' Cleanup runs in the test's own domain after the unload. It reads with NoCache
                ' and deletes the user only if the client added it.
                Dim user As DrataVia.Objects.User = DrataVia.DataMapper.DBContext.FindItem(Of DrataVia.Objects.User)("Login", login, Cache:=DrataVia.Library.CacheManagement.CacheType.NoCache)
                If user IsNot Nothing Then DrataVia.DataMapper.DBContext.DeleteItem(user)
            End Try
        End Sub
    End Class

End Namespace
