Imports System.Windows.Media

''' <summary>
''' The two ICC colour contexts that colours are converted between: the CMYK profile of the print
''' data and the RGB profile of the screen (the pixel formats' own contexts when none is given).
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

    Public Sub Dispose() Implements IDisposable.Dispose
        cmykContext = Nothing
        rgbContext = Nothing
    End Sub

End Class
