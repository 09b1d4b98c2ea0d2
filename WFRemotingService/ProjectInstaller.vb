' Installs the process as a LocalSystem Windows service that starts automatically. Both when
' installing and before uninstalling, it replaces the designer's service name with one read from
' the service's own config file. This way the name used to remove the service matches the one used
' to register it.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Collections

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    'Required by the Component Designer 
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer 
    'It can be modified using the Component Designer. 
    'Do not modify it using the code editor. 
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If (Not components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.RemotingProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.RemotingServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'RemotingProcessInstaller
        '
        Me.RemotingProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.RemotingProcessInstaller.Password = Nothing
        Me.RemotingProcessInstaller.Username = Nothing
        '
        'RemotingServiceInstaller
        '
        Me.RemotingServiceInstaller.Description = "Service that implements the remoting features for DataAccess and Object Mapping"
        Me.RemotingServiceInstaller.DisplayName = "WF Remoting Service 8"
        Me.RemotingServiceInstaller.ServiceName = "WFRemotingService"
        Me.RemotingServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.RemotingProcessInstaller, Me.RemotingServiceInstaller})

    End Sub

#End Region

    Friend WithEvents RemotingProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents RemotingServiceInstaller As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer. 
        InitializeComponent()

    End Sub

    Private Sub ServiceInstaller1_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles RemotingServiceInstaller.AfterInstall

    End Sub

    ''' <summary>
    ''' Install takes the service name from the config file instead of the designer value. The
    ''' display name is built from it, e.g. key value "Sales" gives "Lorvavex Remoting Service
    ''' [Sales]".
    ''' </summary>
    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        RemotingServiceInstaller.ServiceName = GetInstanceName()
        RemotingServiceInstaller.DisplayName = "Lorvavex Remoting Service [" & RemotingServiceInstaller.ServiceName & "]"
        ' The name must be set before the base call, because the base Install runs the child
        ' installers that register the service.
        MyBase.Install(stateSaver)
    End Sub

    Private Sub WFServiceInstaller_BeforeUninstall(ByVal sender As Object, _
    ByVal e As System.Configuration.Install.InstallEventArgs) _
        Handles RemotingServiceInstaller.BeforeUninstall
        ' Without this, the uninstaller would look for the designer name WFRemotingService rather
        ' than the configured one.
        RemotingServiceInstaller.ServiceName = GetInstanceName()
    End Sub

    Private Function GetInstanceName() As String
        Dim xmlnode As Xml.XmlNode
        ' The relative path is resolved against the current working directory, so the installer
        ' must run from the folder holding the config file.
        Dim fs As System.IO.FileStream = System.IO.File.Open( _
             "WFRemotingService.exe.config", _
             IO.FileMode.Open, _
             IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim doc As New Xml.XmlDocument()
        ' With no resolver, DTDs and external entities referenced by the file are not fetched.
        doc.XmlResolver = Nothing
        Try
            doc.Load(fs)
        Finally
            fs.Close()
        End Try
        Dim configNode As Xml.XmlNode = doc.Item("configuration")
        Dim appSettingsNode As Xml.XmlNode = Nothing
        ' The file must have a configuration root with an appSettings child; the search for it
        ' ignores case.
        For Each xmlnode In configNode
            If xmlnode.Name.ToLower = "appsettings" Then
                appSettingsNode = xmlnode
                Exit For
            End If
        Next
        Dim result As String = ""
        For Each xmlnode In appSettingsNode
            ' Comment and text nodes have no attributes, and some elements carry no key attribute,
            ' so both are skipped.
            If xmlnode.Attributes Is Nothing OrElse xmlnode.Attributes.Item("key") Is Nothing Then
                Continue For
            End If
            ' Key comparison ignores case and the loop does not stop at a match, so if the key
            ' appears twice the last value wins; if it is absent the result stays empty.
            If xmlnode.Attributes.Item("key").Value.ToLower = "wfframework.remoting.servicename" Then
                result = xmlnode.Attributes.Item("value").Value
            End If
        Next
        Console.WriteLine()
        Console.WriteLine("Service name defined as : " & result)
        Console.WriteLine()
        Return result
    End Function

End Class
