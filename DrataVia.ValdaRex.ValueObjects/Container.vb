Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' A container template: the user control (under Paths.Containers) that frames a content box.
''' Maps WPCNT_CONTAINER; ContentConfig.ContainerId points here.
''' </summary>
<Serializable()>
<DMPTableClass("ValdaRex", "WPCNT_CONTAINER")>
Public Class Container

    Private _title As String
    Private _filename As String

    <DMPIdProperty("CNT_N_ID", 0, False)>
    Public Overridable Property Id As Integer

    <DMPProperty("CNT_C_TITLE", 100)>
    Public Overridable Property Title As String
        Get
            Return If(_title, String.Empty)
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    ''' <summary>
    ''' File name of the control, relative to Paths.Containers.
    ''' </summary>
    <DMPProperty("CNT_C_FILENAME", 250)>
    Public Overridable Property Filename As String
        Get
            Return If(_filename, String.Empty)
        End Get
        Set(value As String)
            _filename = value
        End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Container) Then Return False
        Return Id = DirectCast(obj, Container).Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class
