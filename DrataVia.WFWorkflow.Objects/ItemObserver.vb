' Maps one row of the observer table to an object whose content ids are stored in a single
' semicolon-separated string column and exposed as a list of integers. Equality and hashing use
' only Id.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "WIOB_ITEM_OBSERVER")>
Public Class ItemObserver

    <DMPIdProperty("IOB_N_ID")>
    Public Property Id As Integer

    <DMPProperty("IOB_PRO_N_ID")>
    Public Property ProcessId As Integer

    <DMPProperty("[IOB_C_FIELDNAME]")>
    Public Property FieldName As String


    <DMPProperty("[IOB_C_CONTENTIDS]")>
    Friend Property ContentIdInfo As String
    ''' <summary>
    ''' Each read builds a new list from ContentIdInfo, so changing the returned list never writes
    ''' back; assign a new sequence to store changes.
    ''' </summary>
    Public Property ContentIds As IEnumerable(Of Integer)
        Get
            Dim result As New List(Of Integer)

            If String.IsNullOrWhiteSpace(ContentIdInfo) Then
                Return result
            End If

            ' Blank and non-numeric pieces are dropped, so "3;;x;7" yields 3 and 7.
            result.AddRange((From v In ContentIdInfo.Split(";"c) Where Not String.IsNullOrWhiteSpace(v) And IsNumeric(v)
                             Select CType(v, Integer)))

            Return result
        End Get
        Set(value As IEnumerable(Of Integer))
            ' Null or empty input stores an empty string, which the getter reads back as an empty
            ' list.
            If value Is Nothing OrElse Not value.Any Then
                Me.ContentIdInfo = String.Empty
            Else
                Me.ContentIdInfo = String.Join(";", value)
            End If
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.Id = DirectCast(obj, ItemObserver).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
