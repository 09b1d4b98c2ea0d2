''' <summary>
''' Read-only map form field whose coordinates, height, location texts and display switches live in
''' the field's configuration through ReadConfiguration and WriteConfiguration. Coordinates stay as
''' text so that GetDataSourceIds can collect data source ids from them, together with the location
''' texts and Title. ApplyDataSource can then replace those texts with values from a DataTable.
''' TryParseDecimal turns the coordinate text into numbers only when the client configuration or the
''' generated initialization code is built. The shared GetUIInitCode and GetUIDeclareCode overloads
''' build the generated VB lines from plain arguments, and the instance overrides feed them this
''' field's values.
''' </summary>
<Serializable()>
Public Class MapField
    Inherits FormField

#Region "Class constants"

    '/// <summary>
    '/// name of the property 
    '/// </summary>
    '/// <remarks></remarks>
    Private Const uiControlName As String = "AlvitixMap"

#End Region

#Region "Properties"

    '/// <summary>
    '/// Description of Latitude
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property Latitude() As String
        Get
            ' The default "0" parses to 0 in TryParseDecimal, and text that fails to parse also
            ' yields 0, so both cases give a coordinate of 0.
            Return ReadConfiguration(Of String)("Latitude", "0")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("Latitude", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of Longitude
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property Longitude() As String
        Get
            Return ReadConfiguration(Of String)("Longitude", "0")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("Longitude", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of Height
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property Height() As Integer
        Get
            ' Emitted as MapHeight in generated code and as Height in the mobile config; it is 0
            ' when never set.
            Return ReadConfiguration(Of Integer)("Height", 0)
        End Get
        Set(ByVal value As Integer)
            WriteConfiguration("Height", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of LocationName
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property LocationName() As String
        Get
            Return ReadConfiguration(Of String)("LocationName", "")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("LocationName", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of LocationDescription
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property LocationDescription() As String
        Get
            Return ReadConfiguration(Of String)("LocationDescription", "")
        End Get
        Set(ByVal value As String)
            WriteConfiguration("LocationDescription", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of TraceRoute
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property TraceRoute() As Boolean
        Get
            ' TraceRoute and ShowMap default to True when no setting is stored; TraceRoute is sent
            ' to mobile clients under the name ShowRoute.
            Return ReadConfiguration(Of Boolean)("TraceRoute", True)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("TraceRoute", value)
        End Set
    End Property

    '/// <summary>
    '/// Description of ShowMap
    '/// </summary>
    '/// <remarks></remarks>
    Public Overridable Property ShowMap() As Boolean
        Get
            Return ReadConfiguration(Of Boolean)("ShowMap", True)
        End Get
        Set(ByVal value As Boolean)
            WriteConfiguration("ShowMap", value)
        End Set
    End Property

    Public Overrides Property IsReadOnly() As Boolean
        Get
            ' Fixed values: the setters of IsReadOnly and IsRequired discard the assignment, so a
            ' map field always reads as read-only and not required.
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overrides Property IsRequired() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#End Region

#Region "Functions"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)
    End Sub

    ''' <summary>
    ''' Get the list of datasource id to be applied.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDataSourceIds() As Generic.IEnumerable(Of Integer)
        Dim returnValue As List(Of Integer) = Nothing
        ' When Updated is true no property is inspected and Nothing is returned; otherwise the
        ' five texts are offered to AddDataSourceId in turn, each call receiving returnValue.
        If Not Updated Then
            AddDataSourceId(returnValue, Latitude)
            AddDataSourceId(returnValue, Longitude)
            AddDataSourceId(returnValue, LocationName)
            AddDataSourceId(returnValue, LocationDescription)
            AddDataSourceId(returnValue, Title)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Apply datasource items to the field
    ''' </summary>
    ''' <param name="datasourceId"></param>
    ''' <param name="dataSourceValues"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ApplyDataSource(ByVal datasourceId As Integer, ByVal dataSourceValues As System.Data.DataTable, ByVal replaceCurrentItems As Boolean)
        ' Each text goes through ApplyDataSourcetoField and is written back through its setter, so
        ' the stored configuration is rewritten once per property, with Title handled last.
        Latitude = ApplyDataSourcetoField(Latitude, datasourceId, dataSourceValues)
        Longitude = ApplyDataSourcetoField(Longitude, datasourceId, dataSourceValues)
        LocationName = ApplyDataSourcetoField(LocationName, datasourceId, dataSourceValues)
        LocationDescription = ApplyDataSourcetoField(LocationDescription, datasourceId, dataSourceValues)
        Title = ApplyDataSourcetoField(Title, datasourceId, dataSourceValues)
    End Sub

#End Region

#Region "Client side"

    Private Shared Function TryParseDecimal(ByVal value As String) As Decimal
        Dim decimalValue As [Decimal] = New [Decimal]()

        ' Commas become dots, then the regex deletes every dot that has another dot later, so only
        ' the last one stays as the decimal point: "1.234,56" becomes "1.234.56" and then
        ' "1234.56", and "12,5" becomes "12.5"; Nothing is treated as empty text.
        value = System.Text.RegularExpressions.Regex.Replace((If(value, "")).Replace(",", "."), "\.(?=.*?\.)", String.Empty)

        ' Invariant culture matches the dot left by the rewrite; when parsing fails, TryParse sets
        ' the result to 0, which is what gets returned.
        [Decimal].TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, decimalValue)
        Return decimalValue
    End Function

    ''' <summary>
    ''' Get the mobile configuration settings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetMobileConfig() As Object
        ' Coordinates are sent as numbers and the other settings as stored; Type "map" and
        ' UpdateSources False are fixed.
        Return New With {.Name = Me.Name, .Title = Me.Title, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = False, .Type = "map", .ValidationGroup = Me.ValidationGroup, .Latitude = TryParseDecimal(Me.Latitude), .Longitude = TryParseDecimal(Me.Longitude), .Height = Me.Height, .LocName = Me.LocationName, .LocDescription = Me.LocationDescription, .ShowMap = Me.ShowMap, .ShowRoute = Me.TraceRoute}
    End Function

    Friend Shared Overloads Function GetUIDeclareCode(ByVal name As String) As String
        ' Shared so that a declaration can be produced from a bare name; the instance override
        ' below delegates here.
        Return FormField.GetUIDeclareCode(uiControlName, name)
    End Function

    ''' <summary>
    ''' Get UI Declare Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIDeclareCode() As String
        Return GetUIDeclareCode(Me.Name)
    End Function

    ''' <summary>
    ''' Get UI Initialization Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function GetUIInitCode() As String

        ' Coordinates are parsed to Decimal before formatting, so unparsable text is emitted as 0
        ' rather than as raw text in the generated code.
        Return GetUIInitCode(Me.Name, Title, ShowMap, TraceRoute, LocationName, LocationDescription, Height, TryParseDecimal(Latitude), TryParseDecimal(Longitude), GroupName)
    End Function

    ''' <summary>
    ''' Get UI Initialization Code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Overloads Function GetUIInitCode(ByVal name As String, ByVal title As String, ByVal showMap As Boolean, ByVal traceRoute As Boolean, ByVal locationName As String, ByVal description As String, ByVal height As Integer, ByVal latitude As Decimal, ByVal longitude As Decimal, ByVal groupName As String) As String
        ' The three free-text values go through EscapeCodeString because each one is placed inside
        ' a quoted literal of the generated line.
        title = EscapeCodeString(title)
        locationName = EscapeCodeString(locationName)
        description = EscapeCodeString(description)
        ' Invariant formatting prints decimals with a dot in any culture, so latitude 12.5 prints
        ' as 12.5 and not 12,5, and Booleans print as True or False; doubled braces give literal
        ' braces, producing a line like nm1 = AddField(new WF.Alvitix.Engine.AlvitixMap() With
        ' {.ID = "m1", ...}, "g1") ending in CRLF.
        Return FormattableString.Invariant($"        n{name} = AddField(new WF.Alvitix.Engine.{uiControlName}() With {{.ID = ""{name}"", .Title=""{title}"" , .MapHeight = {height}, .Latitude = {latitude}, .Longitude = {longitude}, .ShowMap = {showMap}, .TraceRoute = {traceRoute}, .LocationName = ""{locationName}"", .LocationDescription = ""{description}""}}, ""{groupName}""){vbCrLf}")
    End Function

#End Region

End Class
