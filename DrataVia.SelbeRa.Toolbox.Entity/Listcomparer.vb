' Compares two objects by the value of one named public property, read through reflection, for use
' with non-generic sorting such as ArrayList.Sort.
Imports System.Collections

''' <summary>
''' Obiekt porowna dwa obiekty, uzywany w sortowaniu, porownuje takze tylko wybrane pola
''' </summary>
Public Class ListComparer
    Implements IComparer

    Private strPropertyName As String
    Private blnDesc As Boolean

    Public Sub New(ByVal strPropertyName As String)
        Me.New(strPropertyName, False)
    End Sub

    ''' <summary>
    ''' PropertyName must be set to a real property before this comparer is used.
    ''' </summary>
    Public Sub New()
        Me.New("")
    End Sub


    Public Sub New(ByVal strPropertyName As String, ByVal blnDesc As Boolean)
        Me.strPropertyName = strPropertyName
        Me.blnDesc = blnDesc
    End Sub

    ''' <summary>
    ''' Nazwa porownywanego pola
    ''' </summary>
    Public Property PropertyName() As String
        Get
            Return strPropertyName
        End Get
        Set(ByVal Value As String)
            strPropertyName = Value
        End Set
    End Property

    ''' <summary>
    ''' Czy porownanie odwrotne
    ''' </summary>
    Public Property Desc() As Boolean
        Get
            Return blnDesc
        End Get
        Set(ByVal Value As Boolean)
            blnDesc = Value
        End Set
    End Property

    Public Function Compare(ByVal obj1 As Object, ByVal obj2 As Object) As Integer Implements IComparer.Compare
        ' Both objects must expose the named property; the values are then compared with
        ' late-bound operators, so they need mutually comparable types.
        Dim value1 As Object = obj1.GetType().GetProperty(strPropertyName).GetValue(obj1, Nothing)
        Dim value2 As Object = obj2.GetType().GetProperty(strPropertyName).GetValue(obj2, Nothing)
        ' True converts to -1 in Visual Basic. For values 3 and 5, the ascending branch gives -1 -
        ' 0 = -1, so 3 sorts first; the descending branch gives 0 - (-1) = 1, so 5 sorts first.
        ' Equal values give 0.
        If blnDesc Then
            Return CInt(value1 > value2) - CInt(value1 < value2)
        Else
            Return CInt(value1 < value2) - CInt(value1 > value2)
        End If

    End Function
End Class
