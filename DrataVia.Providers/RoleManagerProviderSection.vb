' Configuration section exposing one required provider attribute as text for the role manager.
Imports System.Configuration
Public Class RoleManagerProviderSection
    Inherits ConfigurationSection

    <ConfigurationProperty("provider", IsRequired:=True)>
    Public ReadOnly Property Provider() As String
        Get
            Return Convert.ToString(Me("provider"))
        End Get
    End Property
End Class
