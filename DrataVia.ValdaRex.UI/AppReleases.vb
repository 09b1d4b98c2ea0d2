' Builds a system information page that lists each DLL in the site's bin folder in a Telerik grid,
' shows the license holder, server and expiry, and reports the version and release mode of five
' product assemblies and the version of up to three databases. OnInit sets captions only on the
' first request but rebuilds all content on every request, so the grid is bound again before the
' export click handler runs. Each section sits in its own Try block, so a failure in one leaves
' the others filled. GetProductRelease and GetDbData produce label text, and ProductReleaseInfo
' carries one assembly's result.
Imports DrataVia.BaseProviders

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Telerik.Web.UI

Imports DrataVia.WebControls
Imports DrataVia.ValdaRex.Management

Public Class AppReleases
    Inherits Page

    ''' <summary>
    ''' Read-only snapshot of one product assembly: its file version string and private part, the
    ''' release mode worked out by GetProductRelease, and the display name and key passed in by the
    ''' caller.
    ''' </summary>
    Private Structure ProductReleaseInfo
        Public Sub New(ByVal version As FileVersionInfo, ByVal mode As String, ByVal product As String, ByVal key As String)
            ' Me.New() runs the structure's default initialization, so every field has a value
            ' before the assignments below.
            Me.New()
            Me._Mode = mode
            Me._Revision = version.FilePrivatePart
            Me._Version = version.FileVersion
            Me._Product = product
            Me._Key = key
        End Sub
        Private _Revision As Integer
        Private _Mode As String
        Private _Version As String
        Private _Product As String
        Private _Key As String
        Public ReadOnly Property Revision() As Integer
            Get
                Return Me._Revision
            End Get
        End Property
        Public ReadOnly Property Mode() As String
            Get
                Return Me._Mode
            End Get
        End Property
        Public ReadOnly Property Version() As String
            Get
                Return Me._Version
            End Get
        End Property
        Public ReadOnly Property Product() As String
            Get
                Return Me._Product
            End Get
        End Property
        Public ReadOnly Property Key() As String
            Get
                Return Me._Key
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' WithEvents on lnkExport is what lets imgExport_Click attach to it through a Handles clause.
    ''' </summary>
    Protected WithEvents lnkExport As System.Web.UI.WebControls.LinkButton
    Protected WithEvents regitradolabel As System.Web.UI.WebControls.Label
    Protected WithEvents registradoinfo As System.Web.UI.WebControls.Label
    Protected WithEvents servidorlabel As System.Web.UI.WebControls.Label
    Protected WithEvents servidorinfo As System.Web.UI.WebControls.Label
    Protected WithEvents expiracaolicensalabel As System.Web.UI.WebControls.Label
    Protected WithEvents expiracaolicensainfo As System.Web.UI.WebControls.Label
    Protected WithEvents formsmobilelabel As System.Web.UI.WebControls.Label
    Protected WithEvents formsmobileinfo As System.Web.UI.WebControls.Label
    Protected WithEvents frameworklabel As System.Web.UI.WebControls.Label
    Protected WithEvents frameworkinfo As System.Web.UI.WebControls.Label
    Protected WithEvents formslabel As System.Web.UI.WebControls.Label
    Protected WithEvents formsinfo As System.Web.UI.WebControls.Label
    Protected WithEvents processolabel As System.Web.UI.WebControls.Label
    Protected WithEvents processoinfo As System.Web.UI.WebControls.Label
    Protected WithEvents contentlabel As System.Web.UI.WebControls.Label
    Protected WithEvents contentinfo As System.Web.UI.WebControls.Label
    Protected WithEvents databaselabelFramework As System.Web.UI.WebControls.Label
    Protected WithEvents databaseinfoFramework As System.Web.UI.WebControls.Label
    Protected WithEvents databaselabelForms As System.Web.UI.WebControls.Label
    Protected WithEvents databaseinfoForms As System.Web.UI.WebControls.Label
    Protected WithEvents databaselabelMobile As System.Web.UI.WebControls.Label
    Protected WithEvents databaseinfoMobile As System.Web.UI.WebControls.Label
    Protected WithEvents abrirdetalhes As System.Web.UI.WebControls.Label
    Protected WithEvents fechardetalhes As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' TrataRegionalization sets headers on columns 0 to 5 by index, so the grid must define at
    ''' least six columns in that order.
    ''' </summary>
    Protected WithEvents grdApps As Telerik.Web.UI.RadGrid

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' Captions are set only on the first request, whereas MontaConteudo runs on every request,
        ' postbacks included.
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        MontaConteudo()
    End Sub

    Private Sub TrataRegionalization()

        Me.lnkExport.Text = Globalization.Glossary.GetText("export", Nothing)
        Page.Title = Globalization.Glossary.GetText("system", Nothing)

        ' Field captions get a colon appended here, so a lookup returning Server becomes
        ' 'Server:'.
        regitradolabel.Text = String.Format("{0}:", MngGlossary.GetText("registeredto"))
        servidorlabel.Text = String.Format("{0}:", MngGlossary.GetText("server"))
        expiracaolicensalabel.Text = String.Format("{0}:", MngGlossary.GetText("licenseexpiration"))
        abrirdetalhes.Text = MngGlossary.GetText("seedetails")
        fechardetalhes.Text = MngGlossary.GetText("closedetails")

        grdApps.Columns(0).HeaderText = Globalization.Glossary.GetText("name", Nothing)
        grdApps.Columns(1).HeaderText = Globalization.Glossary.GetText("description", Nothing)
        grdApps.Columns(2).HeaderText = MngGlossary.GetText("company")
        grdApps.Columns(3).HeaderText = MngGlossary.GetText("productname")
        grdApps.Columns(4).HeaderText = MngGlossary.GetText("fileversion")
        grdApps.Columns(5).HeaderText = MngGlossary.GetText("productversion")

    End Sub

    Private Sub MontaConteudo()
        Dim releaseInfo As ProductReleaseInfo
        Dim assemblies As New List(Of FileVersionInfo)

        Try
            ' Library.Folders.List returns a DataView of the *.dll files. Column 0 of each row is
            ' joined to the bin path to read that file's version resource. If a read fails midway,
            ' the files already added are still bound below.
            Dim dv As System.Data.DataView = Library.Folders.List(Settings.AppSettings.Paths.RootPhysical & "bin\", "*.dll")
            For i As Integer = 0 To dv.Count - 1
                assemblies.Add(FileVersionInfo.GetVersionInfo(Settings.AppSettings.Paths.RootPhysical & "bin\" & dv(i)(0)))
            Next
        Catch ex As Exception
            ' it's just a bin directory version
            ' try is mandatory because wf-framework have no bin folder :P
        End Try

        ' When the bin folder can't be read, an empty list is bound, which leaves the grid with no
        ' rows and makes the export click do nothing.
        grdApps.DataSource = assemblies
        grdApps.DataBind()

        releaseInfo = Nothing
        Dim releaseMode As String = String.Empty

        Try

            ' License errors are swallowed, leaving the three license labels with whatever text
            ' they already had.
            Dim license = SELVILOR.License.Manager.GetLicenseInfo()
            Dim infoDate As String
            ' Expiry is formatted with the glossary's date pattern. A license without an expiry
            ' shows the literal NOEXPIRE.
            If license.Expiration.HasValue Then
                infoDate = license.Expiration.Value.ToString(Globalization.Glossary.GetText("dateformat", Nothing))
            Else
                infoDate = "NOEXPIRE"
            End If

            Me.registradoinfo.Text = license.Customer
            Me.servidorinfo.Text = license.ServerName
            Me.expiracaolicensainfo.Text = infoDate

        Catch ex As Exception
        End Try


        Try

            releaseInfo = GetProductRelease("WF.Alvitix.Objects", "Forms Mobile", "alvitix alvitix-mobile").Value

            If Not String.IsNullOrWhiteSpace(releaseInfo.Mode) Then
                releaseMode = String.Format("({0})", releaseInfo.Mode)
            Else
                releaseMode = String.Empty
            End If

            Me.formsmobilelabel.Text = String.Format("{0}:", releaseInfo.Product)
            Me.formsmobileinfo.Text = String.Format("{0} {1}", releaseInfo.Version, releaseMode)

        Catch ex As Exception
            Me.formsmobilelabel.Text = "Forms Mobile:"
            Me.formsmobileinfo.Text = "Erro ao ler o assembly"
        End Try

        Try

            ' Same pattern as above. Each block sets releaseMode in both branches, so no mode
            ' carries over from the previous product.
            releaseInfo = GetProductRelease("DrataVia.Library", "Framework", "zallavan").Value

            If Not String.IsNullOrWhiteSpace(releaseInfo.Mode) Then
                releaseMode = String.Format("({0})", releaseInfo.Mode)
            Else
                releaseMode = String.Empty
            End If

            Me.frameworklabel.Text = String.Format("{0}:", releaseInfo.Product)
            Me.frameworkinfo.Text = String.Format("{0} {1}", releaseInfo.Version, releaseMode)

        Catch ex As Exception
            Me.frameworklabel.Text = "Framework:"
            Me.frameworkinfo.Text = "Erro ao ler o assembly"
        End Try

        Try

            releaseInfo = GetProductRelease("DrataVia.SelbeRa.Structs", "Forms", "alvitix").Value

            If Not String.IsNullOrWhiteSpace(releaseInfo.Mode) Then
                releaseMode = String.Format("({0})", releaseInfo.Mode)
            Else
                releaseMode = String.Empty
            End If

            Me.formslabel.Text = String.Format("{0}:", releaseInfo.Product)
            Me.formsinfo.Text = String.Format("{0} {1}", releaseInfo.Version, releaseMode)

        Catch ex As Exception
            Me.formslabel.Text = "Forms:"
            Me.formsinfo.Text = "Erro ao ler o assembly"
        End Try

        Try

            releaseInfo = GetProductRelease("DrataVia.WFWorkflow.Services", "Process", "lorvavex").Value

            If Not String.IsNullOrWhiteSpace(releaseInfo.Mode) Then
                releaseMode = String.Format("({0})", releaseInfo.Mode)
            Else
                releaseMode = String.Empty
            End If

            Me.processolabel.Text = String.Format("{0}:", releaseInfo.Product)
            Me.processoinfo.Text = String.Format("{0} {1}", releaseInfo.Version, releaseMode)

        Catch ex As Exception
            Me.processolabel.Text = "Process:"
            Me.processoinfo.Text = "Erro ao ler o assembly"
        End Try

        Try

            releaseInfo = GetProductRelease("DrataVia.ValdaRex.PortalCore", "Content", "kingu").Value

            If Not String.IsNullOrWhiteSpace(releaseInfo.Mode) Then
                releaseMode = String.Format("({0})", releaseInfo.Mode)
            Else
                releaseMode = String.Empty
            End If

            Me.contentlabel.Text = String.Format("{0}:", releaseInfo.Product)
            Me.contentinfo.Text = String.Format("{0} {1}", releaseInfo.Version, releaseMode)

        Catch ex As Exception
            Me.contentlabel.Text = "Content:"
            Me.contentinfo.Text = "Erro ao ler o assembly"
        End Try

        Try
            ' Database errors are swallowed both here and inside TryGetDatabasesVersionAndDate, so
            ' the database labels simply stay as they were.
            TryGetDatabasesVersionAndDate()
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Export only runs when the grid has rows. It has them on postback because MontaConteudo
        ' rebound the grid during OnInit.
        If grdApps.Items.Count > 0 Then
            Me.grdApps.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Shared Function GetProductRelease(ByVal libraryName As String, ByVal name As String, ByVal key As String) As ProductReleaseInfo?
        ' The path comes from MapPath of ~/bin, not from the RootPhysical path used for the grid
        ' list, so the DLL must sit in the web application's own bin folder.
        Dim fullFileName = HttpContext.Current.Server.MapPath(String.Format("~/bin/{0}.dll", libraryName))
        If Library.Files.FileExists(fullFileName) Then
            Dim info = FileVersionInfo.GetVersionInfo(fullFileName)
            Dim mode = String.Empty
            ' A mode is only computed when CompanyName is exactly WF or Lorvavex; Equals here is
            ' case-sensitive, and any other company yields an empty mode.
            If info.CompanyName.Equals("WF") OrElse info.CompanyName.Equals("Lorvavex") Then
                ' Alpha is checked first: build part 65535 or 'Alpha' in ProductVersion. Otherwise
                ' the mode is Beta if ProductVersion says 'Beta' or contains neither '!v09' nor
                ' 'master'. For example, '5.1.0+master' gives no mode and '5.1.0-feature' gives
                ' Beta.
                If info.FileBuildPart = 65535 OrElse info.ProductVersion.Contains("Alpha") Then
                    mode = "Alpha"
                ElseIf info.ProductVersion.Contains("Beta") OrElse
                       Not (info.ProductVersion.Contains("!v09") OrElse
                            info.ProductVersion.Contains("master")) Then
                    mode = "Beta"
                End If
            End If
            Return New ProductReleaseInfo(info, mode, name, key)
        End If
        ' Nothing here becomes an empty ProductReleaseInfo?, which callers notice through the
        ' exception that .Value then throws.
        Return Nothing
    End Function

    Private Sub TryGetDatabasesVersionAndDate()
        Try

            ' The list is shared across the three calls. When two connection names resolve to the
            ' same database, only the first pair of labels is filled and the later pair keeps its
            ' existing text.
            Dim dbs As New List(Of String)

            GetDbData("WFFramework", dbs, Me.databaselabelFramework, Me.databaseinfoFramework)
            GetDbData("SelbeRa", dbs, Me.databaselabelForms, Me.databaseinfoForms)
            GetDbData("AlvitixMobile", dbs, Me.databaselabelMobile, Me.databaseinfoMobile)

        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub GetDbData(ByVal connection As String, ByVal dbs As IList(Of String), ByVal lblName As Label, ByVal lblValue As Label)
        Dim daCmd As New DrataVia.DataAccess.Controls.DACommand With {
            .CommandText = "select db_name()"
        }
        Dim version As String = Nothing
        Dim versionDate As Nullable(Of DateTimeOffset)
        ' db_name() returns the name of the database the named connection points at. A blank name,
        ' or one already in dbs, skips the labels entirely.
        Dim dbName As String = DrataVia.DataAccess.DAContext.ExecuteScalar(connection, daCmd, "")

        If Not String.IsNullOrWhiteSpace(dbName) AndAlso Not dbs.Contains(dbName) Then
            dbs.Add(dbName)

            GetDbVersion(connection, version, versionDate)

            lblName.Text = String.Format("Database '{0}': ", dbName)
            ' Trim drops the trailing space when no date was read, so a version alone shows as,
            ' for example, '3.4.0'.
            lblValue.Text = String.Format("{0} {1}", version, If(versionDate.HasValue, versionDate.ToString, String.Empty)).Trim()
        End If
    End Sub

    Public Shared Sub GetDbVersion(ByVal connection As String, ByRef version As String, ByRef versionDate As Nullable(Of DateTimeOffset))
        ' In SQL Server, class = 0 selects database-level extended properties, so Version and
        ' VersionDate must be set on the database itself for these queries to return anything.
        Dim versionCmd = "select cast(value as varchar(50)) name from sys.extended_properties where class = 0 and name = 'Version'"
        Dim versionDateCmd = "select cast(value as datetimeoffset) name from sys.extended_properties where class = 0 and name = 'VersionDate'"
        Dim daCmd As New DrataVia.DataAccess.Controls.DACommand With {
            .CommandText = versionCmd
        }

        version = DrataVia.DataAccess.DAContext.ExecuteScalar(connection, daCmd, "")
        ' The same command object is reused with new text, so both queries run against the same
        ' named connection.
        daCmd.CommandText = versionDateCmd
        versionDate = DrataVia.DataAccess.DAContext.ExecuteScalar(connection, daCmd, "")
    End Sub

End Class
