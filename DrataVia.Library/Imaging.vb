' Image helpers built on System.Drawing, plus a nested class that renders a web page to a
' thumbnail. ResizeImage fits a bitmap inside a box while keeping its aspect ratio.
' ReduceImageToSize lowers JPEG quality step by step through ChangeImageQuality until the encoded
' size fits a byte limit. URLThumbnailer runs a WinForms WebBrowser on its own STA thread and
' captures the page when it finishes loading. It passes the capture through ResizeImage and
' ReduceImageToSize, and its instance fields carry settings and the result between the calling
' thread, the browser thread and the load handler.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Public Class Imaging

    Public Shared Function ResizeImage(
     originalImage As Bitmap, newWidth As Integer, newHeight As Integer,
     Optional ByVal pixelInterpolation As InterpolationMode = InterpolationMode.HighQualityBicubic,
     Optional ByVal pixelOffset As PixelOffsetMode = PixelOffsetMode.HighQuality) _
         As Bitmap

        ' Calculate the best fit.
        Dim scale As Single =
              newWidth / originalImage.Width
        ' The smaller of the two ratios is kept so the result fits inside both limits: for an
        ' 800x600 source into 200x220, 200/800 = 0.25 and 220/600 ≈ 0.367, so scale is 0.25 and
        ' the output is 200x150.
        If scale > newHeight / originalImage.Height Then _
           scale = newHeight / originalImage.Height

        ' Make the new bitmap.
        Dim newBitmap As New Bitmap(
              CInt(originalImage.Width * scale),
              CInt(originalImage.Height * scale))
        ' The new bitmap belongs to the caller; only the Graphics object is disposed here.
        Dim newGraphics As Graphics =
              Graphics.FromImage(newBitmap)

        ' Draw the image onto the new bitmap.
        newGraphics.SmoothingMode = SmoothingMode.AntiAlias
        newGraphics.CompositingMode = CompositingMode.SourceOver
        newGraphics.CompositingQuality = CompositingQuality.HighQuality
        newGraphics.InterpolationMode = pixelInterpolation
        newGraphics.PixelOffsetMode = pixelOffset

        ' Drawing into the whole new bitmap stretches the source to it; both sides came from one
        ' scale, so the aspect ratio holds up to CInt rounding.
        newGraphics.DrawImage(originalImage, 0, 0,
                              newBitmap.Width, newBitmap.Height)
        newGraphics.Dispose()

        Return newBitmap
    End Function
    ''' <summary>
    ''' Changes the quality of an image.
    ''' </summary>
    ''' <param name="OriginalImage">The original image.</param>
    ''' <param name="compressionValue">The compression value.</param>
    ''' <returns>The output image.</returns>
    Public Shared Function ChangeImageQuality(ByVal OriginalImage As Bitmap, ByVal compressionValue As Long) As Bitmap
        ' compressionValue becomes the JPEG Quality parameter, where lower values give smaller,
        ' lossier output.
        Dim jgpEncoder As ImageCodecInfo = GetEncoderInfo(ImageFormat.Jpeg)
        Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
        Dim myEncoderParameters As New EncoderParameters(1)
        Dim myEncoderParameter As New EncoderParameter(myEncoder, compressionValue)

        myEncoderParameters.Param(0) = myEncoderParameter
        Dim memory As New MemoryStream
        OriginalImage.Save(memory, jgpEncoder, myEncoderParameters)

        ' A Bitmap built from a stream needs that stream kept open for its lifetime, so the
        ' MemoryStream is not disposed here.
        Dim newImage As New Bitmap(memory)
        Return newImage
    End Function
    ''' <summary>
    ''' Reduces an images size to less than MaxSize. (kilobytes)
    ''' </summary>
    ''' <param name="OriginalImage">The original image.</param>
    ''' <param name="MaxSize">The max size in kilobytes.</param>
    ''' <returns>The output image.</returns>
    Public Shared Function ReduceImageToSize(ByVal OriginalImage As Bitmap, ByVal MaxSize As Long) As Bitmap
        ' MaxSize is compared directly with the JPEG stream length in bytes. If the first
        ' default-quality save already fits, that encoding is returned. Otherwise qualities
        ' 90, 80 … 10 are tried (nine attempts). If none fits, the quality-10 result is
        ' returned anyway. Each attempt is measured by re-saving at that attempt's
        ' quality.
        Dim CompressionTest As New Bitmap(OriginalImage)
        ' A copy of the image is encoded for the first measurement and disposed right after,
        ' leaving OriginalImage untouched.
        Dim CompressionTestStream As New MemoryStream
        CompressionTest.Save(CompressionTestStream, ImageFormat.Jpeg)
        CompressionTest.Dispose()
        Dim CompressionTestValue As Integer = 90 '90% Quality as a start
        'check the memory stream length
        While CompressionTestStream.Length > MaxSize
            ' The image is encoded at the current quality and decoded back, then encoded again at
            ' the same quality below; that second encoding is what the loop measures and what is
            ' finally returned.
            Dim changeQualityResult As Bitmap = ChangeImageQuality(OriginalImage, CompressionTestValue)
            CompressionTestStream.Dispose()
            CompressionTestStream = New MemoryStream
            Dim qualityParameters As New EncoderParameters(1)
            qualityParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(CompressionTestValue))
            changeQualityResult.Save(CompressionTestStream, GetEncoderInfo(ImageFormat.Jpeg), qualityParameters)
            qualityParameters.Dispose()
            changeQualityResult.Dispose()
            ' After the quality-10 attempt the value drops to 0, which ends the loop.
            CompressionTestValue -= 10
            If CompressionTestValue < 1 Then
                Exit While

            End If

        End While

        ' The final stream is decoded and then copied into an independent bitmap, so both the
        ' stream and the decoded bitmap can be disposed before returning.
        Dim loadedImage As New Bitmap(CompressionTestStream)
        Dim newImage As New Bitmap(loadedImage)
        loadedImage.Dispose()
        CompressionTestStream.Dispose()

        Return newImage

    End Function

    ''' <summary>
    ''' Encoders are matched by the format's Guid; Nothing comes back when no installed encoder
    ''' handles the format.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal format As ImageFormat) As ImageCodecInfo
        Dim KVIndex As Integer
        Dim imageCodes() As ImageCodecInfo
        imageCodes = ImageCodecInfo.GetImageEncoders()
        For KVIndex = 0 To imageCodes.Length - 1
            If imageCodes(KVIndex).FormatID = format.Guid Then
                Return imageCodes(KVIndex)
            End If
        Next KVIndex
        Return Nothing
    End Function

    ''' <summary>
    ''' Request settings and the result live in instance fields that the browser thread reads and
    ''' writes, so one instance serves one request at a time.
    ''' </summary>
    Public Class URLThumbnailer
        Private _Url As String
        Private _Width As Int16
        Private _Height As Int16
        Private _LoadDelay As Int16
        Private _ImageName As String
        Private _ReturnImage As Bitmap
        Private _Browser As WebBrowser
        Private _NavHeight As Int16 = 600
        Private _NavWidth As Int16 = 800
        ''' <summary>
        ''' Byte limit handed to ReduceImageToSize, compared with the JPEG stream length.
        ''' </summary>
        Private _MaxFileSize As Long = 10000
        ''' <summary>
        ''' Lets only the first DocumentCompleted event produce a capture, since the event can be
        ''' raised more than once for one page, such as once per frame.
        ''' </summary>
        Private _URLReturned As Boolean

        Public Function CreateThumbnail(ByVal URL As String,
                                        ByVal ImageFileName As String,
                                        Optional ByVal Height As Int16 = 220,
                                        Optional ByVal Width As Int16 = 200,
                          Optional ByVal LoadDelay As Int16 = 0,
                          Optional ByVal NavigatorWidth As Int16 = 800,
                          Optional ByVal NavigatorHeight As Int16 = 600,
                          Optional ByVal MaxFileSize As Long = 10000) As Boolean
            'Page height and width are for the output, 

            'i.e. page 1600 x 1200 will get reduced/stretched to 200 x 160

            Try

                If Not URL.ToLower.StartsWith("http") Then

                    _Url = "http://" & URL
                Else
                    _Url = URL
                End If
                _Width = Width
                _Height = Height
                _ImageName = ImageFileName
                _LoadDelay = LoadDelay
                _NavWidth = NavigatorWidth
                _NavHeight = NavigatorHeight
                _MaxFileSize = MaxFileSize
                ' Cleared first so the success check below reflects only this run.
                _ReturnImage = Nothing
                ' Blocks until the browser thread has stopped, either after a capture or after its
                ' timeout.
                ReadImageThumbNail()
                ' Nothing here means the page never completed within the timeout; a failed capture
                ' still leaves a blank bitmap, so that case returns True.
                If _ReturnImage Is Nothing Then
                    Return False

                Else
                    Return True

                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, NameOf(URLThumbnailer), ex.ToString, Monitoring.EventCodes.General, ex)
                Return False

            End Try

        End Function
        ''' <summary>
        ''' The bitmap stays owned by this instance and is released by Dispose.
        ''' </summary>
        Public ReadOnly Property Thumbnail As Bitmap
            Get
                Return _ReturnImage
            End Get
        End Property

        ''' <summary>
        ''' The calling thread busy-waits on ThreadState until the browser thread has fully stopped,
        ''' so every field it set is in place when this returns.
        ''' </summary>
        Private Sub ReadImageThumbnail()
            Dim _ProcStart As Date
            Dim Thread1 As Thread

            _ProcStart = Now
            Thread1 = New Thread(AddressOf GetThumb)
            'To use web browser must set thread to be STA
            Thread1.SetApartmentState(ApartmentState.STA)
            Thread1.Start()

            Do
            Loop While Thread1.ThreadState <> ThreadState.Stopped

        End Sub
        ''' <summary>
        ''' Everything here runs on the STA thread: the browser is created, navigated, pumped and
        ''' disposed on the same thread.
        ''' </summary>
        Private Sub GetThumb()
            Dim _Stop As Date

            _Browser = New WebBrowser
            _Browser.Width = _NavWidth
            _Browser.Height = _NavHeight
            _Browser.ScrollBarsEnabled = False
            ' With AllowNavigation off, the browser does not follow further navigations once the
            ' first page has loaded.
            _Browser.AllowNavigation = False
            _Browser.AllowWebBrowserDrop = False

            AddHandler _Browser.DocumentCompleted, New WebBrowserDocumentCompletedEventHandler(AddressOf CompletedLoad)

            _URLReturned = False
            _Browser.Navigate(_Url)

            'Set a 30 second timeout
            _Stop = Now.AddSeconds(30)
            ' The wait ends early only when CompletedLoad has set _ReturnImage; otherwise it gives
            ' up after 30 seconds, checked every 1.5 seconds.
            Do While Now < _Stop And _ReturnImage Is Nothing
                Thread.Sleep(1500) 'Wait for URL to be returned
                ' DoEvents pumps this thread's messages, which is what lets the browser load and
                ' raise DocumentCompleted here.
                Application.DoEvents()

            Loop
            _Browser.Dispose()

        End Sub
        ''' <summary>
        ''' Captures the page at navigator size, fits it into _Width by _Height, shrinks its JPEG to
        ''' _MaxFileSize bytes and keeps a copy in _ReturnImage. If a file name was given, the copy
        ''' is also saved there as JPEG.
        ''' </summary>
        Private Sub CompletedLoad(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
            If Not _URLReturned Then
                _URLReturned = True
                Dim imgOriginal As New Bitmap(_NavWidth, _NavHeight)

                'Wait for everything to display
                If _LoadDelay > 0 Then
                    ' _LoadDelay is in seconds; messages keep being pumped meanwhile so scripts
                    ' and late content can finish drawing.
                    Dim delayEnd As Date = Now.AddSeconds(_LoadDelay)
                    Do While Now < delayEnd
                        Application.DoEvents()
                        Thread.Yield()
                    Loop
                End If
                ' Loading is stopped before the capture.
                _Browser.Stop()
                Try
                    _Browser.DrawToBitmap(imgOriginal, New Rectangle(0, 0, _NavWidth, _NavHeight))

                    ' With the defaults, an 800x600 capture into 200 wide by 220 high scales by
                    ' 0.25, giving 200x150.
                    Dim imgResized As Bitmap = ResizeImage(imgOriginal, _Width, _Height, InterpolationMode.HighQualityBicubic, PixelOffsetMode.HighQuality)
                    imgOriginal.Dispose()
                    imgOriginal = ReduceImageToSize(imgResized, _MaxFileSize)
                    imgResized.Dispose()
                    ' A separate copy is stored so the reduced bitmap can be disposed
                    ' independently.
                    _ReturnImage = New Bitmap(imgOriginal)
                    If Not String.IsNullOrWhiteSpace(_ImageName) Then _ReturnImage.Save(_ImageName, System.Drawing.Imaging.ImageFormat.Jpeg)
                    imgOriginal.Dispose()

                Catch ex As Exception
                    imgOriginal.Dispose()
                    DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "URLThumbnail", ex.ToString, Monitoring.EventCodes.General, ex)
                    ' On failure a blank bitmap of the requested size is stored, which also ends
                    ' the wait loop in GetThumb.
                    _ReturnImage = New Bitmap(_Width, _Height)
                End Try

            End If

        End Sub
        ''' <summary>
        ''' Releases only the thumbnail; the browser is disposed by GetThumb on its own thread.
        ''' </summary>
        Public Sub Dispose()
            If _ReturnImage IsNot Nothing Then _ReturnImage.Dispose()

        End Sub

    End Class

End Class
