' Maps one divider row tied to a content item: its width as text, a name, its order and a flag for
' whether it has content. Equals and GetHashCode both use Id, so two dividers with the same Id are
' treated as one in hashed collections.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("ValdaRex", "WCDIV_DIVIDER")> _
Public Class Divider

#Region " Properties "
    <DMPIdProperty("DIV_N_ID", 0, False)> _
    Public Property Id() As Integer
    <DMPProperty("DIV_N_CTT_N_ID", 0, Nothing, False, False)> _
            Public Overridable Property ContentId() As Integer

    <DMPProperty("DIV_C_WIDTH", 10, Nothing, False, False)> _
    Public Overridable Property Width() As String

    <DMPProperty("DIV_C_DIVNAME", 50, Nothing, False, False)> _
    Public Overridable Property Name() As String

    <DMPProperty("DIV_N_ORDER", 0, Nothing, False, False)> _
     Public Overridable Property Order() As Integer

    <DMPProperty("DIV_B_HASCONTENT", 0, Nothing, False, False)> _
     Public Overridable Property HasContent() As Boolean

#End Region

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Only an object whose runtime type is exactly Divider can match, so a subclass instance
        ' returns False.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Divider) Then
            Return False
        Else
            If Me.Id = CType(obj, Divider).Id Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class
