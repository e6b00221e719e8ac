' Shrinks image bytes to fit optional width and height bounds and re-encodes them as JPEG at a
' clamped quality. Resize decodes with GDI+, redraws onto a new bitmap with high-quality settings,
' and gets the installed JPEG codec from GetJpegEncoder. The output is JPEG whatever the input
' format was.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Public Class ImageService
    Public Function Resize(ByVal inputBytes As Byte(),
                           Optional maxWidth As Integer = 0,
                           Optional maxHeight As Integer = 0,
                           Optional quality As Long = 75
                           ) As Byte()

        If inputBytes Is Nothing Then
            Return Nothing
        End If

        Using ms As New MemoryStream(inputBytes)
            ' The source stream must stay open while the GDI+ image is in use, which is why the
            ' Using blocks are nested.
            Using img = Image.FromStream(ms)

                Dim scale As Double = 1.0

                ' A bound of 0 or less is ignored by using Double.MaxValue for its ratio. For
                ' example, a 4000x3000 image with maxWidth 800 and no height gives scaleW 0.2, so
                ' scale is 0.2 and the output is 800x600.
                If maxWidth > 0 OrElse maxHeight > 0 Then
                    Dim scaleW = If(maxWidth > 0, CDbl(maxWidth) / img.Width, Double.MaxValue)
                    Dim scaleH = If(maxHeight > 0, CDbl(maxHeight) / img.Height, Double.MaxValue)
                    scale = Math.Min(scaleW, scaleH)

                    ' Images already within bounds keep their size, so the method never enlarges.
                    If scale > 1.0 Then scale = 1.0
                End If

                ' CInt rounds, so a very small scale can yield 0; each side is kept at one pixel
                ' at least, since the Bitmap constructor throws on a zero size.
                Dim newWidth = Math.Max(1, CInt(img.Width * scale))
                Dim newHeight = Math.Max(1, CInt(img.Height * scale))

                Using bitmap = New Bitmap(newWidth, newHeight)
                    Using g = Graphics.FromImage(bitmap)
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = SmoothingMode.HighQuality
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        g.CompositingQuality = CompositingQuality.HighQuality
                        g.DrawImage(img, 0, 0, newWidth, newHeight)
                    End Using

                    Using outStream = New MemoryStream()
                        Dim jpgEncoder = GetJpegEncoder()
                        If jpgEncoder Is Nothing Then Throw New Exception("JPEG encoder not found")

                        Dim encoderParams = New EncoderParameters(1)
                        ' Quality is clamped to the range 0 to 100, so 150 becomes 100 and -5
                        ' becomes 0.
                        encoderParams.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, Math.Max(0L, Math.Min(100L, quality)))

                        bitmap.Save(outStream, jpgEncoder, encoderParams)
                        Return outStream.ToArray()
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing if no installed encoder reports the image/jpeg MIME type.
    ''' </summary>
    Private Function GetJpegEncoder() As ImageCodecInfo
        Dim codecs = ImageCodecInfo.GetImageEncoders()
        Return codecs.FirstOrDefault(Function(c) c.MimeType = "image/jpeg")
    End Function

End Class
