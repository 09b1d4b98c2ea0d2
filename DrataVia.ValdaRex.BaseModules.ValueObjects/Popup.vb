Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a Popup ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCPOP_POPUP" )> _
Public Class Popup
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPIdProperty( "POP_N_CTT_N_ID", 0, True )> _
    Public Property ContentId As Int32
    '''<summary>
    '''Gets or sets the Width.
    '''</summary>
    <DMPProperty( "POP_C_WIDTH", 10, Nothing, False, False )> _
    Public Overridable Property Width As String
    '''<summary>
    '''Gets or sets the Height.
    '''</summary>
    <DMPProperty( "POP_C_HEIGHT", 10, Nothing, False, False )> _
    Public Overridable Property Height As String
    '''<summary>
    '''Gets or sets the Url.
    '''</summary>
    <DMPProperty( "POP_C_URL", 150, Nothing, False, False )> _
    Public Overridable Property Url As String
    '''<summary>
    '''Gets or sets the StartDate.
    '''</summary>
    <DMPProperty( "POP_D_START", 0, Nothing, False, False )> _
    Public Overridable Property StartDate As Nullable(Of Date)
    '''<summary>
    '''Gets or sets the EndDate.
    '''</summary>
    <DMPProperty( "POP_D_END", 0, Nothing, False, False )> _
    Public Overridable Property EndDate As Nullable(Of Date)
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Exact runtime type check: a subclass instance with the same ContentId is not equal to a
        ' Popup.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(Popup)) Then Return False
        ' ContentId is the sole identity; Width, Height, Url and the StartDate/EndDate window are
        ' not compared.
        Return If( ContentId = CType(obj, Popup).ContentId, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' ContentId is returned as the hash, so ContentId 3 hashes to 3. Do not change it while
        ' the popup is a key in a hash-based collection.
        Return ContentId
    End Function
End Class
