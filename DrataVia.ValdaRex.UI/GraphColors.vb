' Builds a list of chart colours. Up to nine requested colours come from a fixed, ordered palette.
' Above nine, every colour is drawn at random from one Random instance shared by all calls.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Collections.Generic

Public Class GraphColors

    ' --------------------------------------------------------------------------------
    ' Private Member(s)
    ' --------------------------------------------------------------------------------

    Private Shared m_Rnd As New Random()

    ' --------------------------------------------------------------------------------
    ' Private Method(s)
    ' --------------------------------------------------------------------------------

    Private Shared Function RandomRGBColor() As Color
        ' Random.Next excludes its upper bound, so each channel falls in 0 to 254. The colour is
        ' fully opaque, and the same colour can come up more than once.
        Return Color.FromArgb(m_Rnd.Next(0, 255), _
                              m_Rnd.Next(0, 255), _
                              m_Rnd.Next(0, 255))
    End Function

    ' --------------------------------------------------------------------------------
    ' Public Method(s)
    ' --------------------------------------------------------------------------------

    Public Shared Function GetColors(ByVal ColorCount As Integer) As List(Of Color)

        Dim colors As New List(Of Color)

        ' For example, 3 gives Blue, Red and Yellow, while 12 gives twelve random colours with no
        ' palette entries. Zero or a negative count runs the loop no times and returns an empty
        ' list.
        If ColorCount > 9 Then
            Dim i As Int16
            For i = 0 To CShort(ColorCount - 1)
                colors.Add(RandomRGBColor)
            Next i
        Else
            Dim i As Int16
            For i = 0 To CShort(ColorCount - 1)
                ' The loop index picks palette entries in order, so the first colours are the same
                ' on every call.
                Select Case i
                    Case 0
                        colors.Add(Color.Blue)
                    Case 1
                        colors.Add(Color.Red)
                    Case 2
                        colors.Add(Color.Yellow)
                    Case 3
                        colors.Add(Color.Plum)
                    Case 4
                        colors.Add(Color.Green)
                    Case 5
                        colors.Add(Color.Purple)
                    Case 6
                        colors.Add(Color.Cyan)
                    Case 7
                        colors.Add(Color.Brown)
                    Case 8
                        colors.Add(Color.Orange)
                End Select
            Next i
        End If

        Return colors

    End Function

End Class
