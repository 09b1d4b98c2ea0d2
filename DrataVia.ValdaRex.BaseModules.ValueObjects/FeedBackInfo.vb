Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a FeedbackInfo ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WFFBK_FEEDBACKINFO" )> _
Public Class FeedBackInfo
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty( "FBK_N_ID", 0, False )> _
    Public Property Id As Int32
    '''<summary>
    '''Gets or sets the Name.
    '''</summary>
    <DMPProperty( "FBK_C_NAME", 0, Nothing, False, False )> _
    Public Overridable Property Name As String
    '''<summary>
    '''Gets or sets the Email.
    '''</summary>
    <DMPProperty( "FBK_C_EMAIL", 0, Nothing, False, False )> _
    Public Overridable Property Email As String
    '''<summary>
    '''Gets or sets the Message.
    '''</summary>
    <DMPProperty( "FBK_C_MESSAGE", 0, Nothing, False, False )> _
    Public Overridable Property Message As String
    '''<summary>
    '''Gets or sets the UserLogin.
    '''</summary>
    <DMPProperty( "FBK_C_USERLOGIN", 0, Nothing, False, False )> _
    Public Overridable Property UserLogin As String
    '''<summary>
    '''Gets or sets the FreeField1.
    '''</summary>
    <DMPProperty( "FBK_C_FREEFIELD1", 0, Nothing, False, False )> _
    Public Overridable Property FreeField1 As String
    '''<summary>
    '''Gets or sets the FreeField2.
    '''</summary>
    <DMPProperty( "FBK_C_FREEFIELD2", 0, Nothing, False, False )> _
    Public Overridable Property FreeField2 As String
    '''<summary>
    '''Gets or sets the DispatchDate.
    '''</summary>
    <DMPProperty( "FBK_D_DISPATCHDATE", 0, Nothing, False, False )> _
    Public Overridable Property DispatchDate As Date
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only an object whose runtime type is exactly FeedBackInfo can match; a derived instance
        ' with the same Id returns False.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(FeedBackInfo)) Then Return False
        ' Name, Email, Message and the other fields are ignored, so two records with different
        ' text but an equal Id compare equal.
        Return If( Id = CType(obj, FeedBackInfo).Id, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The Id itself is the hash, so Id 42 hashes to 42. Keep Id fixed while the object is used
        ' as a key.
        Return Id
    End Function
End Class
