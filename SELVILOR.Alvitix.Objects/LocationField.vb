''' <summary>
''' Describes a location check-in question that stores latitude, longitude and a check-in time, plus
''' an exit time when a move-away distance is configured. MoveAwayDistance is held in configuration,
''' and its setter calls CheckMoveAway, which adds or removes the "exittime" data field ("{0}_OUT").
''' The CheckOutDefaultValue setter can also create that field. ApplyDataSource therefore checks
''' that the field exists before writing through it. The mobile config and the generated init code
''' describe the same control: AlvitixLocation on the generated side, "position" on the mobile side.
''' </summary>
<Serializable()>
Public Class LocationField
    Inherits FormField

    ''' <summary>
    ''' Control type name shared by the declaration code and the init code generated below.
    ''' </summary>
    Private Const uiControlName As String = "AlvitixLocation"

    Public Sub New()

        ' Every new location field starts with these three columns; the exit column is only added
        ' through CheckMoveAway or CheckOutDefaultValue.
        DataFields.Add(New FieldDataConfig() With {.NameKey = "latitude", .NeedsCustomConfig = False, .FieldFormat = "{0}_LAT", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})
        DataFields.Add(New FieldDataConfig() With {.NameKey = "longitude", .NeedsCustomConfig = False, .FieldFormat = "{0}_LNG", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})
        DataFields.Add(New FieldDataConfig() With {.NameKey = "starttime", .NeedsCustomConfig = False, .FieldFormat = "{0}_IN", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})

    End Sub
    Overridable Sub CheckMoveAway()
        ' Any non-blank distance text adds exactly one "exittime" field, and blank or whitespace
        ' text removes it; the distance is not parsed here.
        If Not String.IsNullOrWhiteSpace(Me.MoveAwayDistance) Then
            If Not Me.DataFields.Where(Function(f) f.NameKey = "exittime").Select(Function(f) f).Any() Then
                Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "exittime", .NeedsCustomConfig = False, .FieldFormat = "{0}_OUT", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})

            End If
        Else
            If Me.DataFields.Where(Function(f) f.NameKey = "exittime").Select(Function(f) f).Any() Then
                ' Casts DataFields to List(Of FieldDataConfig) to remove the entry, so it depends
                ' on that concrete type at run time.
                DirectCast(Me.DataFields, List(Of FieldDataConfig)).Remove(Me.DataFields.Where(Function(f) f.NameKey = "exittime").Select(Function(f) f).FirstOrDefault())
            End If
        End If

    End Sub

    Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)

        ' The three standard columns are added only when the copied base field brought no data
        ' fields; the exit column is not recreated here.
        If (Me.DataFields Is Nothing OrElse Me.DataFields.Count = 0) Then
            Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "latitude", .NeedsCustomConfig = False, .FieldFormat = "{0}_LAT", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})
            Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "longitude", .NeedsCustomConfig = False, .FieldFormat = "{0}_LNG", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})
            Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "starttime", .NeedsCustomConfig = False, .FieldFormat = "{0}_IN", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})
        End If


    End Sub

    Overridable Property MoveAwayDistance As String
        Get
            ' Kept as text in configuration with an empty default; GetMobileConfig reads it as a
            ' decimal.
            Return Me.ReadConfiguration("MoveAwayDistance", "")
        End Get
        Set(value As String)
            Me.WriteConfiguration("MoveAwayDistance", value)
            ' Resyncs the exit column after each write, so clearing the distance also drops the
            ' exit column.
            CheckMoveAway()
        End Set
    End Property

    Property LatitudeDefaultValue As String
        Get
            Return Me.GetDataField("latitude").DefaultValue
        End Get
        Set(value As String)
            Me.GetDataField("latitude").DefaultValue = value
        End Set
    End Property

    Property LongitudeDefaultValue As String
        Get
            Return Me.GetDataField("longitude").DefaultValue
        End Get
        Set(value As String)
            Me.GetDataField("longitude").DefaultValue = value
        End Set
    End Property

    Property CheckInDefaultValue() As String
        Get

            ' Unlike the setter, the getter tolerates a missing "starttime" field and returns
            ' Nothing.
            Return Me.GetDataField("starttime")?.DefaultValue
        End Get
        Set(value As String)
            Me.GetDataField("starttime").DefaultValue = value
        End Set
    End Property

    Property CheckOutDefaultValue() As String
        Get
            Return Me.GetDataField("exittime")?.DefaultValue
        End Get
        Set(value As String)
            ' Setting a check-out default creates the exit column even when MoveAwayDistance is
            ' blank; a later blank distance assignment removes it again.
            If (Me.GetDataField("exittime") Is Nothing) Then
                Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "exittime", .NeedsCustomConfig = False, .FieldFormat = "{0}_OUT", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})
            End If
            Me.GetDataField("exittime").DefaultValue = value
        End Set
    End Property
    ''' <summary>
    ''' A plain property, not stored in configuration like MoveAwayDistance; it reaches the mobile
    ''' client only when a range is set.
    ''' </summary>
    Public Property RangeURL As String
    Public Overrides Function GetDataSourceIds() As IEnumerable(Of Integer)
        Dim result As List(Of Integer) = Nothing
        ' Nothing is collected once the field is Updated. When there is no exit column,
        ' CheckOutDefaultValue reads Nothing.
        If (Not Me.Updated) Then

            AddDataSourceId(result, Me.LatitudeDefaultValue)
            AddDataSourceId(result, Me.LongitudeDefaultValue)
            AddDataSourceId(result, Me.CheckInDefaultValue)
            AddDataSourceId(result, Me.CheckOutDefaultValue)
            AddDataSourceId(result, Me.Title)
        End If
        Return result
    End Function

    Public Overrides Sub ApplyDataSource(datasourceId As Integer, dataSourceValues As DataTable, replaceCurrentItems As Boolean)
        Me.LatitudeDefaultValue = MyBase.ApplyDataSourcetoField(Me.LatitudeDefaultValue, datasourceId, dataSourceValues)
        Me.LongitudeDefaultValue = MyBase.ApplyDataSourcetoField(Me.LongitudeDefaultValue, datasourceId, dataSourceValues)
        Me.CheckInDefaultValue = MyBase.ApplyDataSourcetoField(Me.CheckInDefaultValue, datasourceId, dataSourceValues)
        ' Without this check, assigning CheckOutDefaultValue would create an exit column on a
        ' field that has no move-away distance.
        If (Me.GetDataField("exittime") IsNot Nothing) Then
            Me.CheckOutDefaultValue = MyBase.ApplyDataSourcetoField(Me.CheckOutDefaultValue, datasourceId, dataSourceValues)
        End If
        Me.Title = MyBase.ApplyDataSourcetoField(Me.Title, datasourceId, dataSourceValues)
    End Sub
    Public Overrides Function GetPropertyValue(propertyName As String) As String
        Select Case propertyName
            Case "latitude"
                Return LatitudeDefaultValue
            Case "longitude"
                Return LongitudeDefaultValue
            Case "exittime"
                Return CheckOutDefaultValue
            ' "starttime" and any unknown name both resolve to the check-in default.
            Case Else
                Return CheckInDefaultValue
        End Select
    End Function
    Public Overrides Function GetMobileConfig() As Object
        ' Latitude, longitude and range fall back to 0 and the times to Nothing. For
        ' MoveAwayDistance "150", Range is 150 and RangeURL is sent; when the distance does not
        ' read as a number above zero, RangeURL is sent as an empty string.
        Return New With {.Name = Me.Name, .Title = Me.Title, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = Me.UpdateSources, .Type = "position", .ValidationGroup = Me.ValidationGroup,
                        .StartTime = Me.GetValue(Of DateTime?)(Me.CheckInDefaultValue, Nothing),
                        .Latitude = Me.GetValue(Of Decimal?)(Me.LatitudeDefaultValue, 0),
                        .Longitude = Me.GetValue(Of Decimal?)(Me.LongitudeDefaultValue, 0),
                        .Range = Me.GetValue(Of Decimal?)(Me.MoveAwayDistance, 0),
                        .RangeURL = If(Me.GetValue(Of Decimal?)(Me.MoveAwayDistance, 0) > 0, Me.RangeURL, String.Empty),
                        .ExitTime = Me.GetValue(Of DateTime?)(Me.CheckOutDefaultValue, Nothing)
                        }
    End Function

    ''' <summary>
    ''' Returns the code to declare the control
    ''' used internally only when generating the underlying UI for this Question
    ''' </summary>
    Friend Overloads Shared Function GetUIDeclareCode(name As String) As String
        Return FormField.GetUIDeclareCode(uiControlName, name)
    End Function

    Friend Overrides Function GetUIDeclareCode() As String
        ' Delegates to the shared overload so both paths build the declaration from uiControlName.
        Return GetUIDeclareCode(Me.Name)
    End Function
    ''' <summary>
    ''' Returns the code to initialize the control
    ''' used internally only when generating the underlying UI for this Question
    ''' </summary>
    Friend Overrides Function GetUIInitCode() As String
        ' Only name, title and group name reach the generated line; the default values and the
        ' move-away distance are not emitted.
        Return GetUIInitCode(Name, Title, GroupName)
    End Function

    ''' <summary>
    ''' Returns the code to initialize the control
    ''' used internally only when generating the underlying UI for this Question
    ''' </summary>
    Friend Overloads Shared Function GetUIInitCode(name As String, title As String, groupName As String) As String
        ' Only the title is escaped; name and group name go into the generated code as given.
        title = EscapeCodeString(title)
        ' Invariant formatting keeps the generated line culture-neutral, and the doubled
        ' braces emit literal braces. For name "Q1", title "Site" and group "G" the result is
        ' nQ1 = AddField(new WF.Alvitix.Engine.AlvitixLocation() With {.ID = "Q1", .Title="Site"},
        ' "G") followed by a line break.
        Return FormattableString.Invariant($"        n{name} = AddField(new WF.Alvitix.Engine.{uiControlName}() With {{.ID = ""{name}"", .Title=""{title}""}}, ""{groupName}""){vbCrLf}")

    End Function

End Class
