' Maps a marker execution row keyed by a string Identifier, together with an execution type and a
' last-update time.
Imports DrataVia.DataMapper.DMPAttributes
<Serializable>
<DMPTableClass("WFWorkflow", "WMUX_MARKER_UPDATE_EXECUTION")>
Public Class MarkerExec


    <DMPIdProperty("MUX_C_IDENTIFIER", 0, True)>
    Public Property Identifier As String

    <DMPProperty("MUX_C_TYPE")>
    Public Property ExecType As String

    <DMPProperty("MUX_D_UPDATE")>
    Public Property LastUpdated As Date

    Public Sub New()
    End Sub

    Public Sub New(name As String, exType As String)
        Identifier = name
        ExecType = exType
        ' Stamps the local clock through Now, not UTC.
        LastUpdated = Now
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Compares identifiers with the VB string = operator. A non-MarkerExec argument throws
        ' InvalidCastException on the cast.
        Return DirectCast(obj, MarkerExec).Identifier = Identifier
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Throws when Identifier is Nothing, for example after the parameterless constructor with
        ' no identifier assigned.
        Return Identifier.GetHashCode()
    End Function
End Class
