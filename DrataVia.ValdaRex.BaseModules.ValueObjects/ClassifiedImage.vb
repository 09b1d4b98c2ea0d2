' Maps one image of a classified ad: its display order, its image name and the owning ad, linked
' many-to-one through CLI_CLS_N_ID.
#Region " Imports "
Imports DrataVia.DataMapper.DMPAttributes
#End Region

<Serializable()> _
<DMPTableClass("ValdaRex", "WCCLI_CLASSIFIEDIMAGE")> _
Public Class ClassifiedImage

    <DMPIdProperty("CLI_N_ID", 0, False)> _
    Public Overridable Property Id() As Integer
#Region " Properties "

    <DMPProperty("CLI_N_ORDER", 0, Nothing, False, False)> _
    Public Overridable Property Order() As Integer
    <DMPProperty("CLI_C_IMAGE", 0, Nothing, False, False)> _
     Public Overridable Property Image() As String

    <DMPManyToOne(GetType(Classifieds), "CLI_CLS_N_ID", DMPCascade.Inherit, False, False)> _
     Public Overridable Property ClassifiedAd() As Classifieds
#End Region

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Two images match when their Ids agree, or when both have an image name and the names
        ' agree ignoring case. So "Photo.JPG" and "photo.jpg" count as the same image even when
        ' their Ids differ.
        If Me.Id = CType(obj, ClassifiedImage).Id OrElse (Me.Image IsNot Nothing AndAlso CType(obj, ClassifiedImage).Image IsNot Nothing AndAlso Me.Image.ToLower = CType(obj, ClassifiedImage).Image.ToLower) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Equality may hold by Id or by image name, so only a shared value stays consistent with Equals.
        Return 0
    End Function
End Class
