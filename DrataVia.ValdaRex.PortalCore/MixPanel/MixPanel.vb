' Provides pluggable providers that produce script object literals for named events, a manager
' that finds them by composition, and a module of related settings. ProviderManager builds one
' shared MPProviders instance the first time the class is used. Its constructor imports every
' ProviderBase export from the catalog that MEFHelper.BinCatalog builds for this assembly's
' directory. GetProvider then filters these providers by Enabled, category and event name,
' ignoring case. LicenseInfoProvider is one such provider: for its page-load event it gathers
' license fields, user counts, assembly file versions and database names and versions into a
' single object literal.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection

Namespace MixPanel
Public Class LicenseInfoProvider
  Inherits DrataVia.ValdaRex.PortalCore.MixPanel.ProviderBase

  ''' <summary>
  ''' GetProvider matches on these three values: this provider is returned only for its
  ''' EventCategory with the "PageLoad" event name, compared ignoring case.
  ''' </summary>
  Public Overrides ReadOnly Property ProviderName As String
    Get
      Return "LicenseInfo"
    End Get
  End Property

  Public Overrides ReadOnly Property EventCategory As String
    Get
      Return "Lorvavex.Pages"
    End Get
  End Property

  Public Overrides ReadOnly Property EventName As String
    Get
      Return "PageLoad"
    End Get
  End Property

  ''' <summary>
  ''' Each field line ends with a comma and productName comes last without one, so the braces close
  ''' a complete literal. Any exception is logged and Nothing is returned.
  ''' </summary>
  Public Overrides Function GetEventScript(eventObject As Object) As String
    Try
      Dim Lic As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo()
      Dim sb As New Text.StringBuilder("{")
      sb.AppendLine(String.Format("customer:'{0}',", Lic.Customer))
      sb.AppendLine(String.Format("serverName:'{0}',", Lic.ServerName))
      sb.AppendLine(String.Format("alias:'{0}',", Lic.Alias))
      sb.AppendLine(String.Format("identifier:'{0}',", Library.Settings.GetSetting(Of String)("Lorvavex.LicenseToken", "NOTSET")))
      ' autoUpdate is 'enabled' only when the lower-cased license-service setting equals one fixed
      ' address. Any other value, including the "NOTSET" default, gives 'disabled'.
      If (Library.Settings.GetSetting(Of String)("Lorvavex.LicenseService", "NOTSET").ToLower.Equals("https://license.example/licenseserver.asmx")) Then
        sb.AppendLine(String.Format("autoUpdate:'enabled',"))
      Else
        sb.AppendLine(String.Format("autoUpdate: 'disabled',"))
      End If
      ' Enum.ToObject boxes the stored value as the enum type, so the member name is written, or
      ' the number if no member matches.
      sb.AppendLine(String.Format("licenseType: '{0}',", SELVILOR.License.Constantes.LicenseTypes.ToObject(GetType(SELVILOR.License.Constantes.LicenseTypes), Lic.LicenseType)))
      sb.AppendLine(String.Format("licenseStatus: '{0}',", SELVILOR.License.Constantes.LicenseStatusValues.ToObject(GetType(SELVILOR.License.Constantes.LicenseStatusValues), Lic.Status)))
      sb.AppendLine(String.Format("licensedUsers:'{0}',", AccessManagement.UserLicense.GetLicendedUsers()))
      ' activeUsers is written without quotes, so it appears as a number, unlike the other counts.
      sb.AppendLine(String.Format("activeUsers:{0},", AccessManagement.UserLicense.GetExistingCount()))
      sb.AppendLine(String.Format("processActivationLimit:'{0}',", AccessManagement.UserLicense.GetProcessActivationLimit()))
      ' The expiration date is formatted with the current culture's default DateTime format; a
      ' missing date gives 'NOEXPIRE'.
      If (Lic.Expiration.HasValue) Then
        sb.AppendLine(String.Format("licenseExpiration:'{0}',", Lic.Expiration.Value))
      Else
        sb.AppendLine(String.Format("licenseExpiration:'NOEXPIRE',"))
      End If

      Dim ver As ProductReleaseInfo

      ver = GetProductRelease("DrataVia.Library", "Framework", "zallavan")
      If (ver IsNot Nothing) Then sb.AppendLine(String.Format("{0}:'{1} {2}',", ver.Product, ver.Version, ver.Mode))

      ver = GetProductRelease("DrataVia.ValdaRex.PortalCore", "Content", "kingu")
      If (ver IsNot Nothing) Then sb.AppendLine(String.Format("{0}:'{1} {2}',", ver.Product, ver.Version, ver.Mode))

      ver = GetProductRelease("DrataVia.SelbeRa.Structs", "Forms", "alvitix")
      If (ver IsNot Nothing) Then sb.AppendLine(String.Format("{0}:'{1} {2}',", ver.Product, ver.Version, ver.Mode))

      ver = GetProductRelease("DrataVia.WFWorkflow.Services", "Workflow", "lorvavex")
      If (ver IsNot Nothing) Then sb.AppendLine(String.Format("{0}:'{1} {2}',", ver.Product, ver.Version, ver.Mode))

      ' Databases are numbered from 1 in dictionary order. db1Use holds the connection name or
      ' names, and db1Version holds "version | date" or "N/A".
      Dim dbs As Dictionary(Of String, String) = GetDBs()
      If (dbs IsNot Nothing AndAlso dbs.Any) Then
        Dim idx As Integer = 1
        For Each key As String In dbs.Keys
          Dim dbVersion As String = GetDBVersion(dbs(key))
          If (String.IsNullOrWhiteSpace(dbVersion)) Then dbVersion = "N/A"
          sb.AppendLine(String.Format("db{0}Use:'{1}',", idx, dbs(key)))
          sb.AppendLine(String.Format("db{0}Version:'{1}',", idx, dbVersion))
          idx += 1
        Next
      End If
      sb.Append("productName:'Lorvavex'")
      sb.Append("}")
      Return (sb.ToString)
    Catch ex As Exception
      Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MixPanel.LicenseInfoProvider", ex.ToString, Monitoring.EventCodes.MixPanel, Nothing)
      Return Nothing
    End Try
  End Function

  Private Function GetProductRelease(libraryName As String, name As String, key As String) As ProductReleaseInfo
    Try
      ' The path resolves to the web application's bin folder, for example
      ' ~/bin/DrataVia.Library.dll.
      Dim fileName As String = System.Web.HttpContext.Current.Server.MapPath(String.Format("~/bin/{0}.dll", libraryName))
      If Library.Files.FileExists(fileName) Then
        Dim fVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fileName)
        Dim branch As String = String.Empty
        ' A branch is set only for two fixed CompanyName values. Build part 65535 or "Alpha" in
        ' ProductVersion gives Alpha. Otherwise Beta applies when ProductVersion contains "Beta",
        ' or contains neither "!v09" nor "master". With build 12, "1.0-master" gives an empty mode
        ' and "1.0" gives Beta.
        If (fVersionInfo.CompanyName.Equals("WF") OrElse fVersionInfo.CompanyName.Equals("Lorvavex")) Then
          If (fVersionInfo.FileBuildPart = 65535 OrElse fVersionInfo.ProductVersion.Contains("Alpha")) Then
            branch = "Alpha"
          Else
            If (fVersionInfo.ProductVersion.Contains("Beta") OrElse (Not fVersionInfo.ProductVersion.Contains("!v09") AndAlso Not fVersionInfo.ProductVersion.Contains("master"))) Then
              branch = "Beta"
            End If
          End If
        End If
        Return New ProductReleaseInfo(fVersionInfo, branch, name)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Private Function GetDBs() As Dictionary(Of String, String)
    Try
      ' Each of the five connections runs "select db_name()". Connections that reach the same
      ' lower-cased database name are merged into one entry whose value joins the connection names
      ' with "/", for example "WFFramework/ValdaRex".
      Dim cnns As New List(Of String) From {"WFFramework", "ValdaRex", "WFWorkflow", "SelbeRa", "AlvitixMobile"}
      Dim result As New Dictionary(Of String, String)

      For Each cnn In cnns
        Dim command As New DataAccess.Controls.DACommand With {
          .CommandText = "select db_name()"
        }

        Dim dbNameObject = DataAccess.DAContext.ExecuteScalar(cnn, command, "")

        If (Not IsDBNull(dbNameObject) AndAlso Not String.IsNullOrWhiteSpace(dbNameObject)) Then
          'It should return a kind of lowerCase, but just in case
          If Not (result.ContainsKey(dbNameObject.ToLower)) Then
            result.Add(dbNameObject.ToLower, cnn)
          Else
            result(dbNameObject.ToLower) = result(dbNameObject.ToLower) & "/" & cnn
          End If
        End If

      Next

      Return result
    Catch ex As Exception
      ' A failure logs the error and returns Nothing; the caller then writes no database lines.
      Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MixPanel.GetDBs", ex.ToString, Monitoring.EventCodes.MixPanel, Nothing)
      Return Nothing
    End Try
  End Function

  Private Function GetDBVersion(connection As String) As String
    Try
      ' For a merged entry only the first connection is queried: "WFFramework/ValdaRex" queries
      ' WFFramework.
      If connection.Contains("/") Then
        connection = connection.Split("/")(0)
      End If
      ' These queries read the database-level (class = 0) extended properties Version and
      ' VersionDate.
      Dim command As New DataAccess.Controls.DACommand With {
        .CommandText = "select cast(value as varchar(50)) name from sys.extended_properties where class = 0 and name = 'Version'"
      }
      Dim version = DataAccess.DAContext.ExecuteScalar(connection, command, "")

      command = New DataAccess.Controls.DACommand With {
        .CommandText = "select cast(value as datetimeoffset) name from sys.extended_properties where class = 0 and name = 'VersionDate'"
      }
      Dim versionDate = DataAccess.DAContext.ExecuteScalar(connection, command, "")

      ' When both values are blank, "" is returned, and the caller turns it into "N/A".
      If String.IsNullOrWhiteSpace(Convert.ToString(version)) AndAlso String.IsNullOrWhiteSpace(Convert.ToString(versionDate)) Then Return String.Empty
      ' A version of 5.2 with its date gives "5.2 | " followed by the date.
      Return String.Format("{0} | {1}", version, versionDate)
    Catch ex As Exception
      Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MixPanel.GetDBs", ex.ToString, Monitoring.EventCodes.MixPanel, Nothing)
      ' Nothing here is also shown as "N/A" by the caller, through its IsNullOrWhiteSpace check.
      Return Nothing
    End Try
  End Function

  Private Class ProductReleaseInfo
    Private _Mode As String
    Private _Version As String
    Private _Product As String

    ''' <summary>
    ''' The product label comes from the caller's name argument, not from the file. The version is
    ''' FileVersion, and a blank mode is stored as an empty string.
    ''' </summary>
    Public Sub New(version As System.Diagnostics.FileVersionInfo, mode As String, product As String)
      If String.IsNullOrWhiteSpace(mode) Then mode = String.Empty
      _Mode = mode
      _Version = version.FileVersion
      _Product = product
    End Sub

    Public ReadOnly Property Mode As String
      Get
        Return _Mode
      End Get
    End Property

    Public ReadOnly Property Version As String
      Get
        Return _Version
      End Get
    End Property

    Public ReadOnly Property Product As String
      Get
        Return _Product
      End Get
    End Property
  End Class
End Class

''' <summary>
''' InheritedExport exports every subclass as ProviderBase, so concrete providers need no attribute
''' of their own to be found by MPProviders.
''' </summary>
<Serializable>
<InheritedExport>
Public MustInherit Class ProviderBase

  ''' <summary>
  ''' Get the provider name
  ''' </summary>
  Public MustOverride ReadOnly Property ProviderName As String

  ''' <summary>
  ''' Get the event category
  ''' </summary>
  Public MustOverride ReadOnly Property EventCategory As String

  ''' <summary>
  ''' Get the name of the event
  ''' </summary>
  Public MustOverride ReadOnly Property EventName As String

  ''' <summary>
  ''' Execute the provider
  ''' </summary>
  Public MustOverride Function GetEventScript(eventObject As Object) As String

  Protected Sub New()
  End Sub

  ''' <summary>
  ''' Property to enable/disable a provider
  ''' </summary>
  Public Overridable ReadOnly Property [Enabled] As Integer
    Get
      ' Returning True from this Integer property stores -1; the Enabled test in GetProvider
      ' treats any nonzero value as enabled.
      Return True
    End Get
  End Property

End Class

Public NotInheritable Class ProviderManager

  ''' <summary>
  ''' Providers are discovered once per application domain and the same instances are reused
  ''' afterwards. If discovery throws, the exception surfaces as a TypeInitializationException on
  ''' that use and on every later use of the class.
  ''' </summary>
  Private Shared loadedProviders As New MPProviders
  Public Shared Function GetProvider(category As String, eventName As String) As IEnumerable(Of ProviderBase)
    ' The call returns a fresh array, which is empty when no enabled provider matches both names
    ' under invariant, case-insensitive comparison.
    Return loadedProviders.Providers.Where(Function(p) p.Enabled AndAlso p.EventCategory.Equals(category, StringComparison.InvariantCultureIgnoreCase) AndAlso p.EventName.Equals(eventName, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p).ToArray
  End Function

  Public NotInheritable Class MPProviders
    Public Sub New()
      Try
        Using catalog As New AggregateCatalog()
          ' The directory comes from the assembly's code base, not from any shadow-copied load
          ' location.
          Dim path = System.IO.Path.GetDirectoryName(New Uri(GetType(MPProviders).Assembly.EscapedCodeBase).LocalPath)
          catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(path))
          Dim container As New CompositionContainer(catalog)
          ' Composing fills the ImportMany Providers array with one instance of each export.
          container.ComposeParts(Me)
        End Using
      Catch ex As Reflection.ReflectionTypeLoadException
        ' The type-load failure is rethrown as one Exception whose message lists every non-null
        ' type name and every loader exception message and detail.
        Dim ex2 As New Text.StringBuilder
        ex2.AppendLine()
        ex2.AppendLine("Error searching libraries for providers !")
        ex2.AppendLine("Error caught when loading the library information.")
        ex2.AppendLine("Error details --->")
        For Each t As Type In ex.Types
          If (t IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(t.ToString)) Then
            ex2.AppendLine(String.Format("Type Info : {0}", t.ToString))
          End If
        Next
        For Each e As Exception In ex.LoaderExceptions
          If (e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Message)) Then
            ex2.AppendLine(String.Format("Exception message : {0}", e.Message))
            ex2.AppendLine(String.Format("Exception details : {0}", e.ToString))
          End If
        Next
        ex2.AppendLine("--- End of  details ---")

        Throw New Exception(ex2.ToString)
      End Try

    End Sub

    <ImportMany>
    Public Property Providers As ProviderBase()
  End Class

End Class

Public Module Settings

  Public ReadOnly Property IsEnabled As Boolean
    Get
      ' Each property reads its setting on every access. The defaults are enabled, debug off, and
      ' a placeholder token.
      Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.MixPanel.Enable", True)
    End Get
  End Property

  Public ReadOnly Property IsDebugMode As Boolean
    Get
      Return Library.Settings.GetSetting(Of Boolean)("ValdaRex.MixPanel.DebugMode", False)
    End Get
  End Property

  Public ReadOnly Property Token As String
    Get
      Return Library.Settings.GetSetting(Of String)("ValdaRex.MixPanel.Token", "YOUR_MIXPANEL_TOKEN")
    End Get
  End Property

  Public ReadOnly Property ExecuteSleepTimespan As TimeSpan
    Get
      Dim dfltTS As TimeSpan
      ' The value is read as hours:minutes[:seconds], and parts beyond the third are ignored. The
      ' default "24:00:00" gives one day and "2:30" gives 2 h 30 min. A blank value or one without
      ' a colon gives zero, and a non-numeric part throws in CInt.
      Dim parStr As String = Library.Settings.GetSetting(Of String)("ValdaRex.MixPanel.ExecuteSleep", "24:00:00")

      If String.IsNullOrWhiteSpace(parStr) OrElse Not parStr.Contains(":") Then
        dfltTS = New TimeSpan(0, 0, 0)
      Else
        Dim parParts As String() = parStr.Split(":")
        If parParts.Count <= 2 Then
          dfltTS = New TimeSpan(CInt(parParts(0)), CInt(parParts(1)), 0)
        Else
          If parParts.Count > 2 Then
            dfltTS = New TimeSpan(CInt(parParts(0)), CInt(parParts(1)), CInt(parParts(2)))
          End If
        End If
      End If
      Return dfltTS
    End Get
  End Property

	Public ReadOnly Property IsTestMode As Boolean
		Get
			' The mode defaults to False when the setting has no value.
			Return Library.Settings.GetSetting("ValdaRex.MixPanel.IsTestMode", False)
		End Get
	End Property
End Module
End Namespace
