' Describes a date, time, date-time or date-time-range question and turns it into stored columns,
' a mobile client description and generated UI code. Setting DateMode writes the mode to
' configuration and then calls SetDateType, which adds or removes the "finishtime" data field, so
' DataFields holds "fieldvalue" first and, in range mode only, "finishtime" after it. The default
' values, the mobile config, the column loading and the generated read code all depend on that
' field being present or absent. LoadColumnValues parses a JSON response into one or two column
' values keyed by each data field's FieldFormat.
Imports System.Text
Imports Newtonsoft.Json.Linq

<Serializable()> _
Public Class DateTimeField
    Inherits FormField

    ''' <summary>
    ''' Mode values stored in configuration as "DateMode" and emitted by name into generated code;
    ''' the alias members share values, so any of the shared names resolves to the same mode.
    ''' </summary>
    Public Enum DateType
        [Date] = 1
        [Time] = 2
        [DateTime] = 3
        DateTimeRange = 4
        ' The names the web controls use for the same modes.
        TimeOnly = [Time]
        DateHourHour = [DateTime]
        DateHourStartEnd = DateTimeRange
    End Enum
    Sub New()

        ' Only the start value column is created here; the finish column appears later, when
        ' DateMode is set to DateTimeRange.
        Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})


    End Sub
    ''' <summary>
    ''' Keeps DataFields in step with the mode: range mode gets at most one "finishtime" field
    ''' (format "{0}_END"), and every other mode has it removed.
    ''' </summary>
    Overridable Sub SetDateType(ByVal typeInfo As DateType)
        If typeInfo = DateType.DateTimeRange Then
            'date would handle hours minutes and seconds
            If Not Me.DataFields.Where(Function(f) f.NameKey = "finishtime").Select(Function(f) f).Any() Then
                Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "finishtime", .FieldFormat = "{0}_END", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})
            End If
        Else
            If Me.DataFields.Where(Function(f) f.NameKey = "finishtime").Select(Function(f) f).Any() Then
                ' The removal casts DataFields to List(Of FieldDataConfig), so this only works
                ' while the collection really is that list type at run time.
                DirectCast(DataFields, List(Of FieldDataConfig)).Remove(Me.DataFields.Where(Function(f) f.NameKey = "finishtime").Select(Function(f) f).FirstOrDefault())
            End If
        End If
    End Sub
    Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)

        ' The copied field keeps whatever data fields the base copy brought across; the start
        ' column is added only when none came with it, and no finish column is added here.
        If (Me.DataFields Is Nothing OrElse Me.DataFields.Count = 0) Then
            Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Date, .Field = Me})
        End If


    End Sub


    Overridable Property DateMode As DateType
        Get
            ' Reading the mode does not resync DataFields; only the setter calls SetDateType.
            Return Me.ReadConfiguration("DateMode", DateType.Date)
        End Get
        Set(value As DateType)
            Me.WriteConfiguration("DateMode", value)
            ' The configuration is written before SetDateType runs, so the stored mode and the
            ' data field list agree once the setter returns.
            SetDateType(value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in configuration with a default of 0 and sent to the mobile client only in range
    ''' mode.
    ''' </summary>
    Overridable Property FinishTimeOffset As Integer
        Get
            Return Me.ReadConfiguration("FinishTimeOffset", 0)
        End Get
        Set(value As Integer)
            Me.WriteConfiguration("FinishTimeOffset", value)
        End Set
    End Property

    Public Overrides Property DefaultValue() As String
        Get
            Return Me.GetDataField("fieldvalue").DefaultValue
        End Get
        Set(value As String)
            Me.GetDataField("fieldvalue").DefaultValue = value
        End Set
    End Property

    Public Property EndDefaultValue() As String
        Get
            ' Returns Nothing outside range mode, because there is no "finishtime" data field
            ' then.
            Return Me.GetDataField("finishtime")?.DefaultValue
        End Get
        Set(value As String)
            ' Outside range mode, writes are dropped instead of creating the finish column.
            If (Me.GetDataField("finishtime") IsNot Nothing) Then

                Me.GetDataField("finishtime").DefaultValue = value
            End If

        End Set
    End Property

    Public Overrides Function GetDataSourceIds() As IEnumerable(Of Integer)
        Dim result As List(Of Integer) = Nothing
        ' Once the field is Updated, no data source ids are collected and Nothing is returned;
        ' otherwise the start default, the end default and the title are each passed to
        ' AddDataSourceId.
        If (Not Me.Updated) Then
            AddDataSourceId(result, Me.DefaultValue)

            AddDataSourceId(result, Me.EndDefaultValue)

            AddDataSourceId(result, Me.Title)
        End If
        Return result
    End Function

    Public Overrides Sub ApplyDataSource(datasourceId As Integer, dataSourceValues As DataTable, replaceCurrentItems As Boolean)
        Me.DefaultValue = MyBase.ApplyDataSourcetoField(Me.DefaultValue, datasourceId, dataSourceValues)
        Me.Title = MyBase.ApplyDataSourcetoField(Me.Title, datasourceId, dataSourceValues)
        ' In non-range mode EndDefaultValue reads Nothing and its setter ignores the write, so
        ' this line leaves the field unchanged.
        Me.EndDefaultValue = MyBase.ApplyDataSourcetoField(Me.EndDefaultValue, datasourceId, dataSourceValues)
    End Sub

    Public Overrides Property FieldType() As Constants.FieldTypeValues
        Get
            ' The type is fixed to Date whatever the mode, and the setter discards any assignment.
            Return Constants.FieldTypeValues.Date
        End Get
        Set(value As Constants.FieldTypeValues)
        End Set
    End Property

    Public Overrides Function GetPropertyValue(propertyName As String) As String
        Select Case propertyName
            ' Only "finishtime" maps to the end value; any other name, including unknown ones,
            ' yields the start default.
            Case "finishtime"
                Return EndDefaultValue
            Case Else
                Return DefaultValue
        End Select
    End Function
    Public Overrides Function GetMobileConfig() As Object
        ' Range mode uses the control type "datetimetime" and adds FinishTime and
        ' FinishTimeOffset; the other modes send only a single Value, typed by GetControlType.
        If Me.DateMode = DateType.DateTimeRange Then
            Return New With {.Name = Me.Name, .Title = Me.Title, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = Me.UpdateSources, .Type = "datetimetime", .ValidationGroup = Me.ValidationGroup,
            .Value = Me.GetValue(Of Date?)(Me.DefaultValue, Nothing),
            .FinishTime = Me.GetValue(Of Date?)(Me.EndDefaultValue, Nothing),
            .FinishTimeOffset = Me.FinishTimeOffset
            }
        Else
            Return New With {.Name = Me.Name, .Title = Me.Title, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = Me.UpdateSources, .Type = GetControlType(), .ValidationGroup = Me.ValidationGroup,
                        .Value = Me.GetValue(Of Date?)(Me.DefaultValue, Nothing)
                        }
        End If
    End Function
    Private Function GetControlType() As String
        If Me.DateMode = DateType.Date Then
            Return "date"
        End If
        If Me.DateMode = DateType.Time Then
            Return "time"
        End If
        ' DateTime and DateTimeRange both fall through to "datetime", but GetMobileConfig handles
        ' range mode before calling this.
        Return "datetime"
    End Function
    Public Overrides Function LoadColumnValues(columnName As String, responseValue As Object) As Generic.Dictionary(Of String, Object)
        If Me.DataFields Is Nothing OrElse Me.DataFields.Count = 0 Then
            Return Nothing
        End If
        ' Returns a dictionary only for a JObject response, which must carry a "value" key; any
        ' other response type gives Nothing.
        If TypeOf responseValue Is JObject Then
            Dim values As Generic.Dictionary(Of String, Object) = DirectCast(responseValue, JToken).ToObject(Of Generic.Dictionary(Of String, Object))()
            Dim columnList = New Generic.Dictionary(Of String, Object)
            ' If none of the parses below succeeds, dateVal stays at DateTime.MinValue and
            ' the column is given Nothing, so the generated SetProperty clears it.
            Dim dateVal As Date = Nothing
            If IsDate(values("value")) Then
                dateVal = values("value")
            Else
                If values("value") IsNot Nothing Then
                    If Not TypeOf values("value") Is Date
                        Dim tryDate As DateTime
                        ' Tries the current culture first, then the fixed Defaults.DataTimeFormat
                        ' pattern with the invariant culture, reading the result as local time.
                        If Not String.IsNullOrWhiteSpace(values("value").ToString) AndAlso Date.TryParse(values("value").ToString, tryDate) Then
                            dateVal = tryDate
                        ElseIf Not String.IsNullOrWhiteSpace(values("value").ToString) AndAlso Date.TryParseExact(values("value").ToString, Defaults.DataTimeFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, tryDate) Then
                            dateVal = tryDate

                        End If
                    Else
                        dateVal = DirectCast(values("value"), DateTime)
                    End If

                End If

            End If

            ' The column key is the start field's FieldFormat applied to columnName, and a start
            ' value that could not be read is stored as Nothing.
            columnList.Add(String.Format(Me.GetDataField("fieldvalue").FieldFormat, columnName), If(dateVal = Date.MinValue, Nothing, CObj(dateVal)))
            If values.ContainsKey("finishTime") Then
                Dim dateval2 = values("finishTime").ToString
                If Not String.IsNullOrWhiteSpace(dateval2) Then
                    ' finishTime is read as "hours:minutes" text on the start value's day with
                    ' zero seconds. For example, "17:30" gives 17:30:00 on the same day as value;
                    ' if value could not be read, that day is day 1 of year 1.
                    Dim newTime = New Date(dateVal.Year, dateVal.Month, dateVal.Day, dateval2.Split(":")(0), dateval2.Split(":")(1), 0)
                    ' Keyed through the finish field's FieldFormat, so with "{0}_END" and
                    ' columnName "Q5" the key is "Q5_END".
                    columnList.Add(String.Format(Me.GetDataField("finishtime").FieldFormat, columnName), newTime)
                End If


            End If
            Return columnList
        End If


        Return Nothing
    End Function

    Public Class ReturnValue
        Public Value As DateTime
        Public FinishTime As String


    End Class
    ''' <summary>
    ''' Returns the code to initialize the control
    ''' used internally only when generating the underlying UI for this Question
    ''' </summary>
    Friend Overrides Function GetUIInitCode() As String
        ' Produces one line of VB that creates an AlvitixDate control. Booleans format as
        ' True/False, which are valid VB literals. DateMode.ToString() names the enum member, so
        ' for name "Q1" the line starts nQ1 = AddField(New WF.Alvitix.Engine.AlvitixDate() With
        ' {.ID = "Q1".
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixDate() With {{.ID = ""{1}"", .Title = ""{3}"", .UpdateSources = {5}, .IsRequired = {6}, .IsReadOnly = {7}, .DateMode = WF.Alvitix.Objects.DateTimeField.DateType.{8}, .ValidationGroup=""{9}"" }}, ""{2}""){0}", vbCrLf, Me.Name, Me.GroupName, EscapeCodeString(Me.Title), Me.GetValue(Of DateTime)(Me.DefaultValue, DateTime.MinValue), Me.UpdateSources, Me.IsRequired, Me.IsReadOnly, Me.DateMode.ToString(), EscapeCodeString(Me.ValidationGroup))
    End Function

    ''' <summary>
    ''' Returns the code to declare the control
    ''' used internally only when generating the underlying UI for this Question
    ''' </summary>
    Friend Overrides Function GetUIDeclareCode() As String
        Return FormField.GetUIDeclareCode("AlvitixDate", Name)
    End Function

    ''' <summary>
    ''' Generates the statements that copy the control's values into returnValue, one property per
    ''' data field column.
    ''' </summary>
    Friend Overrides Function GetUIReadFieldCode(fields As IEnumerable(Of FormField)) As String
        Dim readCode = New StringBuilder
        If Me.DataFields IsNot Nothing AndAlso Me.DataFields.Any Then
            ' Relies on DataFields order: the first entry is the start column, and in range mode
            ' the last entry is the finish column that SetDateType appended.
            Dim fieldColumn = Me.DataFields.FirstOrDefault()
            Dim thisField As FormField = Me
            readCode.AppendFormat("    returnValue.{2} = n{1}.Value{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Me.Name, String.Format(fieldColumn.FieldFormat, thisField.Name))
            If Me.DateMode = DateTimeField.DateType.DateTimeRange Then
                fieldColumn = Me.DataFields.LastOrDefault()
                ' For name "Q1" and format "{0}_END", this emits returnValue.Q1_END =
                ' nQ1.FinishTime and then records "Q1_END" in UpdatedProperties.
                readCode.AppendFormat("    returnValue.{2} = n{1}.FinishTime{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Me.Name, String.Format(fieldColumn.FieldFormat, thisField.Name))

            End If
        End If

        Return readCode.ToString
    End Function


End Class
