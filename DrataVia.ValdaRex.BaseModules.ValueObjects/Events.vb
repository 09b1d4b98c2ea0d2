' Maps one event row tied to a content item, with a title, begin and end dates, a description, a
' place and an image. Events are identified by Id alone in both Equals and GetHashCode.
#Region " Imports "
Imports DrataVia.DataMapper.DMPAttributes
#End Region

<Serializable()> _
<DMPTableClass("ValdaRex", "WCEVE_EVENT")> _
Public Class Events

#Region " Properties "
    <DMPIdProperty("EVE_N_ID", 0, False)> _
           Public Property Id() As Integer
    <DMPProperty("EVE_N_CTT_N_ID", 0, Nothing, False, False)> _
    Public Overridable Property ContentId() As Integer

    <DMPProperty("EVE_C_TITLE", 80, Nothing, False, False)> _
    Public Overridable Property Title() As String

    ''' <summary>
    ''' Both dates are Nullable(Of Date), so an event may lack a begin or an end date, and callers
    ''' must test HasValue before reading Value.
    ''' </summary>
    <DMPProperty("EVE_D_BEGINDATE", 0, Nothing, False, False)> _
    Public Overridable Property BeginDate() As Nullable(Of Date)

    <DMPProperty("EVE_D_ENDDATE", 0, Nothing, False, False)> _
    Public Overridable Property EndDate() As Nullable(Of Date)

    <DMPProperty("EVE_C_DESCRIPTION", 200, Nothing, False, False)> _
    Public Overridable Property Description() As String

    <DMPProperty("EVE_C_LOCAL", 50, Nothing, False, False)> _
    Public Overridable Property Local() As String

    <DMPProperty("EVE_C_IMAGE", 100, Nothing, False, False)> _
    Public Overridable Property Image() As String


#End Region

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The exact-type check rejects Nothing and every derived type before the cast, so the
        ' CType below cannot fail.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Events) Then
            Return False
        Else
            If Me.Id = CType(obj, Events).Id Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
