' Describes one license record, including its customer, server, dates, type, status and granted
' features, and looks features up by GUID without regard to letter case.
Namespace Objects
    <Serializable()>
    Public Class License

        Public Property Customer As String
        Public Property [Alias] As String
        Public Property ServerName As String
        Public Property Expiration As Nullable(Of DateTime)
        Public Property LastAccess As DateTime
        Public Property FileName As String
        Public Property Version As String
        Public Property LicenseType As Constantes.LicenseTypes
        Public Property Status As Constantes.LicenseStatusValues
        Public Property Features As List(Of Feature)

        ''' <summary>
        ''' Starts every string empty and the feature list empty, and sets both dates to the current
        ''' local time.
        ''' </summary>
        Public Sub New()
            Me.Customer = String.Empty
            Me.[Alias] = String.Empty
            Me.ServerName = String.Empty
            Me.Expiration = Now
            Me.LastAccess = Now
            Me.FileName = String.Empty
            Me.Version = String.Empty
            Me.LicenseType = Constantes.LicenseTypes.NotSet
            Me.Status = Constantes.LicenseStatusValues.NotFound
            Me.Features = New List(Of Feature)
        End Sub

        ''' <summary>
        ''' As the default property, license(guid) is True when any GUID matches after both sides
        ''' are lowercased, so "ABC" matches "abc".
        ''' </summary>
        Default Public ReadOnly Property HasFeature(ByVal featureGuid As String) As Boolean
            Get
                Return Me.Features IsNot Nothing AndAlso Me.Features.Where(Function(f) f.FeatureGuid.ToLower() = featureGuid.ToLower()).Any()
            End Get
        End Property
        Public ReadOnly Property GetFeatureInfo(ByVal featureGuid As String) As Feature
            Get
                ' Returns the first match, or Nothing when no feature matches or Features is
                ' Nothing.
                Return Me.Features?.Where(Function(f) f.FeatureGuid.ToLower() = featureGuid.ToLower()).FirstOrDefault()
            End Get
        End Property

    End Class
End Namespace
