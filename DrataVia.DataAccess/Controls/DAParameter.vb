' Describes one command parameter: name, type, direction, value, sizing, and the source column and
' row version for values drawn from a data row. Every constructor sets SourceVersion to Current
' and Direction to Input, and fills only the members it takes. The rest keep their type defaults,
' so Value stays Nothing and Size, Precision and Scale stay 0 unless set.
Namespace Controls
    <Serializable()>
    Public Class DAParameter
        ''' <summary>
        ''' Backs the read-only IsNullable; no member here writes it, so it keeps its False initial
        ''' value.
        ''' </summary>
        Private _nullable As Boolean = False

        ''' <summary>DB Type</summary>
        Public Property DbType() As DATypes

        ''' <summary>Direction</summary>
        Public Property Direction() As ParameterDirection

        ''' <summary>Is Nullable</summary>
        Public ReadOnly Property IsNullable() As Boolean
            Get
                Return _nullable
            End Get
        End Property

        ''' <summary>Parameter Name</summary>
        Public Property ParameterName() As String

        ''' <summary>Source Column</summary>
        Public Property SourceColumn() As String

        ''' <summary>Source Version</summary>
        Public Property SourceVersion() As DataRowVersion

        ''' <summary>Value</summary>
        Public Property Value() As Object

        ''' <summary>Parameter Precision</summary>
        Public Property Precision() As Byte

        ''' <summary>Parameter Scale</summary>
        Public Property Scale() As Byte

        ''' <summary>Parameter Size</summary>
        Public Property Size() As Integer

        Public Sub New()
            SourceVersion = DataRowVersion.Current
            DbType = DATypes.None
            Direction = ParameterDirection.Input
        End Sub

        ''' <summary>
        ''' Unlike the value overloads, this sets DbType from the argument and leaves Value as
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal parameterName As String, ByVal type As DATypes)
            Me.SourceVersion = DataRowVersion.Current
            Me.ParameterName = parameterName
            Me.Direction = ParameterDirection.Input
            Me.DbType = type
        End Sub

        ''' <summary>
        ''' When the second argument is typed as DATypes, overload resolution picks the (String,
        ''' DATypes) constructor instead, so an enum meant as the value must be passed as Object to
        ''' land here.
        ''' </summary>
        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Me.SourceVersion = DataRowVersion.Current
            Me.ParameterName = parameterName
            Me.Value = value
            Me.DbType = DATypes.None
            Me.Direction = ParameterDirection.Input
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal parameterValue As Object, ByVal databaseType As DATypes)
            Me.SourceVersion = DataRowVersion.Current
            Me.ParameterName = parameterName
            Me.Value = parameterValue
            Me.DbType = databaseType
            Me.Direction = ParameterDirection.Input
        End Sub

        ''' <summary>
        ''' Value is left as Nothing; this and the next overload are the only constructors that set
        ''' Size.
        ''' </summary>
        Public Sub New(ByVal parameterName As String, ByVal databaseType As DATypes, ByVal size As Integer)
            Me.SourceVersion = DataRowVersion.Current
            Me.ParameterName = parameterName
            Me.DbType = databaseType
            Me.Size = size
            Me.Direction = ParameterDirection.Input
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal databaseType As DATypes, ByVal size As Integer, ByVal sourceColumn As String)
            Me.SourceVersion = DataRowVersion.Current
            Me.ParameterName = parameterName
            Me.DbType = databaseType
            Me.Size = size
            Me.SourceColumn = sourceColumn
            Me.Direction = ParameterDirection.Input
        End Sub

    End Class
End Namespace
