Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a PollAnswer ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCPLA_POLL_ANSWER" )> _
Public Class PollAnswer
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty( "PLA_N_ID", 0, False )> _
    Public Overridable Property Id As Int32
    '''<summary>
    '''Gets or sets the Answer.
    '''</summary>
    <DMPProperty( "PLA_C_ANSWER", 200, Nothing, False, False )> _
    Public Overridable Property Answer As String
    '''<summary>
    '''Gets or sets the Image.
    '''</summary>
    <DMPProperty( "PLA_C_IMAGE", 200, Nothing, False, False )> _
    Public Overridable Property Image As String
    '''<summary>
    '''Gets or sets the AltText.
    '''</summary>
    <DMPProperty( "PLA_C_ALTTEXT", 50, Nothing, False, False )> _
    Public Overridable Property AltText As String
    '''<summary>
    '''Gets or sets the Votes.
    '''</summary>
    <DMPProperty( "PLA_N_VOTES", 0, Nothing, False, False )> _
    Public Overridable Property Votes As Int32
    '''<summary>
    '''Gets or sets the Message.
    '''</summary>
    <DMPProperty( "PLA_C_MESSAGE", 200, Nothing, False, False )> _
    Public Overridable Property Message As String
    '''<summary>
    '''Gets or sets the Poll.
    '''</summary>
    <DMPManyToOne(GetType(Poll), "PLA_N_PLL_N_ID", DMPCascade.None, True, False)> _
    Public Overridable Property Poll As Poll
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The runtime type must be exactly PollAnswer; a derived type returns False even with a
        ' matching Id.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(PollAnswer)) Then Return False
        ' Compares Id only. Votes, Answer text and the Poll back reference are ignored, so
        ' comparing answers never touches the parent poll.
        Return If( Id = CType(obj, PollAnswer).Id, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Returns Id, matching Equals, so two answers both at the default Id 0 share hash 0 and
        ' are equal.
        Return Id
    End Function
End Class
