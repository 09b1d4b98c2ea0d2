Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a Poll ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCPLL_POLL" )> _
Public Class Poll
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty( "PLL_N_ID", 0, False )> _
    Public Property Id As Int32
    '''<summary>
    '''Gets or sets the AreaId.
    '''</summary>
    <DMPProperty( "PLL_N_ARE_N_ID", 0, Nothing, False, False )> _
    Public Overridable Property AreaId As Int32
    '''<summary>
    '''Gets or sets the Question.
    '''</summary>
    <DMPProperty( "PLL_C_QUESTION", 200, Nothing, False, False )> _
    Public Overridable Property Question As String
    '''<summary>
    '''Gets or sets the Message.
    '''</summary>
    <DMPProperty( "PLL_C_MESSAGE", 200, Nothing, False, False )> _
    Public Overridable Property Message As String
    '''<summary>
    '''Gets or sets the Image.
    '''</summary>
    <DMPProperty( "PLL_C_IMAGE", 200, Nothing, False, False )> _
    Public Overridable Property Image As String
    '''<summary>
    '''Gets or sets the AltText.
    '''</summary>
    <DMPProperty( "PLL_C_ALTTEXT", 50, Nothing, False, False )> _
    Public Overridable Property AltText As String
    '''<summary>
    '''Gets or sets the GraphType.
    '''</summary>
    <DMPProperty( "PLL_N_GRAPHTYPE", 0, Nothing, False, False )> _
    Public Overridable Property GraphType As Int16
    '''<summary>
    '''Gets or sets the Unique.
    '''</summary>
    <DMPProperty( "PLL_N_UNIQUE", 0, Nothing, False, False )> _
    Public Overridable Property Unique As Boolean
    '''<summary>
    '''Gets or sets the Columns.
    '''</summary>
    <DMPProperty( "PLL_N_COLUMNS", 0, Nothing, False, False )> _
    Public Overridable Property Columns As Int16
    '''<summary>
    '''Gets or sets the Published.
    '''</summary>
    <DMPProperty( "PLL_N_PUBLISHED", 0, Nothing, False, False )> _
    Public Overridable Property Published As Boolean
    '''<summary>
    '''Gets or sets the GraphHeight.
    '''</summary>
    <DMPProperty( "PLL_N_GRAPHHEIGHT", 0, Nothing, False, False )> _
    Public Overridable Property GraphHeight As Int32
    '''<summary>
    '''Gets or sets the GraphWidth.
    '''</summary>
    <DMPProperty( "PLL_N_GRAPHWIDTH", 0, Nothing, False, False )> _
    Public Overridable Property GraphWidth As Int32
    '''<summary>
    '''Gets or sets the Voted.
    '''</summary>
    <DMPProperty( "PLL_C_VOTED", 0, Nothing, False, False )> _
    Public Overridable Property Voted As String
    '''<summary>
    '''Gets or sets the Answers.
    '''</summary>
    <DMPOneToMany( GetType(PollAnswer), "PLA_N_PLL_N_ID", DMPCascade.All, False, True )> _
    Public Overridable Property Answers As IList(Of PollAnswer)
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' An exact type match is required, so instances of types derived from Poll never equal a
        ' Poll, and the following cast cannot throw.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(Poll)) Then Return False
        ' Only Id counts. Answers, Voted, Published and the graph settings are not compared, so
        ' equality never reads the Answers list.
        Return If( Id = CType(obj, Poll).Id, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id itself, so Id 15 gives 15. Keep Id unchanged while the poll is held
        ' in a HashSet or as a Dictionary key, or lookups will miss it.
        Return Id
    End Function
End Class
