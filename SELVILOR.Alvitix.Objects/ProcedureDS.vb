Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataAccess
Imports DrataVia.Monitoring

''' <summary>
''' Objeto de acceso a datos a traves de procedimientos almacenados
''' </summary>
<Serializable()>
Public Class ProcedureDS
    Inherits DataSource

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Each new instance gets its own identifier.
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.ProcedureDS"
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="objDataSource"></param>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        ' A ControlClass copied from the source object is kept; it is set only when blank.
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.ProcedureDS"
    End Sub

    ''' <summary>
    ''' Identifies the connection to use to connect to the data source platform
    ''' </summary>
    Public Property ConnectionStringAlias As String
        Get
            ' "ConnectionString" is the alias used when none is configured.
            Return ReadConfiguration("ConnectionStringAlias", "ConnectionString")
        End Get

        Set(ByVal value As String)
            WriteConfiguration("ConnectionStringAlias", value)
        End Set
    End Property

    ''' <summary>
    ''' Name of the procedure to call.
    ''' </summary>
    Public Property ProcedureName As String
        Get
            ' Stored under the configuration key "Name".
            Return ReadConfiguration("Name", "")
        End Get
        Set(value As String)
            WriteConfiguration("Name", value)
        End Set
    End Property

#Region "Interface to implement"

    ''' <summary>
    ''' Name of the datasource. Control will use it to name the DataTable in the response
    ''' </summary>
    Public Overrides ReadOnly Property DataSourceName As String
        Get
            Return ProcedureName
        End Get
    End Property

    ''' <summary>
    ''' Image to show in the UI designer for this datasource
    ''' </summary>
    Public Overrides ReadOnly Property ImageFile As String
        Get
            Return "~/WFResources/FormsMobile/Images/Editor/procedure.png"
        End Get
    End Property

    ''' <summary>
    ''' Datasource type
    ''' </summary>
    Public Overrides ReadOnly Property Type As String
        Get
            Return "PROCEDURE"
        End Get
    End Property

    Public Overrides Function GetDependencyFields() As IEnumerable(Of String)
        ' Returns Nothing, not an empty list, when there are no parameters.
        If Parameters Is Nothing OrElse Parameters.Count = 0 Then Return Nothing

        ' A parameter counts as a dependency when it is a FieldParameter or its value starts
        ' with "%@".
        Dim paramValues As IEnumerable(Of DataSource.Parameter) = Parameters.Where(Function(p As DataSource.Parameter) TypeOf (p) Is DataSource.FieldParameter OrElse p.ExecValue.StartsWith("%@")).Select(Function(p) p)
        If paramValues Is Nothing OrElse paramValues.Count = 0 Then Return Nothing

        Dim resEnum As New List(Of String)
        Dim tmpField As FieldParameter
        For Each field As DataSource.Parameter In paramValues
            If Not TypeOf (field) Is FieldParameter Then
                'Figure out if value has a field reference
                tmpField = New FieldParameter
                tmpField.ExecValue = field.ExecValue
                resEnum.Add(tmpField.FieldName)
            Else
                resEnum.Add(CType(field, FieldParameter).FieldName)
            End If
        Next

        ' A field referenced by several parameters appears once per reference.
        Return resEnum
    End Function

    ''' <summary>
    ''' Executes the datasource and returns the results
    ''' </summary>
    ''' <param name="params">Parameters expected by the datasource</param>
    ''' <returns>DataTable with the data collected that will be used to drive other fields in the forms</returns>
    Public Overrides Function ExecuteDataSource(ByVal params As List(Of DataSource.Parameter), Optional ByVal useTestValues As Boolean = False) As Data.DataTable
        Dim res As New DataTable
        Dim value As String
        Dim paramType As DATypes

        'Creamos el comando
        Dim cmdExec As New DACommand
        cmdExec.CommandText = ProcedureName
        cmdExec.CommandType = CommandType.StoredProcedure

        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"Procedure Start : {ProcedureName}", EventCodes.GeneralInfo, Nothing)

        'Cargamos los parametros
        If params IsNot Nothing Then
            For Each p In params
                ' The DA type is resolved against this data source's connection alias.
                paramType = DAContext.GetDAType(Me.ConnectionStringAlias, p.Type)
                value = p.ExecValue
                ' Test values replace execution values for every parameter, including blank
                ' ones.
                If useTestValues Then
                    value = p.TestValue
                End If

                'Validamos que acepte nulos y sino validamos que el valor sea consistente con el tipo de dato
                value = ValidateParamValue(paramType, value, p.Name)

                ' A value of "null" in any case leaves the parameter out of the command
                ' entirely rather than sending a typed null.
                If Not value.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                    cmdExec.Parameters.Add(New DAParameter(p.Name, paramType))
                    cmdExec.Parameters(p.Name).Value = GetTypedValue(paramType, value)
                End If

                ' Logged after validation, so the log shows any replacement, or "null" for an
                ' omitted parameter.
                Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"Parameter : {p.Name} - {value}", EventCodes.GeneralInfo, Nothing)
            Next
        End If

        'Ejecutamos
        res = DAContext.ExecuteDataTable(Me.ConnectionStringAlias, cmdExec, "")

        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"Procedure End : {ProcedureName}", EventCodes.GeneralInfo, Nothing)

        Return res
    End Function

    Private Function ValidateParamValue(dataType As DATypes, ByVal dataValue As String, paramName As String) As String
        ' Nothing is treated as an empty string, so empty numeric input becomes "0" and an
        ' empty date is replaced by the default.
        If dataValue Is Nothing Then
            dataValue = String.Empty
        End If
        dataValue = dataValue.Trim

        ' Any casing of "null" is normalized to lowercase so the caller's check matches.
        If dataValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return "null"
        Dim defaultValue As String

        Select Case dataType
            Case DATypes.DATypeBool
                'The only valid values are true(1) or false(0)
                If dataValue.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse dataValue.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                    Return dataValue
                End If
                ' Numeric text from -1 to 1 is accepted; -1 is the VB value of True.
                If IsNumeric(dataValue) AndAlso CType(dataValue, Integer) >= -1 AndAlso CType(dataValue, Integer) <= 1 Then
                    Return dataValue
                End If

                'If we get here it means the value doesn't correspond. Do not take the risk.
                defaultValue = "0"

            Case DATypes.DATypeDecimal, DATypes.DATypeFloat, DATypes.DATypeInt, DATypes.DATypeVarNumeric, DATypes.DATypeBigInt, DATypes.DATypeNumeric, DATypes.DATypeMoney, DATypes.DATypeTiny, DATypes.DATypeLong, DATypes.DATypeSmall, DATypes.DATypeSmallMoney, DATypes.DATypeByte, DATypes.DATypeReal
                If IsNumeric(dataValue) Then
                    'La informacion es consistente
                    Return dataValue
                End If

                'If we get here it means the value doesn't correspond. Do not taker the risk.
                defaultValue = "0"

            Case DATypes.DATypeDate, DATypes.DATypeDateTime, DATypes.DATypeVarDate
                If IsDate(dataValue) Then Return dataValue

                'If we get here it means the date format is not consistent. Rely in the default value from now.
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "ALVITIX.Datasources", $"Invalid param value for {ProcedureName} : {paramName}={dataValue} Replaced by default.", EventCodes.GeneralInfo, Nothing)
                ' The replacement date is formatted in the current culture, the same culture
                ' CDate later uses to read it back.
                defaultValue = New Date(1901, 1, 1).ToString

            Case DATypes.DATypeNow
                'Server date
                If IsDate(dataValue) Then Return dataValue

                'If we get here it means the date format is not consistent. Rely in the default value from now.
                DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "ALVITIX.Datasources", $"Invalid param value for {ProcedureName} : {paramName}={dataValue} Replaced by default.", EventCodes.GeneralInfo, Nothing)
                ' For the server-date type, an invalid value is replaced by the current server
                ' time.
                defaultValue = Now.ToString

            Case Else
                'Da el tratamiento de un string
                Return dataValue
        End Select

        ' Reached only by cases that set defaultValue; valid values and strings return
        ' earlier.
        DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "ALVITIX.Datasources", $"Invalid param value for {ProcedureName} : {paramName}={dataValue}. Replaced by {defaultValue}.", EventCodes.GeneralInfo, Nothing)
        Return defaultValue
    End Function

    Private Function GetTypedValue(ByVal dataType As DATypes, dataValue As String) As Object
        Select Case dataType
            ' CBool accepts "true"/"false" and numeric text, where nonzero means True.
            Case DATypes.DATypeBool : Return CBool(dataValue)
            ' All integer widths are sent as Long, and decimal, numeric, float and money types as
            ' Double.
            Case DATypes.DATypeInt, DATypes.DATypeLong, DATypes.DATypeSmall, DATypes.DATypeTiny, DATypes.DATypeBigInt, DATypes.DATypeByte : Return CLng(dataValue)
            Case DATypes.DATypeDecimal, DATypes.DATypeFloat, DATypes.DATypeSmallMoney, DATypes.DATypeMoney, DATypes.DATypeReal, DATypes.DATypeVarNumeric, DATypes.DATypeNumeric : Return CDbl(dataValue)
            Case DATypes.DATypeDate, DATypes.DATypeDateTime, DATypes.DATypeNow, DATypes.DATypeVarDate : Return CDate(dataValue)
            Case Else : Return dataValue
        End Select
    End Function

#End Region

End Class
