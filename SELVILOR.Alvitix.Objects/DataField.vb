''' <summary>
''' One column of a form's table, made from a form field and one of its data settings (see
''' Management.DataFields.GetDataFields). Id is the form field's, DataId the data setting's, so
''' several columns can share one Id.
''' </summary>
<Serializable()>
Public Class DataField

    Public Property Id As Integer
    Public Property DataId As Integer
    Public Property Name As String
    Public Property ColumnName As String
    Public Property DefaultValue As String
    Public Property FieldSize As Integer
    Public Property FieldType As Constants.FieldTypeValues
    Public Property IsNullable As Boolean
    ''' <summary>
    ''' The form field is marked for deletion; its column is dropped when the form is published.
    ''' </summary>
    Public Property Delete As Boolean
    Public Property PublishDate As Nullable(Of Date)

End Class
