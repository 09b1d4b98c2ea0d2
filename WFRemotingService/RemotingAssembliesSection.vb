' Configuration section whose single property is the default collection, so RemotingAssembly
' elements sit directly inside the section element and are read back through RemotingAssemblies.
Imports System.Configuration

Public Class RemotingAssembliesSection
    Inherits ConfigurationSection

    Private Shared ReadOnly _rules As New ConfigurationProperty(Nothing, _
        GetType(AssembliesCollection), Nothing, _
        ConfigurationPropertyOptions.IsDefaultCollection)

    ' Create a property collection.
    Private Shared ReadOnly _properties As New ConfigurationPropertyCollection()

    ''' <summary>
    ''' Runs once before any instance reads Properties, so every section shares the same one-entry
    ''' property collection.
    ''' </summary>
    Shared Sub New()
        _properties.Add(_rules)
    End Sub

    Protected Overrides ReadOnly Property Properties() As ConfigurationPropertyCollection
        Get
            Return _properties
        End Get
    End Property

    Public ReadOnly Property RemotingAssemblies() As AssembliesCollection
        Get
            Return CType(Me(_rules), AssembliesCollection)
        End Get
    End Property

End Class
