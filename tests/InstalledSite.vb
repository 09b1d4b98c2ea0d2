Imports System.IO
Imports System.Reflection
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: Xunit.TestFramework("Tests.InstalledSite", "Tests")>

''' <summary>
''' The tests' database is what a new install has after the program's own setup: before the first test, where
''' db/load.sh left the schema only, the setup console's Setup (Vazio) runs over it, on a copy of web/ in setup mode
''' (SiteHost.CopyOfWeb), as a new site's administrator runs it: the setup's content (its administrator, the
''' administration's menu), the containers and the modules. A database that the setup already filled is left as it is.
''' </summary>
Public Class InstalledSite
    Inherits XunitTestFramework

    Public Sub New(sink As IMessageSink)
        MyBase.New(sink)
    End Sub

    Protected Overrides Function CreateExecutor(assemblyName As AssemblyName) As ITestFrameworkExecutor
        If Not IsInstalled() Then
            ' a new install has no exported pages: those of an earlier database (PAGE<id>.aspx) would stand for this one's
            Dim pages As String = Path.Combine(SiteHost.WebFolder, "WFContent", "Pages")
            If Directory.Exists(pages) Then Array.ForEach(Directory.GetFiles(pages, "PAGE*.aspx"), AddressOf File.Delete)
            Dim site As SiteHost = SiteHost.Over(SiteHost.CopyOfWeb("installed-site", True, "dratavia"))
            site.Listen()
            Dim console As Browser = New Browser(site:=site).Open("Configuration.aspx").Click("btnsetup").Click("btnEmpty")
            If Not IsInstalled() Then Throw New InvalidOperationException("The setup did not install the site: " & console.Text)
        End If
        Return MyBase.CreateExecutor(assemblyName)
    End Function

    Private Shared Function IsInstalled() As Boolean
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(UsersTest).TypeHandle)
        Dim command As New DACommand With {.CommandText = "SELECT (SELECT COUNT(*) FROM WPCNT_CONTAINER) * (SELECT COUNT(*) FROM WFMEN_MENU WHERE MEN_C_ALIAS = 'admin')"}
        Return CLng(DAContext.ExecuteScalar("WFFramework", command, "")) > 0
    End Function

End Class
