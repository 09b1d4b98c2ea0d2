' One entry of the assemblies section, with two required string attributes: Name, the assembly the
' service loads, and ClassName, the type within it to register, which is also the collection key.
' Values are stored by the base class and read through its indexer with the shared property
' descriptors.
Imports System.Configuration

Public Class RemotingAssembly
    Inherits ConfigurationElement

    ''' <summary>
    ''' Attribute names in the file must match these spellings; a missing required attribute makes
    ''' loading the section fail.
    ''' </summary>
    Private Shared ReadOnly _classname As ConfigurationProperty = _
        New ConfigurationProperty("ClassName", GetType(String), Nothing, ConfigurationPropertyOptions.IsRequired)

    Private Shared ReadOnly _name As ConfigurationProperty = _
        New ConfigurationProperty("Name", GetType(String), Nothing, ConfigurationPropertyOptions.IsRequired)

    Private Shared ReadOnly _properties As ConfigurationPropertyCollection

    Shared Sub New()
        _properties = New ConfigurationPropertyCollection
        _properties.Add(_classname)
        _properties.Add(_name)
    End Sub

    Protected Overrides ReadOnly Property Properties() As ConfigurationPropertyCollection
        Get
            Return _properties
        End Get
    End Property

    Public Property Name() As String
        Get
            Return CStr(Me(_name))
        End Get
        Set(ByVal value As String)
            Me(_name) = value
        End Set
    End Property
    Public Property ClassName() As String
        Get
            Return CStr(Me(_classname))
        End Get
        Set(ByVal value As String)
            Me(_classname) = value
        End Set
    End Property
End Class
