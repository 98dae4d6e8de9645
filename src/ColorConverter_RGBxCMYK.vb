Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Converts colours between RGB and CMYK through two ICC colour contexts: the CMYK profile of the
''' print data and the RGB profile of the screen (sRGB when none is given).
''' </summary>
Friend Class ColorConverter_RGBxCMYK
    Implements IDisposable

    Private cmykContext As ColorContext
    Private rgbContext As ColorContext

    ''' <summary>
    ''' The standard contexts of the CMYK and RGB pixel formats.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(ByVal cmykColorContext As ColorContext, ByVal rgbColorContext As ColorContext)
        cmykContext = If(cmykColorContext, New ColorContext(PixelFormats.Cmyk32))
        rgbContext = If(rgbColorContext, New ColorContext(PixelFormats.Bgr24))
    End Sub

    ''' <summary>
    ''' CMYK values 0 to 255 to a System.Drawing colour.
    ''' </summary>
    Public Function CMYKtoRGB(ByVal c As Byte, ByVal m As Byte, ByVal y As Byte, ByVal k As Byte) As System.Drawing.Color
        Dim rgbPixel() As Byte = ConvertPixel({c, m, y, k}, PixelFormats.Cmyk32, cmykContext, PixelFormats.Bgr24, rgbContext, 3)
        Return System.Drawing.Color.FromArgb(rgbPixel(2), rgbPixel(1), rgbPixel(0))
    End Function

    ''' <summary>
    ''' A System.Drawing colour to CMYK values 0 to 255, in that order.
    ''' </summary>
    Public Function RGBtoCMYK(ByVal rgbColor As System.Drawing.Color) As Byte()
        Return ConvertPixel({rgbColor.B, rgbColor.G, rgbColor.R, 0}, PixelFormats.Bgr24, rgbContext, PixelFormats.Cmyk32, cmykContext, 4)
    End Function

    Private Function ConvertPixel(ByVal srcPixel() As Byte, ByVal srcFormat As PixelFormat, ByVal srcContext As ColorContext, ByVal dstFormat As PixelFormat, ByVal dstContext As ColorContext, ByVal dstBytes As Integer) As Byte()
        Dim srcImage As BitmapSource = BitmapSource.Create(1, 1, 96, 96, srcFormat, Nothing, srcPixel, 4)
        Dim dstImage As New ColorConvertedBitmap(srcImage, srcContext, dstContext, dstFormat)
        ' one pixel in a 4-byte row
        Dim dstPixel(3) As Byte
        dstImage.CopyPixels(dstPixel, 4, 0)
        ReDim Preserve dstPixel(dstBytes - 1)
        Return dstPixel
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        cmykContext = Nothing
        rgbContext = Nothing
    End Sub

End Class
