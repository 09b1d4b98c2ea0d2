Imports DrataVia.DataMapper.DMPAttributes

'''<summary>
'''Represents a File ValueObject.
'''</summary>
<Serializable(), DMPTableClass( "ValdaRex", "WCFIL_FILE" )> _
Public Class WFFile
    '''<summary>
    '''Gets or sets the Id.
    '''</summary>
    <DMPIdProperty( "FIL_N_ID", 0, False )> _
    Public Property Id As Int32
    '''<summary>
    '''Gets or sets the ContentId.
    '''</summary>
    <DMPProperty( "FIL_N_CTT_N_ID", 0, Nothing, False, False )> _
    Public Overridable Property ContentId As Int32
    '''<summary>
    '''Gets or sets the Creator.
    '''</summary>
    <DMPProperty( "FIL_C_CREATOR", 100, Nothing, False, False )> _
    Public Overridable Property Creator As String
    '''<summary>
    '''Gets or sets the CreationDate.
    '''</summary>
    <DMPProperty( "FIL_D_CREATIONDATE", 0, Nothing, False, False )> _
    Public Overridable Property CreationDate As Nullable(Of Date)
    '''<summary>
    '''Gets or sets the Filename.
    '''</summary>
    <DMPProperty( "FIL_C_FILENAME", 200, Nothing, False, False )> _
    Public Overridable Property Filename As String
    '''<summary>
    '''Gets or sets the Title.
    '''</summary>
    <DMPProperty( "FIL_C_TITLE", 80, Nothing, False, False )> _
    Public Overridable Property Title As String
    '''<summary>
    '''Gets or sets the Description.
    '''</summary>
    <DMPProperty( "FIL_C_DESCRIPTION", 200, Nothing, False, False )> _
    Public Overridable Property Description As String
    '''<summary>
    '''Gets or sets the Category.
    '''</summary>
    <DMPProperty( "FIL_C_CATEGORY", 100, Nothing, False, False )> _
    Public Overridable Property Category As String
    '''<summary>
    '''Gets or sets the Free1.
    '''</summary>
    <DMPProperty( "FIL_C_FREE1", 200, Nothing, False, False )> _
    Public Overridable Property Free1 As String
    '''<summary>
    '''Gets or sets the Free2.
    '''</summary>
    <DMPProperty( "FIL_C_FREE2", 200, Nothing, False, False )> _
    Public Overridable Property Free2 As String
    '''<summary>
    '''Gets or sets the Free3.
    '''</summary>
    <DMPProperty( "FIL_C_FREE3", 200, Nothing, False, False )> _
    Public Overridable Property Free3 As String
    ''' <summary>
    ''' Compare equality to another object
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The test compares exact runtime types, so a subclass of WFFile never equals a WFFile,
        ' and the cast below cannot throw.
        If obj Is Nothing OrElse Not obj.GetType().Equals(GetType(WFFile)) Then Return False
        ' Only Id decides equality; Filename, Title, dates and free fields are not compared. Two
        ' new files both holding the default Id 0 compare equal.
        Return If( Id = CType(obj, WFFile).Id, True, False )
    End Function
    ''' <summary>
    ''' Get the hash code
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Returns Id directly, matching Equals, so Id 7 hashes to 7. Assigning a new Id after
        ' adding the file to a hash-based collection leaves it in the wrong bucket.
        Return Id
    End Function
End Class
