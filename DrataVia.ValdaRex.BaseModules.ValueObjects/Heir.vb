Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a Heir ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCHEI_HEIR" )> _
Public Class Heir
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPIdProperty( "HEI_N_CTT_N_ID", 0, True )> _
    Public Property ContentId As Int32
    '''<summary>
    '''Gets or sets the InheritedContentId.
    '''</summary>
    <DMPProperty( "HEI_N_INHERITEDCTT", 0, Nothing, False, False )> _
    Public Overridable Property InheritedContentId As Int32
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(Heir)) Then Return False
        ' Identity is ContentId alone. InheritedContentId is not compared, so two links from the
        ' same content to different inherited content are equal.
        Return If( ContentId = CType(obj, Heir).ContentId, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Hashes on ContentId to match Equals.
        Return ContentId
    End Function
End Class
