''' <summary>
''' Objeto de acceso a datos a traves de servicios REST
''' </summary>
<Serializable()>
Public Class RestDS
    Inherits DataSource

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal objDataSource As DataSource)
        MyBase.New(objDataSource)
        ' A ControlClass copied from the source object is kept; it is set only when blank.
        If String.IsNullOrWhiteSpace(Me.ControlClass) Then Me.ControlClass = "WF.Alvitix.Objects.RestDS"
    End Sub

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Each new instance gets its own identifier.
        Me.GUID = System.Guid.NewGuid.ToString
        Me.ControlClass = "WF.Alvitix.Objects.RestDS"
    End Sub


End Class
