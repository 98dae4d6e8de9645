Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Moves images between GDI+ (System.Drawing) and WPF imaging, which decodes and encodes TIFF,
''' JPEG and PNG with their colour profiles and converts pixel formats and colour contexts.
''' </summary>
Module modWPFimaging

    ''' <summary>
    ''' Decodes frame frameIndex (the page of a multi-page TIFF) of the image file in imgStream. The
    ''' pixels are read at once, so the stream may be closed afterwards. The pixel format is kept;
    ''' ignoreColorProfile drops an embedded colour profile.
    ''' </summary>
    Public Function BitmapImage_FromStream(ByVal imgStream As Stream, ByVal frameIndex As Integer, ByVal ignoreColorProfile As Boolean) As BitmapSource
        Dim createOpts As BitmapCreateOptions = BitmapCreateOptions.PreservePixelFormat
        If ignoreColorProfile Then createOpts = createOpts Or BitmapCreateOptions.IgnoreColorProfile
        imgStream.Position = 0
        Dim imgDecoder As BitmapDecoder = BitmapDecoder.Create(imgStream, createOpts, BitmapCacheOption.OnLoad)
        Return imgDecoder.Frames(frameIndex)
    End Function

    Public Function BitmapImage_FromBytes(ByRef imgBytes() As Byte, ByVal frameIndex As Integer, ByVal ignoreColorProfile As Boolean) As BitmapSource
        Using ms As New MemoryStream(imgBytes)
            Return BitmapImage_FromStream(ms, frameIndex, ignoreColorProfile)
        End Using
    End Function

    ''' <summary>
    ''' The bitmap goes over as a PNG, which keeps its pixels and resolution.
    ''' </summary>
    Public Function BitmapImage_FromBitmap(ByVal srcBitmap As System.Drawing.Bitmap) As BitmapImage
        Dim ms As New MemoryStream()
        srcBitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        ms.Position = 0
        Dim retImage As New BitmapImage()
        retImage.BeginInit()
        retImage.CacheOption = BitmapCacheOption.OnLoad
        retImage.StreamSource = ms
        retImage.EndInit()
        retImage.Freeze()
        ms.Dispose()
        Return retImage
    End Function

    ''' <summary>
    ''' Returns a new 32-bit ARGB bitmap with the image's pixels and resolution; the caller owns it.
    ''' </summary>
    Public Function BitmapImage2Bitmap(ByVal srcImage As BitmapSource) As System.Drawing.Bitmap
        Dim bgraImage As BitmapSource = srcImage
        If srcImage.Format <> PixelFormats.Bgra32 Then bgraImage = New FormatConvertedBitmap(srcImage, PixelFormats.Bgra32, Nothing, 0)
        Dim retBitmap As New System.Drawing.Bitmap(bgraImage.PixelWidth, bgraImage.PixelHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim bmData As System.Drawing.Imaging.BitmapData = retBitmap.LockBits(New System.Drawing.Rectangle(0, 0, retBitmap.Width, retBitmap.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, retBitmap.PixelFormat)
        bgraImage.CopyPixels(System.Windows.Int32Rect.Empty, bmData.Scan0, bmData.Stride * bmData.Height, bmData.Stride)
        retBitmap.UnlockBits(bmData)
        retBitmap.SetResolution(CSng(srcImage.DpiX), CSng(srcImage.DpiY))
        Return retBitmap
    End Function

    ''' <summary>
    ''' Encodes the image as a JPEG of jpgQualityPct (1 to 100), turned clockwise by
    ''' rotateQuarterTurns times 90 degrees, into a new stream positioned at its start.
    ''' </summary>
    Public Function BitmapImage2JPEGbytes(ByVal srcImage As BitmapSource, ByVal jpgQualityPct As Integer, ByVal rotateQuarterTurns As Integer) As MemoryStream
        Dim jpgEncoder As New JpegBitmapEncoder()
        jpgEncoder.QualityLevel = Math.Max(1, Math.Min(100, jpgQualityPct))
        jpgEncoder.Rotation = CType(rotateQuarterTurns Mod 4, System.Windows.Media.Imaging.Rotation)
        jpgEncoder.Frames.Add(BitmapFrame.Create(srcImage))
        Dim retStream As New MemoryStream()
        jpgEncoder.Save(retStream)
        retStream.Position = 0
        Return retStream
    End Function

    ''' <summary>
    ''' Converts the image from the colour space of srcColorContext to newFormat in that of
    ''' dstColorContext; without a destination context the standard one of newFormat (sRGB for the
    ''' RGB formats) is used.
    ''' </summary>
    Public Function BitmapImage2BitmapImage_ChangeColorContext(ByVal srcImage As BitmapSource, ByVal newFormat As PixelFormat, ByVal srcColorContext As ColorContext, ByVal dstColorContext As ColorContext) As BitmapSource
        If IsNothing(dstColorContext) Then dstColorContext = New ColorContext(newFormat)
        If IsNothing(srcColorContext) Then srcColorContext = New ColorContext(srcImage.Format)
        Return New ColorConvertedBitmap(srcImage, srcColorContext, dstColorContext, newFormat)
    End Function

    Public Function BitmapImage2BitmapImage_ChangeFormat(ByVal srcImage As BitmapSource, ByVal newFormat As PixelFormat) As BitmapSource
        Return New FormatConvertedBitmap(srcImage, newFormat, Nothing, 0)
    End Function

End Module
