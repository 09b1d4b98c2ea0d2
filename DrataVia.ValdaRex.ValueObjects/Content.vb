' Maps a content record to the WPCTT_CONTENT table with its module, page and published flag;
' equality and hashing use only Id.
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("ValdaRex", "WPCTT_CONTENT")>
<Serializable>
Public Class Content

    <DMPIdProperty("CTT_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    <DMPProperty("CTT_N_MOD_N_ID", 0)>
    Public Overridable Property ModuleId As Integer

    <DMPProperty("CTT_N_PAG_N_ID", 0)>
    Public Overridable Property PageId As Integer

    <DMPProperty("CTT_N_PUBLISHED", 0)>
    Public Overridable Property Published As Boolean

    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact type check makes an instance of a derived class unequal to a Content, even
        ' with the same Id.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Content) Then Return False
        If Id = DirectCast(obj, Content).Id Then Return True

        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class
