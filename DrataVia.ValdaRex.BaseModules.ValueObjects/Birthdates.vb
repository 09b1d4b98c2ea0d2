' Maps one row of the Aniversariantes source to an object through DataMapper attributes. Each row
' carries the person's name, birth date, image, area and email, plus separate Day and Month
' columns. SortField builds a month-then-day key from those two columns, while equality and
' hashing rest on UserId alone.
#Region " Imports "
Imports DrataVia.DataMapper.DMPAttributes
#End Region

''' <summary>
''' One row of the ValdaRex Aniversariantes source. UserId is the identity used by Equals and
''' GetHashCode.
''' </summary>
<Serializable()> _
<DMPTableClass("ValdaRex", "Aniversariantes")> _
Public Class Birthdates


#Region " Properties "
    <DMPIdProperty("USR_N_ID", 0, False)> _
    Public Property UserId() As Integer

    <DMPProperty("USR_C_FULLNAME", 0, Nothing, False, False)> _
    Public Property Name() As String

    <DMPProperty("USR_D_BIRTHDATE", 0, Nothing, False, False)> _
     Public Property BirthDate() As Nullable(Of Date)

    <DMPProperty("USR_C_IMAGE1", 0, Nothing, False, False)> _
     Public Property UserImage() As String

    <DMPProperty("UCP_C_AREA", 0, Nothing, False, False)> _
     Public Property DepartmentName() As String

    <DMPProperty("USR_C_EMAIL", 0, Nothing, False, False)> _
     Public Property Email() As String

    <DMPProperty("DAY", 0, Nothing, False, False)> _
    Public Property Day() As Integer
    <DMPProperty("MONTH", 0, Nothing, False, False)> _
          Public Property Month() As Integer


    Public ReadOnly Property SortField() As String
        Get
            ' Each part is padded to two digits, so Month 3 and Day 7 give "0307" and Month 12 and
            ' Day 1 give "1201". Plain string order then matches calendar order within a year, and
            ' the year is ignored.
            Return Me.Month.ToString("00") + Me.Day.ToString("00")
        End Get
    End Property
#End Region

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Because of the exact-type test, an instance of a subclass never equals a Birthdates,
        ' even when both have the same UserId.
        If obj Is Nothing OrElse obj.GetType IsNot GetType(Birthdates) Then
            Return False
        Else
            If Me.UserId = CType(obj, Birthdates).UserId Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Me.UserId
    End Function
End Class
