' Exposes a web method as a form data source. ExecuteDataSource builds a WebServices helper from
' EndPointUrl, prefixing site-relative paths with the request's site URL. It converts each
' parameter's text to the type named in its Type, calls MethodName, and passes the result to
' ConvertToDataTable. That method shapes the table from the first element: simple values give one
' VALUE column, other objects one column per public property, typed by GetColumnType. EndPointUrl
' and MethodName are kept in the base configuration, and Events logs the start, each parameter and
' the end.
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring

''' <summary>
''' Objeto de acceso a datos a traves de Web Services
''' </summary>
<Serializable()>
Public Class WebServiceDS
    Inherits DataSource

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.WebServiceDS"
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="objDataSource"></param>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.WebServiceDS"
    End Sub

    ''' <summary>
    ''' Especifica la url del web service.
    ''' </summary>
    Public Property EndPointUrl As String
        Get
            Return ReadConfiguration("EndPointUrl", "")
        End Get
        Set(value As String)
            WriteConfiguration("EndPointUrl", value)
        End Set
    End Property

    ''' <summary>
    ''' Es el nombre del web method a ejecutar
    ''' </summary>
    Public Property MethodName As String
        Get
            Return ReadConfiguration("MethodName", "")
        End Get
        Set(value As String)
            WriteConfiguration("MethodName", value)
        End Set
    End Property

#Region "Interface to implement"

    ''' <summary>
    ''' Reports no dependency fields whatever the parameters hold, unlike a datasource that scans
    ''' its parameters for field references.
    ''' </summary>
    Public Overrides Function GetDependencyFields() As IEnumerable(Of String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Name of the datasource. Control will use it to name the DataTable in the response
    ''' </summary>
    Public Overrides ReadOnly Property DataSourceName As String
        Get
            ' Same text ConvertToDataTable puts in TableName, so the table and the datasource
            ' share a name.
            Return MethodName
        End Get
    End Property

    ''' <summary>
    ''' Image to show in the UI designer for this datasource
    ''' </summary>
    Public Overrides ReadOnly Property ImageFile As String
        Get
            Return "~/WFResources/FormsMobile/Images/Editor/webservice.png"
        End Get
    End Property

    ''' <summary>
    ''' Datasource type
    ''' </summary>
    Public Overrides ReadOnly Property Type As String
        Get
            Return "WEBSERVICE"
        End Get
    End Property

    ''' <summary>
    ''' Executes the datasource and returns the results
    ''' </summary>
    ''' <param name="params">Parameters expected by the datasource</param>
    ''' <returns>DataTable with the data collected that will be used to drive other fields in the forms</returns>
    Public Overrides Function ExecuteDataSource(ByVal params As System.Collections.Generic.List(Of DataSource.Parameter), Optional ByVal useTestValues As Boolean = False) As System.Data.DataTable
        Dim wsHelper As WebServices

        If EndPointUrl.StartsWith("/") Then
            Dim wsUrl As String = DrataVia.ValdaRex.Management.Settings.Request.SiteURL.ToLower & EndPointUrl
            wsUrl = wsUrl.Substring(0, 10) & wsUrl.Substring(10).Replace("//", "/")
            wsHelper = New WebServices(wsUrl, "")
        Else
            wsHelper = New WebServices(EndPointUrl, "")
        End If

        Dim res As New DataTable
        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"WebService Start : {MethodName}", EventCodes.GeneralInfo, Nothing)

        ' With a blank MethodName nothing is called, and the result is an empty DataTable with no
        ' name or columns.
        If wsHelper IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(MethodName) Then
            Dim paramList As New List(Of Object)
            Dim values As Object()
            Dim wsResult As Object
            Dim tmpEnum As System.Collections.IEnumerable

            If params IsNot Nothing AndAlso params.Count > 0 Then
                ' useTestValues picks TestValue over ExecValue for every parameter. Converted
                ' values are added in list order.
                If useTestValues Then
                    For i As Integer = 0 To params.Count - 1
                        paramList.Add(GetValueAsObject(params(i).TestValue, params(i).Type))
                        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"Parameter : {params(i).Name} - {params(i).TestValue}", EventCodes.GeneralInfo, Nothing)
                    Next
                Else
                    For i As Integer = 0 To params.Count - 1
                        paramList.Add(GetValueAsObject(params(i).ExecValue, params(i).Type))
                        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"Parameter : {params(i).Name} - {params(i).ExecValue}", EventCodes.GeneralInfo, Nothing)
                    Next
                End If
            End If

            If paramList IsNot Nothing AndAlso paramList.Any Then
                values = paramList.ToArray
            Else
                ' An empty array when there are no parameters: ExecuteMethod counts them.
                values = New Object() {}
            End If

            'Ejecuta el metodo receptor del evento
            wsResult = wsHelper.ExecuteMethod(MethodName, values, WebServices.ReturnTypeDef.Objects)

            ' String implements IEnumerable (of Char), so it is excluded here and wrapped as a
            ' single item. Otherwise a string result would become one row per character. A Nothing
            ' result also takes the else branch.
            tmpEnum = TryCast(wsResult, System.Collections.IEnumerable)
            If tmpEnum IsNot Nothing AndAlso Not wsResult.GetType() = System.Type.GetType("System.String") Then
                Dim objType = tmpEnum.GetType
                res = ConvertToDataTable(tmpEnum)
            Else
                ' A Nothing result becomes a one-item list whose first element is Nothing, so
                ' ConvertToDataTable returns a table with no columns or rows.
                Dim items As New List(Of Object)
                items.Add(wsResult)
                res = ConvertToDataTable(items)
            End If
        End If

        Events.Raise(EventTypes.Information, "ALVITIX.Datasources", $"WebService End : {MethodName}", EventCodes.GeneralInfo, Nothing)
        Return res
    End Function

    ''' <summary>
    ''' A type name that Type.GetType cannot resolve leaves the value as a string. Enums are parsed
    ''' by member name or number. Other types go through Convert.ChangeType, which throws when the
    ''' text does not convert, e.g. "abc" to System.Int32.
    ''' </summary>
    Private Function GetValueAsObject(value As String, valueType As String) As Object
        Dim targetType As System.Type = System.Type.GetType(valueType)
        If targetType Is Nothing Then Return value

        If targetType.IsEnum Then
            Return [Enum].Parse(targetType, value)
        End If

        Return Convert.ChangeType(value, targetType)
    End Function

    Private Function ConvertToDataTable(source As IEnumerable) As System.Data.DataTable
        Dim dt As New DataTable
        dt.TableName = MethodName

        'Se inicializa la tabla con todo tipo de items, siempre y cuando sea una tabla
        Dim properties As Reflection.PropertyInfo() = Nothing
        ' The first element alone decides the table's shape. An empty source, or one whose first
        ' element is Nothing, yields a table with no columns.
        If source IsNot Nothing AndAlso source.Cast(Of Object).ElementAtOrDefault(0) IsNot Nothing Then
            Dim objType = source.Cast(Of Object).ElementAtOrDefault(0).GetType
            If System.Type.GetType("System.String") = objType OrElse System.Type.GetType("System.Boolean") = objType OrElse
                System.Type.GetType("System.Byte") = objType OrElse System.Type.GetType("System.DateTime") = objType OrElse System.Type.GetType("System.Decimal") = objType OrElse
                System.Type.GetType("System.Double") = objType OrElse System.Type.GetType("System.Single") = objType OrElse System.Type.GetType("System.Int32") = objType OrElse
                System.Type.GetType("System.UInt32") = objType OrElse System.Type.GetType("System.Int64") = objType OrElse System.Type.GetType("System.UInt64") = objType OrElse
                System.Type.GetType("System.Int16") = objType OrElse System.Type.GetType("System.Char") = objType OrElse System.Type.GetType("System.UInt16") = objType OrElse
            System.Type.GetType("System.SByte") = objType Then
                ' The column takes the first element's type, so later items are stored into a
                ' column of that type. A Nothing item is kept as a DBNull row.
                dt.Columns.Add("VALUE", objType)

                For Each item In source
                    Dim row As DataRow = dt.NewRow
                    row("VALUE") = If(item, DBNull.Value)
                    dt.Rows.Add(row)
                Next
                Return dt
            Else
                ' Later items are read through these PropertyInfo objects from the first element's
                ' type, so each item must be of that type or derive from it.
                properties = source.Cast(Of Object).ElementAtOrDefault(0).GetType.GetProperties
            End If
        End If

        If properties IsNot Nothing AndAlso properties.Any Then
            dt.Columns.AddRange((From p In properties Select New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray)
            For Each item In source
                ' Nothing items are skipped here, while the VALUE branch keeps them as DBNull
                ' rows.
                If item IsNot Nothing Then
                    Dim row As DataRow = dt.NewRow
                    For Each p As Reflection.PropertyInfo In properties
                        row(p.Name) = If(p.GetValue(item, Nothing), DBNull.Value)
                    Next
                    dt.Rows.Add(row)
                End If
            Next
        End If

        Return dt
    End Function
    Private Function GetColumnType(baseType As System.Type) As System.Type
        ' DataColumn does not accept Nullable(Of T), so nullable types are mapped by their
        ' FullName, which includes the type argument. Nullable(Of DateTime) becomes Date and
        ' Nullable(Of Boolean) becomes Boolean. Any other nullable, e.g. Nullable(Of Integer),
        ' becomes String, which receives the boxed value when a row is filled.
        If Not baseType.FullName.ToLower.Contains("nullable") Then Return baseType

        If baseType.FullName.ToLower.Contains("date") Then Return GetType(Date)
        If baseType.FullName.ToLower.Contains("boolean") Then Return GetType(Boolean)

        Return GetType(String)
    End Function
#End Region

End Class
