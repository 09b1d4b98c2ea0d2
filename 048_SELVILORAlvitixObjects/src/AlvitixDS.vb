''' <summary>
''' Objeto de acceso a datos de los formularios Alvitix
''' </summary>
<Serializable()>
Public Class AlvitixDS
    Inherits DataSource

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        ' A ControlClass copied from the source object is kept; it is set only when blank.
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.AlvitixDS"
    End Sub

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.AlvitixDS"
    End Sub

End Class
