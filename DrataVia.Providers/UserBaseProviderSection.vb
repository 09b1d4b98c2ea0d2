' Configuration section exposing one required provider attribute, read as text, for the user-base
' provider.
Imports System.Configuration
Public Class UserBaseProviderSection
    Inherits ConfigurationSection

    <ConfigurationProperty("provider", IsRequired:=True)>
    Public ReadOnly Property Provider() As String
        Get
            Return Convert.ToString(Me("provider"))
        End Get
    End Property
End Class
