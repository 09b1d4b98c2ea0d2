''' <summary>
''' A reference to one return value of a data source, written as text between the "%@" and "@%"
''' markers.
''' </summary>
<Serializable()> Public Class DataSourceValue

    Public DataSourceId As Integer
    Public DataSourceName As String
    Public DataSourceReturnValueName As String

    Public Const DataSourceIdentifier As String = "%@"
    Public Const DataSourceIdentifierInverted As String = "@%"

    Public Sub New()

    End Sub

    Public Sub New(dsId As Integer, dsName As String, dsReturnValueName As String)
        DataSourceId = dsId
        DataSourceName = dsName
        DataSourceReturnValueName = dsReturnValueName
    End Sub

    Public Property Value() As String
        Get
            ' For example, name "Orders", id 5 and return value "Total" give
            ' "%@Orders[5].Total@%".
            Return String.Format("{0}{1}[{2}].{3}{4}", DataSourceIdentifier, DataSourceName, DataSourceId, DataSourceReturnValueName, DataSourceIdentifierInverted)
        End Get
        Set(value As String)
            ' Text not starting with "%@" is ignored and leaves the fields unchanged.
            ' Otherwise the name is the text before "[" and the return value is the text after
            ' the first "].".
            If value.StartsWith(DataSourceIdentifier) Then
                DataSourceName = value.Replace(DataSourceIdentifier, String.Empty).Split("["c)(0)
                DataSourceId = CInt(DrataVia.Library.Text.GetEnclosedContent(value, "[", "]"))
                DataSourceReturnValueName = value.Substring(value.IndexOf("].") + 2).Replace(DataSourceIdentifierInverted, String.Empty)
            End If
        End Set
    End Property
End Class
