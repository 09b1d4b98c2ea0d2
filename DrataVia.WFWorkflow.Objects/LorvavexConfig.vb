Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Class that represents a Lorvavex item configuration (for example: Filter Options)
''' </summary>
<DMPTableClass("WFWorkflow", "WZCF_LORVAVEX_CONFIGURATION")>
<Serializable()>
Public Class LorvavexConfig

#Region "Properties"
    <DMPIdProperty("ZCF_N_ID", 0, False)>
    Public Property Id As Integer
    <DMPProperty("ZCF_N_CONFIGID", 0, Nothing, False, False)>
    Public Property ConfigId As Integer
    <DMPProperty("ZCF_C_CONFIGITEM", 0, Nothing, False, False)>
    Public Property ConfigType As String
    <DMPProperty("ZCF_C_CONFIGALIAS", 0, Nothing, False, False)>
    Public Property ConfigAlias As String
    <DMPProperty("ATC_C_CONFIGURATION", 0, Nothing, False, False)>
    Public Property ConfigData As String
#End Region

#Region "Methods"

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' The exact type must match, so an instance of a subclass never equals a LorvavexConfig even
        ' when the Ids match.
        If obj.GetType() IsNot GetType(LorvavexConfig) Then Return False
        If Id = CType(obj, LorvavexConfig).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    'Garante que na utilização de HashTables o próprio HashTable compare os valores do Hash
    Public Overrides Function GetHashCode() As Integer
        ' Hashing on Id alone keeps this consistent with Equals. Records whose Id is still 0 all
        ' collide and compare as equal.
        Return Id
    End Function

#End Region

End Class
