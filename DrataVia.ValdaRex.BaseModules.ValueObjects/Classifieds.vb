' Maps one classified ad with its title, description, contact details, publish date, image,
' thumbnail, price and its list of ClassifiedImage rows. The Images list and
' ClassifiedImage.ClassifiedAd both point at CLI_CLS_N_ID, so the two sides describe one link.
' Equality and hashing both use Id, so ads with the same Id land in the same bucket of a hashed
' collection.
#Region " Imports "
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes
#End Region

<Serializable()> _
<DMPTableClass("ValdaRex", "WCCLS_CLASSIFIEDS")> _
Public Class Classifieds


#Region " Properties "
    <DMPIdProperty("CLS_N_ID", 0, False)> _
    Public Overridable Property Id() As Integer
    ''' <summary>
    ''' ContentId is mapped as a plain integer column, not as a relation, so no related object is
    ''' loaded through it.
    ''' </summary>
    <DMPProperty("CLS_N_CTT_N_ID", 0, Nothing, False, False)> _
            Public Overridable Property ContentId() As Integer

    <DMPProperty("CLS_C_TITLE", 80, Nothing, False, False)> _
    Public Overridable Property Title() As String
    <DMPProperty("CLS_C_DESCRIPTION", 400, Nothing, False, False)> _
    Public Overridable Property Description() As String


    <DMPProperty("CLS_C_USERNAME", 50, Nothing, False, False)> _
    Public Overridable Property UserName() As String
    <DMPProperty("CLS_C_USEREMAIL", 150, Nothing, False, False)> _
     Public Overridable Property UserEmail() As String
    <DMPProperty("CLS_C_USERPHONE", 50, Nothing, False, False)> _
     Public Overridable Property UserPhone() As String
    <DMPProperty("CLS_D_PUBLISHDATE", 0, Nothing, False, False)> _
     Public Overridable Property PublishDate() As Nullable(Of Date)


    <DMPProperty("CLS_C_IMAGE", 200, Nothing, False, False)> _
     Public Overridable Property Image() As String
    <DMPProperty("CLS_C_THUMBNAIL", 200, Nothing, False, False)> _
     Public Overridable Property Thumbnail() As String
    <DMPProperty("CLS_C_PRICE", 0, Nothing, False, False)> _
     Public Overridable Property Price() As Double

    ''' <summary>
    ''' Uses the same key as ClassifiedImage.ClassifiedAd. The images are saved with the ad and
    ''' deleted when taken from the list (all-delete-orphan), while Gallery.Items uses Inherit.
    ''' </summary>
    <DMPOneToMany(GetType(ClassifiedImage), "CLI_CLS_N_ID", DMPCascade.AllDeleteOrphans, False, True)> _
     Public Overridable Property Images() As IList(Of ClassifiedImage)
#End Region

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' TryCast returns Nothing for a null argument or for any type outside Classifieds, so
        ' those cases return False without an exception. Subclass instances still pass and are
        ' compared by Id.
        Dim other As Classifieds = TryCast(obj, Classifieds)
        If other Is Nothing Then Return False
        ' Two ads that both still hold the default Id of 0 compare as equal.
        Return (Me.Id = other.Id)
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
