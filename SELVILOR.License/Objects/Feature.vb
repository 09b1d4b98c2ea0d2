' Holds one licensed feature's product, name, identifier and value, and treats two features as
' equal when their FeatureGuid strings match.
Namespace Objects

    <Serializable()>
    Public Class Feature

        Public Property ProductName As String
        Public Property FeatureName As String
        Public Property FeatureGuid As String
        Public Property FeatureValue As Integer

        Public Overrides Function Equals(obj As Object) As Boolean
            If Me.FeatureGuid = DirectCast(obj, Feature).FeatureGuid Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Hashes the same field that Equals compares, so equal features fall into the same bucket
        ''' in hash-based collections.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.FeatureGuid.GetHashCode()
        End Function

    End Class
End Namespace
