' Exposes web methods that each return hard-coded sample data of a different return type:
' primitives, dates, a DataTable, an XmlDocument, a Type, an Object and collections of User. Apart
' from RetUser, no method reads its InString argument, so every call returns the same values
' except where Date.Now or DateTime.Now is read. RetUser is the only method whose result depends
' on its input. The four collection methods build identical six-user lists and differ only in the
' collection type they return.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Collections.Generic
Imports DrataVia.Objects
Imports System.Web.Script.Services

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class WebServiceTest
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function RetDataTable(ByVal InString As String) As DataTable
        ' The table is given a name because an unnamed DataTable cannot be serialized as a web
        ' method result.
        Dim ReturnDT As New DataTable("PEOPLE")
        ReturnDT.Columns.Add("ID", Type.GetType("System.Int32"))
        ReturnDT.Columns.Add("NAME", Type.GetType("System.String"))
        ReturnDT.Columns.Add("DATA", Type.GetType("System.DateTime"))
        ' Row values are positional and follow the column order ID, NAME, DATA; the second row's
        ' date is one day after the first's.
        ReturnDT.Rows.Add(1, "Bruno", Date.Now)
        ReturnDT.Rows.Add(2, "Bruno2", Date.Now.AddDays(1))
        Return ReturnDT
    End Function

    <WebMethod()>
    Public Function RetXml(ByVal InString As String) As System.Xml.XmlDocument
        ' The document has two ITEM elements under TESTE, each with a different attribute name.
        Dim DT As String = "<TESTE><ITEM CARRO=""Livina""></ITEM><ITEM MOTO=""CB300""></ITEM></TESTE>"
        Dim XT As New System.Xml.XmlDocument
        XT.LoadXml(DT)
        Return XT
    End Function

    <WebMethod()>
    Public Function RetString(ByVal InString As String) As String
        Return "Hello World"
    End Function

    <WebMethod()>
    Public Function RetInt(ByVal InString As String) As Integer
        Return 1
    End Function

    <WebMethod()>
    Public Function RetInt32(ByVal InString As String) As Int32
        Return 2
    End Function

    <WebMethod()>
    Public Function RetInt16(ByVal InString As String) As Int16
        Return 3
    End Function

    <WebMethod()>
    Public Function RetInt64(ByVal InString As String) As Int64
        Return 4
    End Function

    <WebMethod()>
    Public Function RetDate(ByVal InString As String) As DateTime
        Return DateTime.Now
    End Function

    <WebMethod()>
    Public Function RetDouble(ByVal InString As String) As Double
        Return 1.2
    End Function

    <WebMethod()>
    Public Function RetSingle(ByVal InString As String) As Single
        Return 2.3
    End Function

    <WebMethod()>
    Public Function RetType(ByVal InString As String) As Type
        Return Type.GetType("System.String")
    End Function

    <WebMethod()>
    Public Function RetIEnumerableOf(ByVal InString As String) As User()
        Dim RetUsers As New List(Of User)
        ' The loop runs for X = 0 through 5, giving six users; for X = 3 the user has Id 3,
        ' FullName "abc 3", and Login and Password "demo3".
        For X = 0 To 5
            Dim NewUser As New User
            NewUser.FullName = "abc " & X.ToString
            NewUser.Id = X
            NewUser.Login = "demo" & X.ToString
            NewUser.Password = "demo" & X.ToString
            RetUsers.Add(NewUser)
        Next
        Return RetUsers.ToArray
    End Function

    ''' <summary>
    ''' Builds the same six users as RetIEnumerableOf but returns the List itself instead of an
    ''' array.
    ''' </summary>
    <WebMethod()>
    Public Function RetTypedList(ByVal InString As String) As List(Of User)
        Dim RetUsers As New List(Of User)
        For X = 0 To 5
            Dim NewUser As New User
            NewUser.FullName = "abc " & X.ToString
            NewUser.Id = X
            NewUser.Login = "demo" & X.ToString
            NewUser.Password = "demo" & X.ToString
            RetUsers.Add(NewUser)
        Next
        Return RetUsers
    End Function

    ''' <summary>
    ''' Same six users, returned through the non-generic IList interface.
    ''' </summary>
    <WebMethod()>
    Public Function RetIList(ByVal InString As String) As IList
        Dim RetUsers As New List(Of User)
        For X = 0 To 5
            Dim NewUser As New User
            NewUser.FullName = "abc " & X.ToString
            NewUser.Id = X
            NewUser.Login = "demo" & X.ToString
            NewUser.Password = "demo" & X.ToString
            RetUsers.Add(NewUser)
        Next
        Return RetUsers
    End Function

    <WebMethod()>
    Public Function RetArrayList(ByVal InString As String) As ArrayList
        ' Same six users held in an untyped ArrayList, so each element is stored as Object.
        Dim RetUsers As New ArrayList()
        For X = 0 To 5
            Dim NewUser As New User
            NewUser.FullName = "abc " & X.ToString
            NewUser.Id = X
            NewUser.Login = "demo" & X.ToString
            NewUser.Password = "demo" & X.ToString

            RetUsers.Add(NewUser)
        Next
        Return RetUsers
    End Function

    ''' <summary>
    ''' Returns a User with no properties set when InString does not parse as an integer; otherwise
    ''' isTrue chooses one of two fixed profiles, Id 1 with Login "admin" or Id 2 with Login "xxxx".
    ''' </summary>
    <WebMethod()>
    Public Function RetUser(ByVal InString As String, ByVal isTrue As Boolean, ByVal testInt As Integer) As User
        Dim ParsedInt As Integer
        If Not Integer.TryParse(InString, ParsedInt) Then
            Return New User
        End If

        ParsedInt = InString
        Dim newUser As New User

        If isTrue Then
            newUser.BirthDate = Date.Now.AddDays(1)
            newUser.Company = "Sample"
            newUser.CreateDate = Date.Now
            newUser.Email = "admin@sample.example"
            newUser.FailedAnswerCount = 0
            newUser.FailedAnswerDate = Nothing
            newUser.FailedPwdCount = 0
            newUser.FailedPwdDate = Nothing
            newUser.FullName = "DrataVia Administrator"
            newUser.Guid = New Guid().ToString()
            newUser.Id = 1
            newUser.Password = "<password>"
            newUser.IsApproved = True
            newUser.IsLockedout = False
            newUser.Login = "admin"
            newUser.SystemUser = True
        Else
            newUser.BirthDate = Date.Now.AddDays(1)
            newUser.Company = "XXXXX"
            newUser.CreateDate = Date.Now
            newUser.Email = "xxxx@xxxx.com"
            newUser.FailedAnswerCount = 0
            newUser.FailedAnswerDate = Nothing
            newUser.FailedPwdCount = 0
            newUser.FailedPwdDate = Nothing
            newUser.FullName = "Xxxxxxxxxx Xxxxxxxxxxxxx"
            newUser.Guid = New Guid().ToString()
            newUser.Id = 2
            newUser.Password = "xxx1234"
            newUser.IsApproved = True
            newUser.IsLockedout = False
            newUser.Login = "xxxx"
            newUser.SystemUser = True
        End If
        Return newUser
    End Function

    <WebMethod()>
    Public Function RetObject(ByVal InString As String) As Object
        Return 2.3
    End Function

    <WebMethod()>
    Public Sub NoRet()
        Dim SR As String = String.Empty
    End Sub

    <WebMethod()>
    Public Function RetBoolean(ByVal InString As String) As Boolean
        Return True
    End Function

    <WebMethod()>
    Public Function RetChar(ByVal InString As String) As Char
        Return "."
    End Function

    <WebMethod()>
    Public Function RetDecimal(ByVal InString As String) As Decimal
        Return 3.12
    End Function

    <WebMethod()>
    Public Function RetByte(ByVal InString As String) As Byte
        Return 0
    End Function

    <WebMethod()>
    Public Function RetSByte(ByVal InString As String) As SByte
        Return 1
    End Function
End Class
