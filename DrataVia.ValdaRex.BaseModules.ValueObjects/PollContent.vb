Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a PollContent ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCPLC_POLL_CONTENT" )> _
Public Class PollContent
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPIdProperty( "PLC_N_CTT_N_ID", 0, True )> _
    Public Property ContentId As Int32
    '''<summary>
    '''Gets or sets the Poll.
    '''</summary>
    <DMPManyToOne( GetType(Poll), "PLC_N_PLL_N_ID", DMPCascade.None, False, False )> _
    Public Overridable Property Poll As Poll
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(PollContent)) Then Return False
        ' Only ContentId is compared; the linked Poll is ignored, so two rows with the same
        ' ContentId are equal whatever poll they reference.
        Return If( ContentId = CType(obj, PollContent).ContentId, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash equals ContentId, consistent with Equals.
        Return ContentId
    End Function
End Class
