Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' A captcha challenge, kept in the application cache (or the session) under its guid until
''' CaptchaImageHandler draws it as a JPEG.
''' </summary>
<Serializable>
Public Class CaptchaImage
    Public Property Text As String
    Public Property Width As Integer = 180
    Public Property Height As Integer = 50

    ''' <summary>
    ''' Draws the text, each character slightly turned, over a hatched background. The caller
    ''' disposes the bitmap.
    ''' </summary>
    Public Function RenderImage() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        Dim rnd As New Random()
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using back As New HatchBrush(HatchStyle.SmallConfetti, Color.LightGray, Color.White)
                g.FillRectangle(back, 0, 0, Width, Height)
            End Using
            Dim chars As String = If(Text, String.Empty)
            If chars.Length > 0 Then
                Dim charWidth As Single = CSng(Width) / chars.Length
                Using font As New Font(FontFamily.GenericSansSerif, Height * 0.5F, FontStyle.Bold, GraphicsUnit.Pixel)
                    For i As Integer = 0 To chars.Length - 1
                        Dim state = g.Save()
                        g.TranslateTransform(charWidth * i + charWidth / 4, Height / 4.0F)
                        g.RotateTransform(rnd.Next(-15, 16))
                        g.DrawString(chars(i).ToString(), font, Brushes.DarkSlateGray, 0, 0)
                        g.Restore(state)
                    Next
                End Using
            End If
        End Using
        Return bmp
    End Function
End Class
