' Maps a row of WMVL_MARKER_VALUES: an Id plus a field name and its string value. Equality and
' hashing use Id only.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WMVL_MARKER_VALUES")>
Public Class MarkerValue

#Region "Propriedades"
    Private _Id As Integer
    Private _FieldName As String
    Private _Value As String

#Region "Public"

    <DMPIdProperty("MVL_N_ID")>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("MVL_C_FIELDNAME")>
    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal value As String)
            _FieldName = value
        End Set
    End Property


    <DMPProperty("MVL_C_VALUE")>
    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves Id at 0 and both strings at Nothing until they are assigned or mapped.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only Id is compared, so rows with different field names but the same Id are equal.
        ' Nothing or another type throws instead of returning False.
        Return DirectCast(obj, MarkerValue).Id = Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

#End Region
#End Region

End Class
