#Region " Using... "

Imports System.Web
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Xml
Imports DrataVia.SelbeRa.Structs
Imports System.Collections
Imports DrataVia.Data
Imports System.Data
Imports DrataVia.Providers
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring
Imports DrataVia.DataAccess
Imports DrataVia.Library
Imports DrataVia.ConnectionString

#End Region


Public Class DataTools

#Region " CurrentUserId... "

    ''' <summary>
    ''' Returns 0 when no current user is set, so callers see 0 as "no user" rather than getting a
    ''' null reference.
    ''' </summary>
    Public Shared Function CurrentUserId() As Integer
        If Not DrataVia.ValdaRex.Management.Settings.CurrentUser Is Nothing Then
            Return DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
        Else
            Return 0
        End If
    End Function

#End Region


#Region " GetProviderType... "

    Public Shared Function GetProviderType() As DrataVia.Providers.ConnectionStringProvider.ProviderTypes
        ' Resolves the connection from the alias given by Constantes.GetConnectionAlias; only its
        ' provider type is used.
        Dim oWFConnection As New DrataVia.ConnectionString.Connection(DrataVia.SelbeRa.Structs.Constantes.GetConnectionAlias)

        Return oWFConnection.ProviderType

    End Function

#End Region

#Region " GetProcedureParams ... "

    ''' <summary>
    ''' Returns the parameters of a given stored procedure
    ''' </summary>
    ''' <param name="ConnectionAlias"></param>
    ''' <param name="ProcedureName"></param>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetProcedureParams(ConnectionAlias As String, ProcedureName As String, UserID As Integer)

        Dim dao As New DrataVia.Data.DataAccess
        ' The session is opened before the Try, so the Finally that closes it covers every path
        ' from here on.
        Dim sess As String = dao.StartSession(ConnectionAlias)
        Dim command As New DACommand
        Dim oPDatable As New DataTable
        Dim oWFConnection As New DrataVia.ConnectionString.Connection(ConnectionAlias)


        Try

            ' The provider type of the alias picks how parameter metadata is queried, and each
            ' branch fills oPDatable from the same session.
            Select Case oWFConnection.ProviderType

                Case ConnectionStringProvider.ProviderTypes.MSSql, ConnectionStringProvider.ProviderTypes.MSSqlCompatibility

                    command.CommandText = "sp_help"

                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New DAParameter("@objname", DATypes.varchar, 200))
                    command.Parameters("@objname").Value = ProcedureName

                    ' The third argument picks which result set of sp_help is read; index 1 is
                    ' tried first.
                    oPDatable = dao.ExecuteDataTable(command, sess, 1)

                    ' An empty TableName is taken to mean result set 1 was not usable. The code
                    ' then reads result set 0 and drops its first row.
                    If oPDatable.TableName = "" Then
                        oPDatable = dao.ExecuteDataTable(command, sess, 0)

                        ' Guards RemoveAt so an empty result set does not throw.
                        If oPDatable.Rows.Count > 0 Then
                            oPDatable.Rows.RemoveAt(0)
                        End If

                    End If

                Case ConnectionStringProvider.ProviderTypes.OracleManaged, ConnectionStringProvider.ProviderTypes.OracleNetManaged
                    ' Each name gets an '@' prefix so rows look like SQL Server parameter names.
                    ' The procedure name is upper-cased to match the catalog and its quotes are
                    ' doubled to keep the literal intact. REF CURSOR arguments are excluded, and
                    ' NVL turns a missing length into 0.
                    command.CommandText = "select '@' || argument_name as parameter_name,pls_type as type,NVL(data_length,0) as length " & _
                                          " from user_arguments where object_name='" & ProcedureName.ToUpper.Replace("'", "''") & "' and data_type<>'REF CURSOR'"
                    command.CommandType = CommandType.Text
                    oPDatable = dao.ExecuteDataTable(command, sess, 0)
                Case ConnectionStringProvider.ProviderTypes.MySQL
                    ' Thrown inside the Try, so it is logged by the Catch below and the caller
                    ' gets Nothing.
                    Throw New Exception("MySQL procedure read not implemented!")

                Case Else
                    Throw New Exception("Procedure read not implemented for this database!")

            End Select

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SelbeRa Procedure", ex.ToString, EventCodes.selbeRaProcedure)
            ' On any error the caller receives Nothing, not an empty table, and must check for it.
            oPDatable = Nothing
        Finally
            dao.Close(sess)
            ' Close and Dispose run on success and failure alike.
            dao.Dispose()
        End Try

        Return oPDatable

    End Function

#End Region

#Region " ConvertToDataTable ... "
    ''' <summary>
    ''' Converts an enumerable into a datatable
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Public Shared Function ConvertToDataTable(source As IEnumerable, methodName As String) As DataTable
        ' The table is named after methodName, so even the empty early returns carry that name.
        Dim dt As New DataTable
        dt.TableName = methodName
        Dim columns As PropertyInfo() = Nothing
        Dim dataTableForPims As DataTable

        If Not source Is Nothing Then
            ' Only the first element decides the shape. If it is Nothing, an empty named table is
            ' returned and later elements are not inspected.
            If source(0) Is Nothing Then
                Return dt
            End If

            ' If the first element is a DataTable, XmlElement or primitive, that table is returned
            ' and the rest of the source is ignored. For example, a list of the integers 5 and 7
            ' yields one row with column "Int32" holding 5.
            dataTableForPims = GetPrimitiveType(source(0))

            '' In case of primitive type
            If Not dataTableForPims Is Nothing Then
                dataTableForPims.TableName = methodName
                Return dataTableForPims
            End If
            columns = source(0).GetType().GetProperties()
        End If

        ' Covers a Nothing source, and also a type with no public properties, which yields an
        ' empty table with no columns.
        If columns Is Nothing OrElse Not columns.Any() Then
            Return dt
        End If

        ' Column types go through GetColumnType because DataColumn cannot use a Nullable type
        ' directly.
        dt.Columns.AddRange(columns.[Select](Function(p) New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray())

        '' Add rows
        For Each obj As Object In source
            '' New row
            If Not obj Is Nothing Then
                Dim dr As DataRow = dt.NewRow()

                '' Copy values of current object's properties

                For Each [property] As PropertyInfo In columns
                    Try
                        ' The PropertyInfo objects come from the first element's type and are
                        ' applied to every later element.
                        Dim objValue As Object = [property].GetValue(obj, Nothing)

                        If Not objValue Is Nothing Then
                            ' Nothing values are skipped, so the cell stays DBNull.
                            dr([property].Name) = objValue  ''Adds value at last row
                        End If
                    Catch ex1 As Exception
                        ' The error is logged and the row is still added, with that cell left
                        ' empty.
                        Events.Raise(EventTypes.Error, "ConvertToDataTable", ex1.ToString, EventCodes.ConvertToDatatable, Nothing)
                    End Try
                Next
                dt.Rows.Add(dr)
            End If
        Next
        Return dt
    End Function

#End Region

#Region " ConvertToDataSet ... "
    ''' <summary>
    ''' Converts an enumerable's properties into datatables and adds them to a dataset.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Public Shared Function ConvertToDataSet(source As Object, methodName As String) As DataSet
        ' A Nothing source yields a DataSet with no tables.
        Dim ds As New DataSet
        If source Is Nothing Then
            Return ds
        End If
        '' Add primitive type in Dataset only if not nothing
        Dim dataTableForPims As DataTable = GetPrimitiveType(source)
        If Not dataTableForPims Is Nothing Then
            dataTableForPims.TableName = methodName
            ' AddTableToDataSet is needed because a table parsed from XML still belongs to the
            ' DataSet it was read into, and a DataTable cannot be added to a second DataSet.
            AddTableToDataSet(ds, dataTableForPims)
            Return ds
        End If
        Dim columns As PropertyInfo() = source.[GetType]().GetProperties()
        ' The main table, named methodName, holds exactly one row made of the object's scalar
        ' properties.
        Dim dt As DataTable = ds.Tables.Add(methodName)

        If columns IsNot Nothing AndAlso columns.Any() Then

            ' Columns are created for all properties, collection ones included; those are removed
            ' again further down.
            dt.Columns.AddRange(columns.[Select](Function(p) New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray())

            '' Add non-collection-type properties in first table row
            Dim dr As DataRow = dt.NewRow()
            ' First pass: only non-collection properties are copied into the single row.
            For Each [property] As PropertyInfo In columns.Where(Function(p) Not IsCollection(p.PropertyType)).[Select](Function(p) p)
                Try
                    Dim objValue As Object = [property].GetValue(source, Nothing)
                    If Not objValue Is Nothing Then
                        dr([property].Name) = objValue  ''Add value at first row
                    End If
                Catch ex1 As Exception
                    Events.Raise(EventTypes.Error, "ConvertToDataSet", ex1.ToString, EventCodes.ConvertToDatatable, Nothing)
                End Try
            Next
            dt.Rows.Add(dr)

            '' Add collection type properties
            For Each [property] As PropertyInfo In columns.Where(Function(p) IsCollection(p.PropertyType)).[Select](Function(p) p)
                ' The placeholder column of a collection property is dropped because its items go
                ' into their own table. For example, an object with Name As String and Items As
                ' List(Of Item) gives table methodName with column Name and one row, plus table
                ' "Items" with one row per Item.
                Dim c As DataColumn = (From col As DataColumn In dt.Columns Where col.ColumnName = [property].Name Select col).FirstOrDefault()
                If Not c Is Nothing Then
                    dt.Columns.Remove(c)
                End If

                '' Gets property of collection type
                Dim orlistRaw As IEnumerable = DirectCast([property].GetValue(source, Nothing), IEnumerable)
                ' Cast(Of Object) lets Any and indexing work on non-generic enumerables. A Nothing
                ' or empty collection adds no table.
                Dim orlist As IEnumerable(Of Object) = If(orlistRaw Is Nothing, Nothing, orlistRaw.Cast(Of Object)())
                '' Add table in dataset
                If orlist IsNot Nothing AndAlso orlist.Any Then
                    ' The table takes the property's name. A DataSet cannot hold two tables with
                    ' the same name, so this Add fails if methodName equals a collection
                    ' property's name.
                    Dim singleDt = ds.Tables.Add([property].Name)

                    '' In case of primitive collection type
                    If IsPrimitiveType(orlist(0).[GetType]()) Then
                        '' Add column
                        singleDt.Columns.Add(New DataColumn("value", GetColumnType(orlist(0).[GetType]())))

                        '' Add value rows
                        For Each obj As Object In orlist
                            '' New row
                            Dim drsingle As DataRow = singleDt.NewRow()

                            '' Copy objects
                            Try
                                If Not obj Is Nothing Then
                                    ' A collection of primitives gets one "value" column, typed
                                    ' from the first item.
                                    drsingle("value") = obj
                                End If
                            Catch ex1 As Exception
                                Events.Raise(EventTypes.Error, "ConvertToDataSet", ex1.ToString, EventCodes.ConvertToDatatable, Nothing)
                            End Try

                            ' A row is added even for a Nothing item, so row count matches item
                            ' count.
                            singleDt.Rows.Add(drsingle)
                        Next
                    Else
                        ' Columns for complex items come from the first item's type and are
                        ' applied to every item.
                        Dim objectPropList As PropertyInfo() = orlist(0).[GetType]().GetProperties()

                        singleDt.Columns.AddRange(objectPropList.[Select](Function(p) New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray())

                        '' Add value rows
                        For Each obj As Object In orlist
                            '' New row
                            Dim drsingle As DataRow = singleDt.NewRow()

                            '' Copy objects
                            For Each propo As PropertyInfo In objectPropList
                                Try
                                    Dim objValue As Object = propo.GetValue(obj, Nothing)

                                    If Not objValue Is Nothing Then
                                        drsingle(propo.Name) = objValue  ''Add value at last row
                                    End If
                                Catch ex1 As Exception
                                    Events.Raise(EventTypes.Error, "ConvertToDataSet", ex1.ToString, EventCodes.ConvertToDatatable, Nothing)
                                End Try
                            Next

                            ' Each item becomes a row, with any unreadable or Nothing properties
                            ' left as DBNull.
                            singleDt.Rows.Add(drsingle)
                        Next
                    End If
                End If
            Next
        End If
        Return ds
    End Function

#End Region

#Region " AddTableToDataSet ... "
    ''' <summary>
    ''' Adds a table to a dataset eliminating the previous reference to other Dataset
    ''' </summary>
    ''' <param name="destDataSet"></param>
    ''' <param name="sourceTable"></param>
    Public Shared Sub AddTableToDataSet(ByRef destDataSet As DataSet, sourceTable As DataTable)
        ' A DataTable can belong to only one DataSet, so it is first removed from its current
        ' owner, matched by table name.
        Dim tableDataSet As DataSet = sourceTable.DataSet
        If Not tableDataSet Is Nothing Then
            tableDataSet.Tables.Remove(sourceTable.TableName)
        End If
        destDataSet.Tables.Add(sourceTable)
    End Sub

#End Region

#Region " IsCollection ... "
    ''' <summary>
    ''' Detect if the specified type is an IEnumerable
    ''' this is used for converting enumerable object properties to dataseta
    ''' </summary>
    ''' <param name="pType"></param>
    ''' <returns></returns>
    Private Shared Function IsCollection(pType As Type) As Boolean
        '' String is excluded because string is an enumerable object type
        Return Not pType Is GetType(String) AndAlso GetType(IEnumerable).IsAssignableFrom(pType)
    End Function

#End Region

#Region " GetPrimitiveType ... "
    ''' <summary>
    ''' Checks that if the given object is a primitive type then returns its datatable
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Private Shared Function GetPrimitiveType(source As Object) As DataTable
        ' Nothing tells callers to fall back to reflection over properties.
        If source Is Nothing Then
            Return Nothing
        End If

        Dim sourceType As Type = source.[GetType]()
        ' An exact type match, so a class derived from DataTable is not taken here. The same
        ' instance is returned, not a copy.
        If sourceType = GetType(DataTable) Then
            Return DirectCast(source, DataTable)
        ElseIf source.[GetType]() = GetType(XmlElement) Then
            Dim ds As New DataSet()
            ' The element is serialized to text and re-parsed by ReadXml, which infers tables from
            ' the XML; only the first inferred table is returned.
            ds.ReadXml(GetStream(DirectCast(source, XmlElement).OuterXml))
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If
            ' XML from which no table is inferred gives an empty table rather than Nothing, so
            ' callers still stop here.
            Return New DataTable()
        ElseIf IsPrimitiveType(sourceType) Then
            '' Create a datatable in case T is primitive type and adds a single record in it.
            Dim dt As New DataTable()
            ' The single column is named after the type, e.g. "String" or "Int32", and holds one
            ' row with the value.
            dt.Columns.Add(sourceType.Name, sourceType)
            Dim dr As DataRow = dt.NewRow()
            dr(sourceType.Name) = source
            dt.Rows.Add(dr)
            Return dt
        Else
            ' Any other type, including enums, Guid and Nullable values, returns Nothing and goes
            ' through the reflection path.
            Return Nothing
        End If
    End Function
#End Region

#Region " IsPrimitiveType ... "
    ''' <summary>
    ''' Checks that if the given type is primitive or not
    ''' </summary>
    ''' <param name="T"></param>
    ''' <returns></returns>
    Private Shared Function IsPrimitiveType(T As Type) As Boolean
        ' An exact match against a fixed list of core value types plus String; any type not in the
        ' list is treated as complex.
        Return Type.GetType("System.String") = T OrElse Type.GetType("System.Boolean") = T OrElse Type.GetType("System.Byte") = T OrElse Type.GetType("System.DateTime") = T _
            OrElse Type.GetType("System.Decimal") = T OrElse Type.GetType("System.Double") = T OrElse Type.GetType("System.Single") = T OrElse Type.GetType("System.Int32") = T _
            OrElse Type.GetType("System.UInt32") = T OrElse Type.GetType("System.Int64") = T OrElse Type.GetType("System.UInt64") = T OrElse Type.GetType("System.Int16") = T _
            OrElse Type.GetType("System.Char") = T OrElse Type.GetType("System.UInt16") = T OrElse Type.GetType("System.SByte") = T
    End Function
#End Region

#Region " GetStream ... "
    ''' <summary>
    ''' Converts an xml string to a stream
    ''' </summary>
    ''' <param name="xmlText"></param>
    ''' <returns></returns>
    Private Shared Function GetStream(xmlText As String) As System.IO.Stream
        ' The text is encoded as UTF-8 bytes so ReadXml can consume it as a stream.
        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xmlText))
    End Function
#End Region

#Region " GetColumnType ... "
    ''' <summary>
    ''' helper to convert nullable data type or nullable values new DataColumn(p.Name, GetColumnType(p.PropertyType))) -- p.propertytype can be something like  this: } [DataSet.IsPrimaryUser.Nullable`1[System.Boolean]] System.String
    ''' </summary>
    ''' <param name="baseType"></param>
    ''' <returns></returns>
    Private Shared Function GetColumnType(baseType As Type) As Type
        ' Nullable is detected by the text of the full type name. Any non-Nullable type is
        ' returned as is.
        If Not baseType.FullName.ToLower.Contains("nullable") Then
            Return baseType
        Else
            'retry string like System.Nullable`1[System.DateTimeOffset] as Date time 
            If baseType.FullName.ToLower.Contains("date") Then
                ' For example, System.Nullable`1[System.DateTimeOffset] contains "date" and
                ' becomes Date. A nullable Integer has neither "date" nor "boolean" in its name,
                ' so it falls through to String.
                Return GetType(Date)
            ElseIf baseType.FullName.ToLower.Contains("boolean") Then
                Return GetType(Boolean)
            Else
                Return GetType(String)
            End If
        End If
    End Function
#End Region

    Public Shared Function Execute(ConnectionAlias As String, ProcedureName As String, Parametros As ArrayList) As DataTable

        Dim dao As New DrataVia.Data.DataAccess
        Dim sess As String = dao.StartSession(ConnectionAlias)
        ' Initialized here so that on error the caller gets an empty table rather than Nothing,
        ' unlike GetProcedureParams.
        Dim dt As New DataTable
        Dim valParam As String
        Dim typeParam As DATypes
        Dim lenParam As Integer
        Dim valValor As String


        Try

            Dim command As New DrataVia.DataAccess.Controls.DACommand
            command.CommandText = ProcedureName
            command.CommandType = CommandType.StoredProcedure

            For indexParam = 0 To Parametros.Count - 1

                valParam = Split(Parametros(indexParam), "þ")(0)
                typeParam = DAContext.GetDAType(ConnectionAlias, Split(Parametros(indexParam), "þ")(1))
                ' The length text is converted to Integer implicitly. A non-numeric length, or an
                ' entry with fewer than four parts, throws and is caught below.
                lenParam = Split(Parametros(indexParam), "þ")(2)
                valValor = Split(Parametros(indexParam), "þ")(3)

                ' A value of "NULL" in any case means the parameter is left off the command
                ' entirely.
                If valValor.ToUpper <> "NULL" Then

                    Select Case typeParam
                        ' String and binary-like types are passed through unchecked.
                        Case DATypes.nvarchar, DATypes.text, DATypes.binary, DATypes.char, DATypes.blob

                        Case DATypes.datetime
                            ' A value that does not parse as a date becomes NULL and is omitted.
                            ' Values starting with "%%" are context tokens resolved later, so they
                            ' skip the check.
                            If Not (IsDate(valValor) Or valValor.StartsWith("%%")) Then
                                valValor = "NULL"
                            End If

                        Case DATypes.float, DATypes.smallint, DATypes.decimal, DATypes.bit, DATypes.bigint
                            ' A value that does not parse as a number becomes NULL and is omitted,
                            ' unless it is a "%%" token.
                            If Not (IsNumeric(valValor) Or valValor.StartsWith("%%")) Then
                                valValor = "NULL"
                            End If

                        ' Non-numeric integer values are turned into NULL here, so the
                        ' parameter is then left off the command; "%%" values skip this check.
                        Case DATypes.integer
                            If Not (IsNumeric(valValor) Or valValor.StartsWith("%%")) Then
                                valValor = "NULL"
                            End If

                    End Select

                End If

                ' Trim is applied only here, so a value such as " null " is also omitted.
                If valValor.Trim.ToUpper <> "NULL" Then

                    command.Parameters.Add(New DAParameter(valParam, typeParam, lenParam))
                    ' "%%" tokens are replaced through Context.ReplaceContextStrs only when an
                    ' HTTP context exists. Outside a web request the raw token text is sent as the
                    ' value.
                    If valValor.StartsWith("%%") And (HttpContext.Current IsNot Nothing) Then
                        command.Parameters(valParam).Value = Context.ReplaceContextStrs(valValor)
                    Else
                        command.Parameters(valParam).Value = valValor
                    End If
                End If

            Next

            ' Only parameters that survived the checks above are sent; the procedure's own
            ' defaults apply to the rest.
            dt = dao.ExecuteDataTable(command, sess)

        Catch ex As Exception
            ' Errors are logged rather than thrown, so the caller cannot tell a failed call from
            ' one that returned no rows.
            Events.Raise(EventTypes.[Error], "WFWorkflow Procedure", ex.ToString, EventCodes.selbeRaProcedure)
        Finally
            dao.Close(sess)
            dao.Dispose()
        End Try

        Return dt

    End Function

End Class
