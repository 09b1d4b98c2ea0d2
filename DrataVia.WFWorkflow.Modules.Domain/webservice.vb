' Stores and loads web service records through DBContext, and turns string parameter values into
' typed objects. Create, Update, Delete and GetInfo each hand the record or its id straight to
' DBContext; deleting by record delegates to the id overload. The two StringToObject overloads
' convert in different ways. One resolves a full type name with Type.GetType and
' Convert.ChangeType. The other matches keywords in the type name against a fixed list and falls
' back to default values.
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Library.Logger
Imports DrataVia.DataMapper
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization.Glossary
Imports DrataVia.Globalization
Imports DrataVia.Objects
Imports DrataVia.Objects.CommonEnumerations
Imports DrataVia.Objects.DataDictionary
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.WorkflowSteps
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Modules

Public Module WebService

#Region "Properties"
    Friend Const ModuleGuid As String = "E8588324-A835-408D-A85B-41803920A1E2"

#Region "Shared CRUD"

    Public Sub Create(ByRef item As Objects.WebService)
        DBContext.AddItem(item, Nothing)
    End Sub

    Public Sub Update(ByVal item As Objects.WebService)
        DBContext.UpdateItem(item, Nothing)
    End Sub

    Public Sub Delete(ByVal item As Objects.WebService)
        Delete(item.Id)
    End Sub

    ''' <summary>
    ''' The id is passed as a string, together with an empty string and False.
    ''' </summary>
    Public Sub Delete(ByVal itemId As Integer)
        DBContext.DeleteItem(Of Objects.WebService)(itemId.ToString, String.Empty, False)
    End Sub

    Public Function GetInfo(ByVal itemId As Integer) As Objects.WebService
        ' Reads request CacheType.Application, so repeated lookups of the same id may come from
        ' the application cache.
        Return DBContext.GetItem(Of Objects.WebService)(itemId, Nothing, Nothing, CacheType.Application)
    End Function


#End Region

#End Region

#Region "Functions"
    ''' <summary>
    ''' This overload needs a name Type.GetType can resolve, such as "System.Int32". On a
    ''' FormatException it returns the localized glossary message instead of a typed value, so
    ''' callers can receive a String. Any other failure returns Nothing.
    ''' </summary>
    Public Function StringToObject(ByVal paramValue As String, ByVal paramType As String, ByVal errorMsg As Boolean) As Object

        Dim value As Object
        Try
            ' An unresolvable name makes Type.GetType return Nothing, and ChangeType then throws
            ' an ArgumentNullException, which the general Catch turns into Nothing.
            value = Convert.ChangeType(paramValue, Type.GetType(paramType))
        Catch ex As FormatException
            value = MngGlossary.GetText("errwebserviceformatexception")
        Catch ex As Exception
            value = Nothing
        End Try
        Return value

    End Function

    Public Function StringToObject(ByVal paramValue As String, ByVal paramType As String) As Object

        Dim value As Object

        ' A Nothing input returns Nothing without looking at paramType.
        If Not (paramValue Is Nothing) Then
            ' Branches test upper-cased substrings in order, and the first match wins, so
            ' "System.String" and "string" both take this branch.
            If paramType.ToUpper.Contains("STRING") Then
                value = paramValue
            ElseIf paramType.ToUpper.Contains("INT16") Then
                Dim i As Int16
                Dim res As Boolean

                ' TryParse serves only as a check, and the text is converted again with CType. On
                ' failure the result is a boxed Integer 0, not an Int16.
                res = Int16.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, Int16)
                End If


            ElseIf paramType.ToUpper.Contains("INT32") Then
                Dim i As Int32
                Dim res As Boolean

                res = Int32.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, Int32)
                End If

            ElseIf paramType.ToUpper.Contains("INT64") Then
                Dim i As Int64
                Dim res As Boolean

                res = Int64.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, Int64)
                End If

            ElseIf paramType.ToUpper.Contains("BOOL") Then

                Dim i As Boolean
                Dim res As Boolean

                res = Boolean.TryParse(paramValue, i)
                If Not res Then
                    ' Boolean.TryParse accepts "true" or "False" in any letter case, and any other
                    ' text gives False.
                    value = False
                Else
                    value = CType(paramValue, Boolean)
                End If
            ElseIf paramType.ToUpper.Contains("DATE") Then


                Dim i As DateTime
                Dim res As Boolean

                res = DateTime.TryParse(paramValue, i)
                If Not res Then
                    ' Unparseable dates become the current local time, not a fixed default.
                    value = Date.Now
                Else
                    value = CType(paramValue, DateTime)
                End If

            ElseIf paramType.ToUpper.Contains("BYTE") AndAlso Not paramType.ToUpper.Contains("SBYTE") Then
                Dim i As Byte
                Dim res As Boolean

                res = Byte.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, Byte)
                End If


            ElseIf paramType.ToUpper.Contains("CHAR") Then
                ' This conversion has no TryParse guard and keeps only the first character of the
                ' text.
                value = CType(paramValue, Char)
            ElseIf paramType.ToUpper.Contains("DOUBLE") Then
                Dim i As Double
                Dim res As Boolean

                res = Double.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, [Double])
                End If
            ElseIf paramType.ToUpper.Contains("DECIMAL") Then
                Dim i As Decimal
                Dim res As Boolean

                res = Decimal.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, Decimal)
                End If


            ElseIf paramType.ToUpper.Contains("OBJECT") Then

                value = CType(paramValue, [Object])
            ElseIf paramType.ToUpper.Contains("SBYTE") Then

                Dim i As SByte
                Dim res As Boolean

                res = SByte.TryParse(paramValue, i)
                If Not res Then
                    value = 0
                Else
                    value = CType(paramValue, SByte)
                End If
            ElseIf paramType.ToUpper.Contains("SINGLE") Then

                ' Single has no TryParse guard, so text that does not convert raises an exception
                ' to the caller.
                value = CType(paramValue, [Single])
            Else
                ' Type names that match no keyword give Nothing.
                value = Nothing
            End If
        Else
            value = Nothing
        End If

        Return value

    End Function
#End Region

End Module
