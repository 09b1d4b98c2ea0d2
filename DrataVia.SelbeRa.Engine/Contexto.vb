' Resolves a dotted context expression to a string by reading public fields, through reflection,
' of an object kept in ASP.NET application state or in the current request's Items. The first
' segment, minus its first two characters, names the object. The rest form a field path, and the
' last segment loses its final two characters. On an error the method logs it and returns Nothing.
Imports System.Reflection
Imports System.Web
Imports DrataVia.Monitoring

Public Class Contexto

    Public Shared Function GetContextPropertyValue(pstrContextString As String) As String

        Dim objContextValue As Object
        Dim strPropertyValue As String

        Try

            Dim intIndex As Integer
            Dim strFieldProperty() As String = pstrContextString.Split(".")
            ' Example: "xxUser.Namexx" splits to {"xxUser", "Namexx"}, which gives the object
            ' "User" and, after the next line, the field "Name".
            Dim strObjectName As String = Right(pstrContextString.Split(".")(0), pstrContextString.Split(".")(0).Length - 2)
            If strFieldProperty.Length <= 2 Then strFieldProperty(1) = Left(strFieldProperty(1), strFieldProperty(1).Length - 2)

            'Identifica objeto de contexto e Cast now
            If HttpContext.Current.Application.Get(strObjectName) IsNot Nothing Then
                ' Application state wins when both stores hold the name, and only this first field
                ' lookup ignores case.
                objContextValue = HttpContext.Current.Application.Get(strObjectName).GetType.GetField(strFieldProperty(1), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance).GetValue(HttpContext.Current.Application.Get(strObjectName))
            Else
                objContextValue = HttpContext.Current.Items.Item(strObjectName).GetType.GetField(strFieldProperty(1), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance).GetValue(HttpContext.Current.Items.Item(strObjectName))
            End If

            If strFieldProperty.Length > 2 Then
                ' With "xxA.B.Cxx", field B was read above untrimmed, and this loop runs once for
                ' "Cxx", trimmed to "C".
                For intIndex = 1 To strFieldProperty.Length - 2
                    Dim strField As String = strFieldProperty(intIndex + 1)
                    If intIndex = strFieldProperty.Length - 2 Then strField = Left(strFieldProperty(intIndex + 1), strFieldProperty(intIndex + 1).Length - 2)
                    objContextValue = objContextValue.GetType.GetField(strField).GetValue(objContextValue)
                Next
            End If

            strPropertyValue = objContextValue.ToString

        Catch ex As Exception
            Events.Raise(EventTypes.ApplicationError, "SelbeRa.Engine.Contexto.GetContextPropertyValue", ex.ToString, 105000, Nothing)
        End Try

        Return strPropertyValue

    End Function

End Class
