''' <summary>
''' Objeto de acceso a datos de los formularios Alvitix
''' </summary>
<Serializable()>
Public Class AlvitixDS
    Inherits DataSource

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        ' A ControlClass copied from the source object is kept; it is set only when blank.
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.AlvitixDS"
    End Sub

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.AlvitixDS"
    End Sub

    ''' <summary>
    ''' The mobile form whose records the source reads.
    ''' </summary>
    Public Property SourceFormId As Integer
        Get
            Return ReadConfiguration(Of Integer)("FormId", 0)
        End Get
        Set(value As Integer)
            WriteConfiguration("FormId", value)
        End Set
    End Property

    ''' <summary>
    ''' The records of the source form (its data table), those whose columns named by the parameters
    ''' hold the parameters' values.
    ''' </summary>
    Public Overrides Function ExecuteDataSource(ByVal params As List(Of DataSource.Parameter), Optional ByVal useTestValues As Boolean = False) As DataTable
        Dim sourceForm As Form = DrataVia.DataMapper.DBContext.GetItem(Of Form)(SourceFormId)
        If sourceForm Is Nothing OrElse String.IsNullOrWhiteSpace(sourceForm.TableName) Then Return Nothing
        Dim cmd As New DrataVia.DataAccess.Controls.DACommand($"SELECT * FROM {sourceForm.TableName}") With {.CommandType = CommandType.Text}
        If params IsNot Nothing AndAlso params.Any() Then
            cmd.CommandText &= " WHERE " & String.Join(" AND ", params.Select(Function(p, i) $"{p.Name} = @P{i}"))
            For i As Integer = 0 To params.Count - 1
                cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter($"@P{i}", If(useTestValues, params(i).TestValue, params(i).ExecValue), DrataVia.DataAccess.Controls.DATypes.DAVarChar))
            Next
        End If
        Dim res = DrataVia.DataAccess.DAContext.ExecuteDataTable(Constants.AlvitixDBName(), cmd, "")
        res.TableName = DataSourceName
        Return res
    End Function

End Class
