' Holds the RemotingAssembly entries of the assemblies section as a basic map keyed by class name;
' the configuration system calls CreateNewElement for each child element it reads and
' GetElementKey to index it.
Imports System.Configuration

<ConfigurationCollection(GetType(RemotingAssembly), CollectionType:=ConfigurationElementCollectionType.BasicMap, AddItemName:="rule")> _
Public Class AssembliesCollection
    Inherits ConfigurationElementCollection

    Public Sub New()
    End Sub

    Public Sub Add(ByVal element As RemotingAssembly)
        Me.BaseAdd(element)
    End Sub

    Protected Overrides Function CreateNewElement() As System.Configuration.ConfigurationElement
        Return New RemotingAssembly()
    End Function

    Protected Overrides Function GetElementKey(ByVal element As System.Configuration.ConfigurationElement) As Object
        Return CType(element, RemotingAssembly).ClassName
    End Function

    Protected Overrides ReadOnly Property ElementName() As String
        Get
            ' For a BasicMap collection, child elements in the config file must use this tag.
            Return "RemotingAssembly"
        End Get
    End Property

    Public Overrides ReadOnly Property CollectionType() As ConfigurationElementCollectionType
        Get
            Return ConfigurationElementCollectionType.BasicMap
        End Get
    End Property

End Class
