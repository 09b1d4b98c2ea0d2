Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a HtmlView ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCHTV_HTMLVIEW" )> _
Public Class HtmlView
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPIdProperty( "HTV_N_CTT_N_ID", 0, True )> _
    Public Property ContentId As Int32
    '''<summary>
    '''Gets or sets the Content.
    '''</summary>
    <DMPProperty( "HTV_C_CONTENT", 0, Nothing, False, False )> _
    Public Overridable Property Content As String
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(HtmlView)) Then Return False
        ' Equality uses only ContentId, so two views of the same content with different Content
        ' strings are equal.
        Return If( ContentId = CType(obj, HtmlView).ContentId, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' ContentId is the hash, so it must not change while the view is a dictionary key.
        Return ContentId
    End Function
End Class
