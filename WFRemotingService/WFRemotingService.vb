' Windows service that, on start, registers remoting server types through a remoting Config
' object: first each type named in the assemblies section, then four fixed proxy types. Exceptions
' are reported through the monitoring event system instead of being thrown. A failed registration
' therefore leaves the service running with whatever types were registered before it.
Imports System.ServiceProcess
Imports System.Configuration
Imports DrataVia
Imports DrataVia.Remoting
Imports DrataVia.Monitoring
Imports DrataVia.Data
Imports DrataVia.DataMapper.Adapter

Partial Public Class WFRemotingService
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer. 
        InitializeComponent()

    End Sub

    'Service overrides dispose to clean up the component list. 
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process 
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim servicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts only this one service.
        servicesToRun = New System.ServiceProcess.ServiceBase() {New WFRemotingService}

        System.ServiceProcess.ServiceBase.Run(servicesToRun)
    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Configured types are registered before the fixed ones; the fixed registrations share
            ' one Try, so an exception in one skips the ones after it.
            LoadAssemblies()
            Dim config As New DrataVia.Remoting.Config("DrataVia/Remoting")

            config.ConfigRemotingServer(GetType(DrataVia.Data.ORMEngine.ORMProxy))

            config.ConfigRemotingServer(GetType(DrataVia.Data.DAEngine.DataAccessProxy))

            config.ConfigRemotingServer(GetType(DrataVia.DataAccess.DataAccessProxy))

            config.ConfigRemotingServer(GetType(NHibernateProxy))

        Catch ex As Exception
            LogErrorInfo(ex)
        End Try
    End Sub

    Private Sub LoadAssemblies()
        Try
            Dim section As RemotingAssembliesSection = TryCast( _
                System.Configuration.ConfigurationManager.GetSection("DrataVia/RemotingAssemblies"), _
                RemotingAssembliesSection)
            Dim config As New DrataVia.Remoting.Config("DrataVia/Remoting")
            ' A missing or differently typed section gives Nothing from TryCast, and then no
            ' configured types are loaded.
            If section IsNot Nothing Then
                Dim item As RemotingAssembly
                For Each item In section.RemotingAssemblies

                    ' Each entry has its own Try, so a bad entry is logged and the loop goes on
                    ' with the next.
                    Try
                        Dim ass As Reflection.Assembly = _
                            Reflection.Assembly.Load(item.Name)
                        config.ConfigRemotingServer( _
                            ass.GetType(item.ClassName))

                    Catch ex As Exception
                        LogErrorInfo(ex)
                    End Try

                Next
            End If

        Catch ex As Exception
            LogErrorInfo(ex)
        End Try
    End Sub

    Private Sub LogErrorInfo(ByVal exceptionInfo As System.Exception)
        Monitoring.Events.Raise(EventTypes.Error, _
                                   "Remoting Service", _
                                   exceptionInfo.ToString, _
                                    EventCodes.RemotingImportantError, _
                                    exceptionInfo)
    End Sub

    Protected Overrides Sub OnStop()
    End Sub

End Class
