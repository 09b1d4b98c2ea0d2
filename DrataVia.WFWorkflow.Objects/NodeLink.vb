' Represents a link from an origin port id to a destination port id, with its event id, color,
' title and identifier, mapped to WNOL_NODELINK. Equality and hashing use ItemIdentifier, which is
' the Identifier string, or the Id as text when Identifier is blank.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WNOL_NODELINK")> _
Public Class NodeLink

    <DMPIdProperty("NOL_N_ID")> _
    Public Property Id() As Integer

    <DMPProperty("NOL_EVE_N_CODIGO", 0, Nothing, False, True)> _
    Public Property EventId() As Integer

    <DMPProperty("NOL_ORIGIN_NOP_N_ID", 0, Nothing, False, True)> _
    Public Property OriginPortId() As Integer

    <DMPProperty("NOL_DESTINATION_NOP_N_ID", 0, Nothing, False, True)> _
    Public Property DestinationPortId() As Integer

    <DMPProperty("NOL_C_COLOR", 10)> _
    Public Property Color() As String

    <DMPProperty("NOL_C_TITLE", 200)> _
    Public Property Title() As String

    <DMPProperty("NOL_C_IDENTIFIER")> _
    Public Property Identifier() As String

    ''' <summary>
    ''' Same rule as in Node: a blank Identifier makes links compare by Id, so two links that both
    ''' have Identifier "" and Id 5 are equal.
    ''' </summary>
    Private ReadOnly Property ItemIdentifier() As String
        Get
            If Not String.IsNullOrWhiteSpace(Identifier) Then
                Return Identifier
            Else
                Return Id
            End If
        End Get
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim nodeLink As NodeLink = TryCast(obj, NodeLink)
        If nodeLink IsNot Nothing Then
            If ItemIdentifier = nodeLink.ItemIdentifier Then Return True
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ItemIdentifier.GetHashCode()
    End Function


End Class
