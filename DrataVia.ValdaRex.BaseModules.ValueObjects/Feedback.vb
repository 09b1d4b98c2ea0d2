Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a Feedback ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCFDB_FEEDBACK" )> _
Public Class Feedback
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty( "FDB_N_ID", 0, False )> _
    Public Property Id As Int32
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPProperty( "FDB_N_CTT_N_ID", 0, Nothing, False, False )> _
    Public Overridable Property ContentId As Int32
    '''<summary>
    '''Gets or sets the Subject.
    '''</summary>
    <DMPProperty( "FDB_C_SUBJECT", 100, Nothing, False, False )> _
    Public Overridable Property Subject As String
    '''<summary>
    '''Gets or sets the Email.
    '''</summary>
    <DMPProperty( "FDB_C_EMAIL", 200, Nothing, False, False )> _
    Public Overridable Property [Email] As String
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact type test rejects subclasses, so an instance of a derived type never equals a
        ' Feedback, even with the same Id.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(Feedback)) Then Return False
        Return If( Id = CType(obj, Feedback).Id, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Must stay consistent with Equals. Changing Id while the object is in a hash set or is a
        ' dictionary key makes it unfindable.
        Return Id
    End Function
End Class
