' Configuration section exposing one required provider attribute, defaulting to an empty string,
' as text.
Imports System.Configuration

Public Class ConnectionStringProviderSection
    Inherits ConfigurationSection

    <ConfigurationProperty("provider", IsRequired:=True, defaultValue:="")> _
    Public ReadOnly Property Provider() As String
        Get
            Return Convert.ToString(Me("provider"))
        End Get
    End Property
End Class
