' Maps a location record with an Id, a Name and an integer TimeZone to WFLOC_LOCATION and exposes
' them through ILocation.
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFLOC_LOCATION", "WFFramework"), Obsolete("This class is obsolete. Use DrataVia.Objects instead.")> _
Public Class Location
    Implements ILocation

    Private intId As Integer
    Private strName As String
    Private intTimeZone As Integer




    <DAOProperty("LOC_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer Implements ILocation.Id
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    ''' <summary>
    ''' Equality is by Id alone, so two unsaved records that both have Id 0 compare equal.
    ''' Nothing or a non-Location argument returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim l As Location = TryCast(obj, Location)
        If l IsNot Nothing AndAlso l.Id = intId Then
            Return True
        Else
            Return False
        End If

    End Function


    <DAOProperty("LOC_C_NAME", CType(50, Int16))> _
    Public Overridable Property Name() As String Implements ILocation.Name
        Get
            If strName Is Nothing Then
                Return ""
            Else
                Return strName
            End If
        End Get
        Set(ByVal Value As String)
            ' The attribute gives 50 for this column, but the setter stores any length unchanged,
            ' unlike the truncating setters in FeedItem.
            strName = Value
        End Set
    End Property

    <DAOProperty("LOC_N_TIMEZONE")> _
    Public Overridable Property TimeZone() As Integer Implements ILocation.TimeZone
        Get
            ' Returned as stored, because the setter does no range check, so any Integer is kept,
            ' negative values included.
            Return intTimeZone

        End Get
        Set(ByVal Value As Integer)
            intTimeZone = Value

        End Set
    End Property

End Class
