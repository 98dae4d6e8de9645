Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Partial Module modDC

    'Used to find colors and then crop (i.e. delete) extra "white" area
    'surrounding the barcode image.
    'Outputs: Cropped output image with "colors" removed
    Public Function Image_AutoCropByColor(ByRef inpImage As Image, ByVal backColor As Color) As Image

        ' Only R, G and B are compared and alpha is ignored, so a transparent pixel with the
        ' background's RGB counts as margin.
        Dim colorR As Integer = Convert.ToInt32(backColor.R)
        Dim colorG As Integer = Convert.ToInt32(backColor.G)
        Dim colorB As Integer = Convert.ToInt32(backColor.B)

        'Don't mess with GIF files, since they can be animated and I don't
        'want to mess with multi-frame animations.
        If inpImage.RawFormat.Guid = System.Drawing.Imaging.ImageFormat.Gif.Guid Then
            'Return a copy of the input image (NOT the input image itself, since the input image will be deleted later
            Return DirectCast(inpImage.Clone, System.Drawing.Image)
        End If

        ' inpImage must be a Bitmap at run time; DirectCast throws for a Metafile. GIFs never
        ' reach this point.
        Dim bm As Bitmap = DirectCast(inpImage, Bitmap)    'convert the image to a "bitmap" object
        Dim col As Color

        Dim blnFoundCol As Boolean = False                 'used to jump out of loops

        Dim intX As Integer
        Dim intY As Integer

        ' These stay 0 when every pixel matches backColor, while imgBottom and imgRight keep their
        ' full-size presets, so an all-background image comes back as an unchanged copy.
        Dim imgTop As Integer
        Dim imgBottom As Integer
        Dim imgLeft As Integer
        Dim imgRight As Integer
        Dim imgWidth As Integer
        Dim imgHeight As Integer

        'First, find the TOP coordinate of the image:
        blnFoundCol = False
        'For Y-coord = the top of the input image to the bottom of the input image...
        For intY = 0 To inpImage.Height - 1
            'For X-coord = the left of the input image to the right of the input image...
            For intX = 0 To inpImage.Width - 1
                ' Each scan stops at the first pixel that differs. A busy image finishes quickly,
                ' while a nearly blank one reads almost every pixel through GetPixel, once for
                ' each side.
                col = bm.GetPixel(intX, intY)
                'Check: is the color of this pixel "white?".
                'If, No=continue
                'Else... If Yes=exit
                If (col.R <> colorR OrElse col.G <> colorG) OrElse col.B <> colorB Then
                    'We found a pixel (somewhere along the margin areas) that is not "white".
                    'Thus we are at the top coordinate of the image, not the margin area above it.
                    imgTop = intY
                    blnFoundCol = True
                    Exit For
                End If
            Next intX
            'Second step of this loop, so we can exit the outer "Y-coord" loop
            If blnFoundCol Then
                Exit For
            End If
        Next intY

        'Second, find the BOTTOM coordinate of the image:
        blnFoundCol = False
        imgBottom = inpImage.Height - 1
        'For Y-coord = the bottom of the input image to the top of the input image...
        For intY = (inpImage.Height - 1) To 0 Step -1
            'For X-coord = the left of the input image to the right of the input image...
            For intX = 0 To inpImage.Width - 1
                col = bm.GetPixel(intX, intY)
                'Check: is the color of this pixel "white?".
                'If, No=continue
                'Else... If Yes=exit
                If (col.R <> colorR OrElse col.G <> colorG) OrElse col.B <> colorB Then
                    'We found a pixel (somewhere along the margin areas) that is not "white".
                    'Thus we are at the bottom coordinate of the image, not the margin area below it.
                    imgBottom = intY
                    blnFoundCol = True
                    Exit For
                End If
            Next intX
            'Second step of this loop, so we can exit the outer "Y-coord" loop
            If blnFoundCol Then
                Exit For
            End If
        Next intY

        'Third, find the LEFT coordinate of the image:
        blnFoundCol = False
        imgLeft = 0
        'For X-coord = the left of the input image to the right of the input image...
        For intX = 0 To inpImage.Width - 1
            'For Y-coord = the top of the input image to the bottom of the input image...
            For intY = 0 To inpImage.Height - 1
                col = bm.GetPixel(intX, intY)
                'Check: is the color of this pixel "white?".
                'If, No=continue
                'Else... If Yes=exit
                If (col.R <> colorR OrElse col.G <> colorG) OrElse col.B <> colorB Then
                    'We found a pixel (somewhere along the margin areas) that is not "white".
                    'Thus we are at the left coordinate of the image, not the margin area to the left of it.
                    imgLeft = intX
                    blnFoundCol = True
                    Exit For
                End If
            Next intY
            'Second step of this loop, so we can exit the outer "X-coord" loop
            If blnFoundCol Then
                Exit For
            End If
        Next intX

        'Fourth, find the RIGHT coordinate of the image:
        blnFoundCol = False
        imgRight = inpImage.Width - 1
        'For X-coord = the right of the input image to the left of the input image...
        For intX = (inpImage.Width - 1) To 0 Step -1
            'For Y-coord = the top of the input image to the bottom of the input image...
            For intY = 0 To inpImage.Height - 1
                col = bm.GetPixel(intX, intY)
                'Check: is the color of this pixel "white?".
                'If, No=continue
                'Else... If Yes=exit
                If (col.R <> colorR OrElse col.G <> colorG) OrElse col.B <> colorB Then
                    'We found a pixel (somewhere along the margin areas) that is not "white".
                    'Thus we are at the right coordinate of the image, not the margin area to the right of it.
                    imgRight = intX
                    blnFoundCol = True
                    Exit For
                End If
            Next intY
            'Second step of this loop, so we can exit the outer "X-coord" loop
            If blnFoundCol Then
                Exit For
            End If
        Next intX

        ' Bounds are inclusive: a left of 10 and a right of 109 give a width of 100.
        imgWidth = imgRight - imgLeft + 1
        imgHeight = imgBottom - imgTop + 1

        'Finally, if the image size is the same as the inpImage size, do NOT
        'resize it (because that is computationally expensive).  In this case,
        'just return "a copy of the input image" (because a copy must be returned as the
        'input image gets deleted from memory later).
        If imgLeft = 0 AndAlso imgTop = 0 AndAlso (imgRight = (inpImage.Width - 1) AndAlso imgBottom = (inpImage.Height - 1)) Then
            'Return a copy of the input image (NOT the input image itself, since the input image will be deleted later
            Return DirectCast(inpImage.Clone, System.Drawing.Image)
        End If

        ' Graphics.FromImage cannot draw onto an indexed pixel format, so cropping an indexed
        ' image throws here.
        Dim newImage As Bitmap = New Bitmap(imgWidth, imgHeight, inpImage.PixelFormat)
        Dim newGraphics As Graphics = Graphics.FromImage(newImage)
        ' Source and target rectangles are the same size, so pixels are copied one to one with no
        ' scaling.
        newGraphics.DrawImage(inpImage, New Rectangle(0, 0, imgWidth, imgHeight), New Rectangle(imgLeft, imgTop, imgWidth, imgHeight), GraphicsUnit.Pixel)
        newGraphics.Dispose()

        ' Every path returns a new image and never inpImage itself; the caller owns the result and
        ' must dispose it.
        Return newImage

    End Function

    ''' <summary>
    ''' Source corners are inclusive pixel coordinates. A -1 in srcX2 or srcY2 means the whole
    ''' image, and a -1 in destWidth or destHeight means the source size.
    ''' </summary>
    Public Function Image_CopySection(ByVal srcImg As Image, ByVal destImg As Image, Optional srcX1 As Single = 0, Optional srcY1 As Single = 0, Optional srcX2 As Single = -1, Optional srcY2 As Single = -1, Optional destX As Single = 0, Optional destY As Single = 0, Optional destWidth As Single = -1, Optional destHeight As Single = -1, Optional pasteTransparent As Boolean = False, Optional pasteAntiAlias As Boolean = False, Optional rasterOp As Integer = SRCAND, Optional transparentColor As Integer = -1) As Boolean
        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Single
        Dim intSrcHeight As Single
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim intOrigicinalImageWidth As Integer
            Dim intOrigicinalImageHeight As Integer
            Call Image_GetDimensions(srcImg, intOrigicinalImageWidth, intOrigicinalImageHeight)
            intSrcWidth = intOrigicinalImageWidth
            intSrcHeight = intOrigicinalImageHeight
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            ' Ends are inclusive: srcX1=10 and srcX2=59 give a width of 50.
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        Dim destX2 As Single
        Dim destY2 As Single
        'Are we copying the ENTIRE image? We know this is the case if dest= default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth
            destY2 = destHeight
        Else
            destX2 = destX + destWidth
            destY2 = destY + destHeight
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = destWidth / intSrcWidth
            sngStretchY = destHeight / intSrcHeight
        End If

        'Define a "graphics" object based on the image:
        Dim gr As Graphics
        ' The Graphics is made here and disposed before returning; destImg itself stays with the
        ' caller.
        gr = Graphics.FromImage(destImg)

        gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
        gr.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
        If pasteAntiAlias Then
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Else
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        End If
        gr.InterpolationMode = Drawing2D.InterpolationMode.High

        'NOTE: This conversion, applied to GDI objects created in memory
        '      without a hDC is NECESSARY for the PolyBezier, PolyLine,  and
        '      FillPolygon functions provided by the GDI+.  In other
        '      words, you MUST take this conversion into account when working
        '      with memory-based GDI+ objects. If you don't, the polygons and
        '      polylines drawn to memory-based image objects will be drawn at
        '      72/96 the specified size! This is NOT necessary, however, when
        '      using GDI+ ON a VB-created HDC (hdcMemory).  It is also not
        '      necessary when working strictly with GDI, regardless of the
        '      underlying control (VB-created HDC or GDI-created).  The upshot of
        '      this paragraph is that you must convert your graphics context
        '      to points before using the PolyBezier, PolyLine, or FillPolygon
        '      functions in a memory-based image.
        Dim curDPIsrc As PointF
        curDPIsrc = ImageDPI_Get(srcImg)
        ' DrawImageUnscaled sizes the image by its stored resolution, not by its pixel count. So
        ' the source briefly takes the target's DPI. Without that, a 300-pixel-wide image marked
        ' 300 dpi would land only 96 pixels wide on a 96-dpi surface. The change is made on srcImg
        ' itself and is undone after the draw, so nothing that can leave early belongs in between.
        ImageDPI_Set(srcImg, gr.DpiX, gr.DpiY)

        ' DrawImageUnscaledAndClipped takes no source offset, so it is used only for a same-size
        ' copy that starts at the source's top-left corner; everything else goes through DrawImage.
        If intSrcWidth = destWidth And intSrcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            gr.DrawImageUnscaledAndClipped(srcImg, New Rectangle(CInt(destX), CInt(destY), CInt(intSrcWidth), CInt(intSrcHeight)))
        Else
            ' With GraphicsUnit.Pixel the source rectangle is in pixels, so the source DPI does
            ' not change which area is read.
            gr.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, intSrcWidth, intSrcHeight), GraphicsUnit.Pixel)
        End If

        ImageDPI_Set(srcImg, curDPIsrc.X, curDPIsrc.Y)
        gr.Dispose()

        ' Returns True on every path that does not throw.
        Return True
    End Function

    ''' <summary>
    ''' Works like Image_CopySection, but draws onto a Graphics the caller made. Its compositing,
    ''' smoothing and interpolation settings are used as they are, and it is not disposed here.
    ''' </summary>
    Public Function Graphics_CopySection(ByVal srcImg As Image, ByVal destGfx As Graphics, Optional srcX1 As Single = 0, Optional srcY1 As Single = 0, Optional srcX2 As Single = -1, Optional srcY2 As Single = -1, Optional destX As Single = 0, Optional destY As Single = 0, Optional destWidth As Single = -1, Optional destHeight As Single = -1, Optional pasteTransparent As Boolean = False, Optional pasteAntiAlias As Boolean = False, Optional rasterOp As Integer = SRCAND, Optional transparentColor As Integer = -1) As Boolean
        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Single
        Dim intSrcHeight As Single
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim intOrigicinalImageWidth As Integer
            Dim intOrigicinalImageHeight As Integer
            Call Image_GetDimensions(srcImg, intOrigicinalImageWidth, intOrigicinalImageHeight)
            intSrcWidth = intOrigicinalImageWidth
            intSrcHeight = intOrigicinalImageHeight
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        Dim destX2 As Single
        Dim destY2 As Single
        'Are we copying the ENTIRE image? We know this is the case if dest= default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth
            destY2 = destHeight
        Else
            destX2 = destX + destWidth
            destY2 = destY + destHeight
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = destWidth / intSrcWidth
            sngStretchY = destHeight / intSrcHeight
        End If

        'NOTE: This conversion, applied to GDI objects created in memory
        '      without a hDC is NECESSARY for the PolyBezier, PolyLine,  and
        '      FillPolygon functions provided by the GDI+.  In other
        '      words, you MUST take this conversion into account when working
        '      with memory-based GDI+ objects. If you don't, the polygons and
        '      polylines drawn to memory-based image objects will be drawn at
        '      72/96 the specified size! This is NOT necessary, however, when
        '      using GDI+ ON a VB-created HDC (hdcMemory).  It is also not
        '      necessary when working strictly with GDI, regardless of the
        '      underlying control (VB-created HDC or GDI-created).  The upshot of
        '      this paragraph is that you must convert your graphics context
        '      to points before using the PolyBezier, PolyLine, or FillPolygon
        '      functions in a memory-based image.
        Dim curDPIsrc As PointF
        curDPIsrc = ImageDPI_Get(srcImg)
        ' Here the source takes destGfx's DPI, so the size match is with the caller's surface.
        ImageDPI_Set(srcImg, destGfx.DpiX, destGfx.DpiY)

        If intSrcWidth = destWidth And intSrcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            destGfx.DrawImageUnscaledAndClipped(srcImg, New Rectangle(CInt(destX), CInt(destY), CInt(intSrcWidth), CInt(intSrcHeight)))
        Else
            destGfx.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, intSrcWidth, intSrcHeight), GraphicsUnit.Pixel)
        End If

        ImageDPI_Set(srcImg, curDPIsrc.X, curDPIsrc.Y)

        Return True
    End Function

    Public Function Image_CopyDCsection_GDIplus(ByVal srcDC As IntPtr, ByVal destImg As Image, Optional srcX1 As Single = 0, Optional srcY1 As Single = 0, Optional srcX2 As Single = -1, Optional srcY2 As Single = -1, Optional destX As Single = 0, Optional destY As Single = 0, Optional destWidth As Single = -1, Optional destHeight As Single = -1, Optional pasteTransparent As Boolean = False, Optional pasteAntiAlias As Boolean = False, Optional rasterOp As Integer = SRCAND, Optional transparentColor As Integer = -1) As Boolean
        'Copies a bitmap of the DC into an image using GDI+

        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Single
        Dim intSrcHeight As Single
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim intOrigicinalImageWidth As Integer
            Dim intOrigicinalImageHeight As Integer
            Call hDC_GetDimensions(srcDC, intOrigicinalImageWidth, intOrigicinalImageHeight)
            intSrcWidth = intOrigicinalImageWidth
            intSrcHeight = intOrigicinalImageHeight
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        Dim destX2 As Single
        Dim destY2 As Single
        'Are we copying the ENTIRE image? We know this is the case if dest= default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth
            destY2 = destHeight
        Else
            destX2 = destX + destWidth
            destY2 = destY + destHeight
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = destWidth / intSrcWidth
            sngStretchY = destHeight / intSrcHeight
        End If

        'Get a picture of the source DC:
        Dim hBmp As IntPtr
        Dim newImage As Bitmap
        'Define a "graphics" object based on the image:
        Dim gr As Graphics
        hBmp = hDC_GetHBitMap(srcDC)
        ' FromHbitmap builds a separate GDI+ bitmap from the handle, so the transparency and DPI
        ' changes below touch only this copy, which is disposed at the end.
        newImage = System.Drawing.Bitmap.FromHbitmap(hBmp)
        ' With the default transparentColor of -1 every bit is set, so Color.FromArgb gives opaque
        ' white (A, R, G and B all 255).
        If pasteTransparent Then
            Dim ct1 As Color = Color.FromArgb(transparentColor)
            newImage.MakeTransparent(Color.FromArgb(transparentColor))    'does NOT work, so you need to specify the "if transparent use background color" function
        End If
        ' The source rectangle below is read from the copy of the DC's bitmap, so srcX1 and srcY1
        ' are positions within that bitmap.
        gr = Graphics.FromImage(destImg)

        gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
        gr.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        If pasteAntiAlias Then
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Else
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        End If
        gr.InterpolationMode = Drawing2D.InterpolationMode.High

        'Set the DPI of newImage to the DPI of gr (so measurements are the same between the two)
        '96 dpi = 37.795 pixels/cm; 254 dpi = 100 pixels/cm; 360.00288 dpi = 1417.3 pixels/cm
        Dim curDPI As PointF
        ' The copy's DPI is matched to the target's for the same reason as in Image_CopySection,
        ' so the unscaled draw keeps one source pixel per target pixel.
        curDPI = ImageDPI_Get(newImage)
        ImageDPI_Set(newImage, gr.DpiX, gr.DpiY)
        'NOTE: This conversion, applied to GDI objects created in memory
        '      without a hDC is NECESSARY for the PolyBezier, PolyLine,  and
        '      FillPolygon functions provided by the GDI+.  In other
        '      words, you MUST take this conversion into account when working
        '      with memory-based GDI+ objects. If you don't, the polygons and
        '      polylines drawn to memory-based image objects will be drawn at
        '      72/96 the specified size! This is NOT necessary, however, when
        '      using GDI+ ON a VB-created HDC (hdcMemory).  It is also not
        '      necessary when working strictly with GDI, regardless of the
        '      underlying control (VB-created HDC or GDI-created).  The upshot of
        '      this paragraph is that you must convert your graphics context
        '      to points before using the PolyBezier, PolyLine, or FillPolygon
        '      functions in a memory-based image.

        If intSrcWidth = destWidth And intSrcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            gr.DrawImageUnscaledAndClipped(newImage, New Rectangle(CInt(destX), CInt(destY), CInt(intSrcWidth), CInt(intSrcHeight)))
        Else
            gr.DrawImage(newImage, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, intSrcWidth, intSrcHeight), GraphicsUnit.Pixel)
        End If

        ImageDPI_Set(newImage, curDPI.X, curDPI.Y)
        gr.Dispose()
        ' Disposing here releases only the GDI+ copy; the handle from hDC_GetHBitMap is left as it
        ' was.
        newImage.Dispose()

        Return True
    End Function

    ''' <summary>
    ''' Works like Image_CopyDCsection_GDIplus, but draws onto the caller's Graphics with its
    ''' current quality settings and leaves it undisposed.
    ''' </summary>
    Public Function Graphics_CopyDCsection(ByVal srcDC As IntPtr, ByVal destGfx As Graphics, Optional srcX1 As Single = 0, Optional srcY1 As Single = 0, Optional srcX2 As Single = -1, Optional srcY2 As Single = -1, Optional destX As Single = 0, Optional destY As Single = 0, Optional destWidth As Single = -1, Optional destHeight As Single = -1, Optional pasteTransparent As Boolean = False, Optional pasteAntiAlias As Boolean = False, Optional rasterOp As Integer = SRCAND, Optional transparentColor As Integer = -1) As Boolean
        'Copies a bitmap of the DC onto a graphics surface using GDI+

        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Single
        Dim intSrcHeight As Single
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim intOrigicinalImageWidth As Integer
            Dim intOrigicinalImageHeight As Integer
            Call hDC_GetDimensions(srcDC, intOrigicinalImageWidth, intOrigicinalImageHeight)
            intSrcWidth = intOrigicinalImageWidth
            intSrcHeight = intOrigicinalImageHeight
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        Dim destX2 As Single
        Dim destY2 As Single
        'Are we copying the ENTIRE image? We know this is the case if dest= default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth
            destY2 = destHeight
        Else
            destX2 = destX + destWidth
            destY2 = destY + destHeight
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = destWidth / intSrcWidth
            sngStretchY = destHeight / intSrcHeight
        End If

        'Get a picture of the source DC:
        Dim hBmp As IntPtr
        Dim newImage As Bitmap
        hBmp = hDC_GetHBitMap(srcDC)
        newImage = System.Drawing.Bitmap.FromHbitmap(hBmp)
        If pasteTransparent Then
            Dim ct1 As Color = Color.FromArgb(transparentColor)
            newImage.MakeTransparent(Color.FromArgb(transparentColor))    'does NOT work, so you need to specify the "if transparent use background color" function
        End If

        'Set the DPI of newImage to the DPI of destGfx (so measurements are the same between the two)
        '96 dpi = 37.795 pixels/cm; 254 dpi = 100 pixels/cm; 360.00288 dpi = 1417.3 pixels/cm
        Dim curDPI As PointF
        curDPI = ImageDPI_Get(newImage)
        ImageDPI_Set(newImage, destGfx.DpiX, destGfx.DpiY)
        'NOTE: This conversion, applied to GDI objects created in memory
        '      without a hDC is NECESSARY for the PolyBezier, PolyLine,  and
        '      FillPolygon functions provided by the GDI+.  In other
        '      words, you MUST take this conversion into account when working
        '      with memory-based GDI+ objects. If you don't, the polygons and
        '      polylines drawn to memory-based image objects will be drawn at
        '      72/96 the specified size! This is NOT necessary, however, when
        '      using GDI+ ON a VB-created HDC (hdcMemory).  It is also not
        '      necessary when working strictly with GDI, regardless of the
        '      underlying control (VB-created HDC or GDI-created).  The upshot of
        '      this paragraph is that you must convert your graphics context
        '      to points before using the PolyBezier, PolyLine, or FillPolygon
        '      functions in a memory-based image.

        If intSrcWidth = destWidth And intSrcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            destGfx.DrawImageUnscaledAndClipped(newImage, New Rectangle(CInt(destX), CInt(destY), CInt(intSrcWidth), CInt(intSrcHeight)))
        Else
            destGfx.DrawImage(newImage, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, intSrcWidth, intSrcHeight), GraphicsUnit.Pixel)
        End If

        ImageDPI_Set(newImage, curDPI.X, curDPI.Y)
        newImage.Dispose()

        Return True
    End Function

    Public Function Image_CopyImage(ByVal srcImg As Image, ByVal destImg As Image, Optional srcX1 As Single = 0, Optional srcY1 As Single = 0, Optional srcX2 As Single = -1, Optional srcY2 As Single = -1, Optional destX As Single = 0, Optional destY As Single = 0, Optional destWidth As Single = -1, Optional destHeight As Single = -1, Optional pasteTransparent As Boolean = False, Optional pasteAntiAlias As Boolean = False, Optional rasterOp As Integer = SRCAND, Optional transparentColor As Integer = -1) As Boolean
        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Single
        Dim intSrcHeight As Single
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            ' The size comes straight from srcImg.Width and Height here, not through
            ' Image_GetDimensions.
            intSrcWidth = srcImg.Width
            intSrcHeight = srcImg.Height
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        Dim destX2 As Single
        Dim destY2 As Single
        'Are we copying the ENTIRE image? We know this is the case if dest= default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth
            destY2 = destHeight
        Else
            destX2 = destX + destWidth
            destY2 = destY + destHeight
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = destWidth / intSrcWidth
            sngStretchY = destHeight / intSrcHeight
        End If

        'Define a "graphics" object based on the image:
        Dim gr As Graphics
        gr = Graphics.FromImage(destImg)

        gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
        gr.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
        If pasteAntiAlias Then
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Else
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        End If
        gr.InterpolationMode = Drawing2D.InterpolationMode.High

        'NOTE: This conversion, applied to GDI objects created in memory
        '      without a hDC is NECESSARY for the PolyBezier, PolyLine,  and
        '      FillPolygon functions provided by the GDI+.  In other
        '      words, you MUST take this conversion into account when working
        '      with memory-based GDI+ objects. If you don't, the polygons and
        '      polylines drawn to memory-based image objects will be drawn at
        '      72/96 the specified size! This is NOT necessary, however, when
        '      using GDI+ ON a VB-created HDC (hdcMemory).  It is also not
        '      necessary when working strictly with GDI, regardless of the
        '      underlying control (VB-created HDC or GDI-created).  The upshot of
        '      this paragraph is that you must convert your graphics context
        '      to points before using the PolyBezier, PolyLine, or FillPolygon
        '      functions in a memory-based image.
        Dim curDPIsrc As PointF
        curDPIsrc = ImageDPI_Get(srcImg)
        ImageDPI_Set(srcImg, gr.DpiX, gr.DpiY)

        If intSrcWidth = destWidth And intSrcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            gr.DrawImageUnscaledAndClipped(srcImg, New Rectangle(CInt(destX), CInt(destY), CInt(intSrcWidth), CInt(intSrcHeight)))
        Else
            gr.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, intSrcWidth, intSrcHeight), GraphicsUnit.Pixel)
        End If
        ' Disposing the Graphics first is harmless, since the DPI restore touches only srcImg.
        gr.Dispose()

        ImageDPI_Set(srcImg, curDPIsrc.X, curDPIsrc.Y)

        Return True
    End Function

    Private Sub ImageDPI_Set(ByVal inpImageOrBitmap As System.Drawing.Image, ByVal newDPIx As Single, ByVal newDPIy As Single)
        'Purpose: Set the resolution of a bitmap
        '96 dpi = 37.795 pixels/cm; 254 dpi = 100 pixels/cm; 360.00288 dpi = 1417.3 pixels/cm
        Dim tmpBmp As System.Drawing.Bitmap
        ' The image must really be a Bitmap; the CType throws InvalidCastException for a Metafile.
        ' SetResolution changes only the stored DPI, never the pixels.
        tmpBmp = CType(inpImageOrBitmap, System.Drawing.Bitmap)
        tmpBmp.SetResolution(newDPIx, newDPIy)
    End Sub

    Private Function ImageDPI_Get(ByVal inpImageOrBitmap As System.Drawing.Image) As PointF
        'Purpose: Get the resolution of a bitmap
        '96 dpi = 37.795 pixels/cm; 254 dpi = 100 pixels/cm; 360.00288 dpi = 1417.3 pixels/cm
        Dim currxy As PointF
        ' Reads the stored DPI of any Image; unlike ImageDPI_Set it does not need a Bitmap.
        currxy = New PointF(inpImageOrBitmap.HorizontalResolution, inpImageOrBitmap.VerticalResolution)
        Return currxy
    End Function

    Public Function hDC_CopySection_InTiles_WithMask( _
                                    ByVal srcImageDC As IntPtr, _
                                    ByVal srcMaskDC As IntPtr, _
                                    ByVal destDC As IntPtr, _
                        Optional ByVal srcX1 As Integer = 0, _
                        Optional ByVal srcY1 As Integer = 0, _
                        Optional ByVal srcX2 As Integer = -1, _
                        Optional ByVal srcY2 As Integer = -1, _
                        Optional ByVal destX As Integer = 0, _
                        Optional ByVal destY As Integer = 0, _
                        Optional ByVal destWidth As Integer = -1, _
                        Optional ByVal destHeight As Integer = -1, _
                        Optional ByVal pasteTransparent As Boolean = False, _
                        Optional ByVal pasteAntiAlias As Boolean = False, _
                        Optional ByVal rasterOp As Integer = SRCAND, _
                        Optional ByVal transparentColor As Integer = -1 _
                                    ) As Boolean

        'typically, the srcImageDC is the DC of the image to be copied, the srcMaskDC is the DC of the transparency mask for the same image,
        'and the destDC is the DC of the destination (or area being drawn to)

        If srcMaskDC = IntPtr.Zero Then
            ' A zero mask handle means one plain tiled copy with the caller's own transparency,
            ' raster operation and key color.
            Return hDC_CopySection_InTiles(srcImageDC, destDC, _
                                           srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, _
                                           pasteTransparent, pasteAntiAlias, rasterOp, transparentColor)

        Else
            ' All three passes use the same source and target rectangles, so they land on the same
            ' pixels. The caller's pasteTransparent, rasterOp and transparentColor are not used on
            ' this path.
            Call hDC_CopySection_InTiles(srcImageDC, _
                                           destDC, _
                                           srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, _
                                           True, pasteAntiAlias, SRCINVERT, -1)
            'The above line creates all the BLACK area in the mask, and inverts the area you want copied.
            Call hDC_CopySection_InTiles(srcMaskDC, _
                                           destDC, _
                                           srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, _
                                           True, pasteAntiAlias, SRCAND, -1)
            'The above line creates the WHITE area in the mask, and the area you want copied is now BLACK
            Return hDC_CopySection_InTiles(srcImageDC, _
                                           destDC, _
                                           srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, _
                                           True, pasteAntiAlias, SRCINVERT, -1)
            'The above line pastes the area your want copied over the black area in destDC
        End If
    End Function

    Public Function hDC_CopySection_InTiles( _
                    ByVal srcDC As IntPtr, _
                    ByVal destDC As IntPtr, _
        Optional ByVal srcX1 As Integer = 0, _
        Optional ByVal srcY1 As Integer = 0, _
        Optional ByVal srcX2 As Integer = -1, _
        Optional ByVal srcY2 As Integer = -1, _
        Optional ByVal destX As Integer = 0, _
        Optional ByVal destY As Integer = 0, _
        Optional ByVal destWidth As Integer = -1, _
        Optional ByVal destHeight As Integer = -1, _
        Optional ByVal pasteTransparent As Boolean = False, _
        Optional ByVal pasteAntiAlias As Boolean = False, _
        Optional ByVal rasterOp As Integer = SRCAND, _
        Optional ByVal transparentColor As Integer = -1 _
        ) As Boolean

        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)
        Dim rasterOperator As Integer
        ' rasterOp is used only when pasteTransparent is True; otherwise every tile is a plain
        ' copy, whatever rasterOp holds.
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Integer
        Dim intSrcHeight As Integer
        'Are we copying the ENTIRE image? We know this is the case if src= default vals and src=0 (or 1)
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, intSrcWidth, intSrcHeight)
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        Dim destX2 As Integer
        Dim destY2 As Integer
        'Are we copying the ENTIRE image? We know this is the case if dest and src are = to default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth - 1
            destY2 = destHeight - 1
        Else
            destX2 = destX + destWidth - 1
            destY2 = destY + destHeight - 1
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        ' A zero or negative source size keeps both factors at 1, so there is no division by zero.
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            ' 2000 source pixels drawn into 1000 target pixels give a factor of 0.5.
            sngStretchX = CType(destWidth, Double) / CType(intSrcWidth, Double)
            sngStretchY = CType(destHeight, Double) / CType(intSrcHeight, Double)
        End If


        'Copy the entire hDC to the screen hDC
        Dim lngStretchResult2 As Integer
        Dim desIntDestWidth As Integer
        Dim curDestX As Integer
        ' curDestY and desIntSrcY1 carry on from one row of tiles to the next; curDestX and
        ' desIntSrcX1 restart at the left edge for each row.
        Dim curDestY As Integer = destY
        Dim desIntDestHeight As Integer
        Dim intSrcWidth_Partial As Integer
        Dim desIntSrcX1 As Integer
        Dim desIntSrcY1 As Integer = srcY1
        Dim intSrcHeight_Partial As Integer
        ' Both loops walk the source in tiles of at most 1000 pixels a side. For srcX1=0 and
        ' srcX2=2499 the tile widths are 1000, 1000 and 500, and the loop stops once desIntSrcX1
        ' reaches 2500. Do...Loop Until always runs once, so a zero-size source (srcX2=-1) still
        ' makes one zero-width blit and then stops.
        Do
            'See if we are not going to recopy areas already pasted (due to tiles of 1000 and partial pasting)
            'and if we are; subtract to find the extra width/height area
            If desIntSrcY1 + 1000 > srcY2 Then intSrcHeight_Partial = srcY2 - desIntSrcY1 + 1 Else intSrcHeight_Partial = 1000
            'Find the destination height (adjust for full or partial vertical paste)
            desIntDestHeight = CInt(Fix(intSrcHeight_Partial * sngStretchY))
            'Set the horizontal destination position
            curDestX = destX
            desIntSrcX1 = srcX1
            'Cycle through the horizontal columns across each row
            Do
                'See if we are not going to recopy areas already pasted (due to tiles of 1000 and partial pasting)
                'and if we are; subtract to find the extra width/height area
                If desIntSrcX1 + 1000 > srcX2 Then intSrcWidth_Partial = srcX2 - desIntSrcX1 + 1 Else intSrcWidth_Partial = 1000
                'Find the destination width (adjust for full or partial horizontal paste)
                desIntDestWidth = CInt(Fix(intSrcWidth_Partial * sngStretchX))
                'Do the paste
                If transparentColor = -1 Then
                    ' BitBlt is used only for a 1:1 tile with SRCCOPY and no key color; any
                    ' scaling or other raster operation goes through StretchBlt.
                    If desIntDestWidth = intSrcWidth_Partial AndAlso desIntDestHeight = intSrcHeight_Partial AndAlso rasterOperator = SRCCOPY Then
                        'no need to stretch, and no transparency; use BitBlt for speed
                        Call BitBlt(destDC, curDestX, curDestY, desIntDestWidth, desIntDestHeight, srcDC, desIntSrcX1, desIntSrcY1, rasterOperator)
                    Else
                        lngStretchResult2 = StretchBlt(destDC, curDestX, curDestY, desIntDestWidth, desIntDestHeight, srcDC, desIntSrcX1, desIntSrcY1, intSrcWidth_Partial, intSrcHeight_Partial, rasterOperator)
                    End If
                Else
                    ' Any transparentColor other than -1 sends every tile through TransparentBlt,
                    ' which takes the key color instead of a raster operation, so rasterOperator
                    ' is not applied.
                    lngStretchResult2 = CInt(TransparentBlt(destDC, curDestX, curDestY, desIntDestWidth, desIntDestHeight, srcDC, desIntSrcX1, desIntSrcY1, intSrcWidth_Partial, intSrcHeight_Partial, transparentColor))
                End If

                desIntSrcX1 = desIntSrcX1 + intSrcWidth_Partial
                curDestX = curDestX + desIntDestWidth
            Loop Until desIntSrcX1 > srcX2
            desIntSrcY1 = desIntSrcY1 + intSrcHeight_Partial
            curDestY = curDestY + desIntDestHeight
        Loop Until desIntSrcY1 > srcY2

        ' Only StretchBlt results are kept, and only the last tile's.
        Return (lngStretchResult2 <> 0)

    End Function

    ''' <summary>
    ''' Every tile goes through TransparentBlt with transparentColor as the key, 0 by default;
    ''' pasteTransparent is not read.
    ''' </summary>
    Public Function hDC_CopySection_InTiles_Transparent( _
                    ByVal srcDC As IntPtr, _
                    ByVal destDC As IntPtr, _
        Optional ByVal srcX1 As Integer = 0, _
        Optional ByVal srcY1 As Integer = 0, _
        Optional ByVal srcX2 As Integer = -1, _
        Optional ByVal srcY2 As Integer = -1, _
        Optional ByVal destX As Integer = 0, _
        Optional ByVal destY As Integer = 0, _
        Optional ByVal destWidth As Integer = -1, _
        Optional ByVal destHeight As Integer = -1, _
        Optional ByVal pasteTransparent As Boolean = False, _
        Optional ByVal pasteAntiAlias As Boolean = False, _
        Optional ByVal transparentColor As Integer = 0 _
        ) As Boolean

        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)
        Dim rasterOperator As Integer
        rasterOperator = SRCCOPY

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Integer
        Dim intSrcHeight As Integer
        'Are we copying the ENTIRE image? We know this is the case if src= default vals and src=0 (or 1)
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, intSrcWidth, intSrcHeight)
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        Dim destX2 As Integer
        Dim destY2 As Integer
        'Are we copying the ENTIRE image? We know this is the case if dest and src are = to default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth - 1
            destY2 = destHeight - 1
        Else
            destX2 = destX + destWidth - 1
            destY2 = destY + destHeight - 1
        End If

        Dim sngStretchX As Double
        Dim sngStretchY As Double
        If intSrcWidth <= 0 Or intSrcHeight <= 0 Then
            'Invalid image dimensions
            sngStretchX = 1
            sngStretchY = 1
        Else
            sngStretchX = CType(destWidth, Double) / CType(intSrcWidth, Double)
            sngStretchY = CType(destHeight, Double) / CType(intSrcHeight, Double)
        End If


        'Copy the entire hDC to the screen hDC
        Dim lngStretchResult2 As Integer
        Dim desIntDestWidth As Integer
        Dim curDestX As Integer
        Dim curDestY As Integer = destY
        Dim desIntDestHeight As Integer
        Dim intSrcWidth_Partial As Integer
        Dim desIntSrcX1 As Integer
        Dim desIntSrcY1 As Integer = srcY1
        Dim intSrcHeight_Partial As Integer
        Do
            'See if we are not going to recopy areas already pasted (due to tiles of 1000 and partial pasting)
            'and if we are; subtract to find the extra width/height area
            If desIntSrcY1 + 1000 > srcY2 Then intSrcHeight_Partial = srcY2 - desIntSrcY1 + 1 Else intSrcHeight_Partial = 1000
            'Find the destination height (adjust for full or partial vertical paste)
            desIntDestHeight = CInt(Fix(intSrcHeight_Partial * sngStretchY))
            'Set the horizontal destination position
            curDestX = destX
            desIntSrcX1 = srcX1
            'Cycle through the horizontal columns across each row
            Do
                'See if we are not going to recopy areas already pasted (due to tiles of 1000 and partial pasting)
                'and if we are; subtract to find the extra width/height area
                If desIntSrcX1 + 1000 > srcX2 Then intSrcWidth_Partial = srcX2 - desIntSrcX1 + 1 Else intSrcWidth_Partial = 1000
                'Find the destination width (adjust for full or partial horizontal paste)
                desIntDestWidth = CInt(Fix(intSrcWidth_Partial * sngStretchX))
                'Do the paste

                lngStretchResult2 = CInt(TransparentBlt(destDC, curDestX, curDestY, desIntDestWidth, desIntDestHeight, _
                                                srcDC, desIntSrcX1, desIntSrcY1, intSrcWidth_Partial, intSrcHeight_Partial, transparentColor))
                desIntSrcX1 = desIntSrcX1 + intSrcWidth_Partial
                curDestX = curDestX + desIntDestWidth

            Loop Until desIntSrcX1 > srcX2
            desIntSrcY1 = desIntSrcY1 + intSrcHeight_Partial
            curDestY = curDestY + desIntDestHeight
        Loop Until desIntSrcY1 > srcY2

        Return (lngStretchResult2 <> 0)

    End Function

    ''' <summary>
    ''' A tiled copy that always uses StretchBlt, even at 1:1, and has no key-color path.
    ''' </summary>
    Private Function hDC_CopySection_InTiles_PRV( _
                    ByVal srcDC As IntPtr, _
                    ByVal destDC As IntPtr, _
        Optional ByVal srcX1 As Integer = 0, _
        Optional ByVal srcY1 As Integer = 0, _
        Optional ByVal srcX2 As Integer = -1, _
        Optional ByVal srcY2 As Integer = -1, _
        Optional ByVal destX As Integer = 0, _
        Optional ByVal destY As Integer = 0, _
        Optional ByVal destWidth As Integer = -1, _
        Optional ByVal destHeight As Integer = -1, _
        Optional ByVal pasteTransparent As Boolean = False, _
        Optional ByVal pasteAntiAlias As Boolean = False, _
        Optional ByVal rasterOp As Integer = SRCAND _
        ) As Boolean

        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)
        Dim rasterOperator As Integer
        If pasteTransparent = True Then
            rasterOperator = rasterOp
        Else
            rasterOperator = SRCCOPY
        End If

        'Calculate the proper Size of the picture
        Dim intSrcWidth As Integer
        Dim intSrcHeight As Integer
        'Are we copying the ENTIRE image? We know this is the case if src= default vals
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, intSrcWidth, intSrcHeight)
            srcX2 = intSrcWidth - 1
            srcY2 = intSrcHeight - 1
        Else
            intSrcWidth = srcX2 - srcX1 + 1
            intSrcHeight = srcY2 - srcY1 + 1
        End If

        'Let's make sure that the srcX1 value is SMALLER than the srcX2 value
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        Dim destX2 As Integer
        Dim destY2 As Integer
        'Are we copying the ENTIRE image? We know this is the case if dest and src are = to default vals
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = intSrcWidth
            destHeight = intSrcHeight
            destX2 = destWidth - 1
            destY2 = destHeight - 1
        Else
            destX2 = destX + destWidth - 1
            destY2 = destY + destHeight - 1
        End If

        Dim sngStretchX As Double = CType(destWidth, Double) / CType(intSrcWidth, Double)
        Dim sngStretchY As Double = CType(destHeight, Double) / CType(intSrcHeight, Double)

        'Copy the entire hDC to the screen hDC
        Dim lngStretchResult2 As Integer
        Dim desIntDestWidth As Integer
        Dim curDestX As Integer
        Dim curDestY As Integer = destY
        Dim desIntDestHeight As Integer
        Dim intSrcWidth_Partial As Integer
        Dim desIntSrcX1 As Integer
        Dim desIntSrcY1 As Integer = srcY1
        Dim intSrcHeight_Partial As Integer
        Do
            'Find the height of this row of tiles (full or partial)
            If desIntSrcY1 + 1000 > srcY2 Then intSrcHeight_Partial = srcY2 - desIntSrcY1 + 1 Else intSrcHeight_Partial = 1000
            'Find the destination height (adjust for full or partial vertical paste)
            desIntDestHeight = CInt(Fix(intSrcHeight_Partial * sngStretchY))
            'Set the horizontal destination position
            curDestX = destX
            desIntSrcX1 = srcX1
            'Cycle through the horizontal columns across each row
            Do
                'Find the width of this tile (full or partial)
                If desIntSrcX1 + 1000 > srcX2 Then intSrcWidth_Partial = srcX2 - desIntSrcX1 + 1 Else intSrcWidth_Partial = 1000
                'Find the destination width (adjust for full or partial horizontal paste)
                desIntDestWidth = CInt(Fix(intSrcWidth_Partial * sngStretchX))
                'Do the paste
                lngStretchResult2 = StretchBlt(destDC, curDestX, curDestY, desIntDestWidth, desIntDestHeight, srcDC, desIntSrcX1, desIntSrcY1, intSrcWidth_Partial, intSrcHeight_Partial, rasterOperator)
                desIntSrcX1 = desIntSrcX1 + intSrcWidth_Partial
                curDestX = curDestX + desIntDestWidth
            Loop Until desIntSrcX1 > srcX2
            desIntSrcY1 = desIntSrcY1 + intSrcHeight_Partial
            curDestY = curDestY + desIntDestHeight
        Loop Until desIntSrcY1 > srcY2

        Return (lngStretchResult2 <> 0)

    End Function

    Private Function Convert_Deg2Rad(ByVal numDegrees As Double) As Double
        ' 180 degrees give π, and 90 degrees give about 1.5708.
        Return numDegrees * Math.PI / 180
    End Function

    ''' <summary>
    ''' All five values come back through ByRef. Width, height and bit depth come from the screen
    ''' DC, and the DPI may be replaced by the desktop window's.
    ''' </summary>
    Public Sub Display_GetInfo(ByRef dispW As Integer, ByRef dispH As Integer,
                                ByRef dpiX As Integer, ByRef dpiY As Integer, ByRef dispBitDepth As Integer)
        Dim HDC As IntPtr
        Dim TDC As IntPtr 'handle To target DC
        Dim T_Info() As Byte = New Byte(0) {}
        Dim colorRes As Integer

        'OK, let's GET the display's device context.  If you have a dualhead display,
        'then the primary monitor is used (display 1)
        HDC = GetDC(IntPtr.Zero)
        Call UDT_InitDEVMODE(T_Info)

        'Define the API constants used to GET information from the dc
        Const cVERTRES As Integer = 10      'Height In Pixels
        Const cHORZRES As Integer = 8       'Width In Pixels
        Const cBITSPIXEL As Integer = 12    'Bit depth available on the device

        ' These are the logical DPI values GDI reports for the screen DC; a nonzero
        ' GetDpiForWindow result below replaces them.
        dpiY = GetDeviceCaps(HDC, LOGPIXELSY)
        dpiX = GetDeviceCaps(HDC, LOGPIXELSX)
        dispW = GetDeviceCaps(HDC, cHORZRES)    'Width In Pixels
        dispH = GetDeviceCaps(HDC, cVERTRES)    'Height In Pixels
        dispBitDepth = GetDeviceCaps(HDC, cBITSPIXEL)
        colorRes = GetDeviceCaps(HDC, COLORRES)

        Dim hwndDesktop As IntPtr

        'cleanup
        ReleaseDC(TDC, HDC)
        '-------------------------------------
        If System.Environment.OSVersion.Version.Major > 6.3 Then
            ' GetDpiForWindow is absent from older Windows, so a failing call is swallowed and the
            ' GetDeviceCaps values stand.
            Try
                hwndDesktop = GetDesktopWindow()
                'GetDpiForWindow function
                Dim windowDPI As Integer = GetDpiForWindow(hwndDesktop)
                ' Zero means no DPI came back; the values from GetDeviceCaps are then kept.
                If windowDPI <> 0 Then
                    dpiX = windowDPI
                    dpiY = windowDPI
                    Exit Sub
                End If
            Catch ex As Exception

            End Try

        End If

        'IF you get DPIX=DPIY=ZERO, then set them to default "window" resolutions
        If dpiX = 0 Then
            ' Only dpiX is tested; when it is zero, both axes fall back to 96, the usual Windows
            ' default.
            dpiX = 96
            dpiY = 96
        End If
    End Sub

    Public Sub Graphics_Clear(ByVal imgDC As Graphics, ByVal imgFillColor As Color)
        'Fills a imgDC the GDI+ version of a device with a background color.

        Dim myBrush As New SolidBrush(imgFillColor)
        ' The fill starts at 0,0 and covers the visible clip size in the Graphics' current units;
        ' anything outside the clip stays as it was.
        imgDC.FillRectangle(myBrush, 0, 0, imgDC.VisibleClipBounds.Width, imgDC.VisibleClipBounds.Height)
        ' The Graphics stays with the caller; only the brush made here is disposed.
        myBrush.Dispose()

    End Sub

    Public Function Image_InvertColors(ByVal Image As Image) As Image
        'Invert image colors, retaining the pixel format.
        Dim attributes As New ImageAttributes()
        Dim matrix As ColorMatrix = Color_GetMatrix_InvertColors()
        attributes.SetColorMatrix(matrix)

        ' The result is a new bitmap with the same size, pixel format and resolution. The input is
        ' untouched, and the caller owns the result. Graphics.FromImage throws for indexed
        ' formats.
        Dim bmp As New Bitmap(Image.Width, Image.Height, Image.PixelFormat)
        bmp.SetResolution(Image.HorizontalResolution, Image.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(bmp)
        ' The explicit target rectangle in pixels fixes the output size, so the input's DPI does
        ' not scale the draw.
        g.DrawImage(Image, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, attributes)
        g.Dispose()

        attributes.Dispose()

        Return bmp
    End Function

    ''' <summary>The pixels of srcImage as 24-bit bytes (blue, green, red) and the bytes a row takes.</summary>
    Private Function Image_Get24bitBytes(ByVal srcImage As Image, ByRef retStrideABS As Integer) As Byte()
        Dim srcBmp As New Bitmap(srcImage)
        Dim imgBytes(0) As Byte
        Image_GetBytes(srcBmp, imgBytes, Imaging.PixelFormat.Format24bppRgb, retStrideABS)
        srcBmp.Dispose()
        retStrideABS = Math.Abs(retStrideABS)
        Return imgBytes
    End Function

    ''' <summary>
    ''' Returns a new 24-bit image of the same size and resolution holding only black and white: a
    ''' pixel whose luminance is below bwCutoff becomes black, any other white.
    ''' </summary>
    Public Sub Image_24bit_ToBlackAndWhite24bit(ByVal srcImage As Image, ByRef retImage As Image, Optional ByVal bwCutoff As Integer = 128)
        Dim imgStrideABS As Integer
        Dim imgBytes() As Byte = Image_Get24bitBytes(srcImage, imgStrideABS)
        Dim yValue As Double
        Dim p As Integer
        For y As Integer = 0 To srcImage.Height - 1
            p = y * imgStrideABS
            For x As Integer = 0 To srcImage.Width - 1
                ' bytes are blue, green, red
                Color_RGB_2_YCbCr(imgBytes(p + 2), imgBytes(p + 1), imgBytes(p), yValue)
                Dim bwByte As Byte = If(yValue < bwCutoff, CByte(0), CByte(255))
                imgBytes(p) = bwByte : imgBytes(p + 1) = bwByte : imgBytes(p + 2) = bwByte
                p += 3
            Next
        Next
        Dim retBmp As New Bitmap(srcImage.Width, srcImage.Height, Imaging.PixelFormat.Format24bppRgb)
        retBmp.SetResolution(srcImage.HorizontalResolution, srcImage.VerticalResolution)
        Image_PutBytes(retBmp, imgBytes)
        retImage = retBmp
    End Sub

    ''' <summary>
    ''' Returns a new 1-bit image (index 0 black, 1 white) of the same size and resolution. Grey
    ''' levels become a halftone: each pixel's luminance is compared with a 4x4 ordered-dither
    ''' threshold (8 to 248), so black and white stay as they are and mid grey turns every other
    ''' pixel black.
    ''' </summary>
    Public Sub Image_24bit_ToBlackAndWhite1bit(ByVal srcImage As Image, ByRef retImage As Image)
        Dim ditherMatrix() As Integer = {0, 8, 2, 10, 12, 4, 14, 6, 3, 11, 1, 9, 15, 7, 13, 5}
        Dim imgStrideABS As Integer
        Dim imgBytes() As Byte = Image_Get24bitBytes(srcImage, imgStrideABS)

        Dim retBmp As New Bitmap(srcImage.Width, srcImage.Height, Imaging.PixelFormat.Format1bppIndexed)
        retBmp.SetResolution(srcImage.HorizontalResolution, srcImage.VerticalResolution)
        Dim bwStrideABS As Integer = Image_GetBytesPerScanLine(srcImage.Width, 1, 4)
        Dim bwBytes(bwStrideABS * srcImage.Height - 1) As Byte
        Dim yValue As Double
        Dim p As Integer
        For y As Integer = 0 To srcImage.Height - 1
            p = y * imgStrideABS
            For x As Integer = 0 To srcImage.Width - 1
                Color_RGB_2_YCbCr(imgBytes(p + 2), imgBytes(p + 1), imgBytes(p), yValue)
                If yValue >= ditherMatrix((y Mod 4) * 4 + (x Mod 4)) * 16 + 8 Then
                    bwBytes(y * bwStrideABS + x \ 8) = bwBytes(y * bwStrideABS + x \ 8) Or CByte(128 >> (x Mod 8))
                End If
                p += 3
            Next
        Next
        Image_PutBytes(retBmp, bwBytes)
        retImage = retBmp
    End Sub

    Public Sub Image_Clear(ByVal imgDC As Image, ByVal imgFillColor As Color)
        'Fills an image of the GDI+ version of a device with a background color.

        'First, define a graphics object
        Dim g As Graphics = Graphics.FromImage(imgDC)
        Dim myBrush As New SolidBrush(imgFillColor)
        ' Covers the whole image, since a Graphics made from an image measures in pixels by
        ' default.
        g.FillRectangle(myBrush, 0, 0, imgDC.Width, imgDC.Height)
        myBrush.Dispose()
        g.Dispose()

    End Sub

    ''' <summary>
    ''' On the GDI brush path imgFillColor is a COLORREF as CreateSolidBrush takes it, with red in
    ''' the low byte: pure red is &amp;HFF. Returns False only for a zero DC handle.
    ''' </summary>
    Public Function hDC_Clear(ByVal imgDC As IntPtr, ByVal imgFillColor As Integer) As Boolean
        Dim lngW As Integer
        Dim lngH As Integer

        If imgDC = IntPtr.Zero Then
            Return False
        End If

        Dim lngBitsPerPixel As Integer = 0
        Dim memBitmapIn As IntPtr = hDC_GetHBitMap(imgDC)
        Dim lngPhysBytesPerLine As Integer = 0
        Dim lngPlanes As Integer = 0
        'get the image info
        Call hDIB_GetInfo(memBitmapIn, lngW, lngH, lngPhysBytesPerLine, lngPlanes, lngBitsPerPixel)

        ' 32 and 24 bits use the dedicated fills with the size from hDIB_GetInfo. Any other depth
        ' reads the size again from the DC and fills through a GDI brush.
        If lngBitsPerPixel = 32 Then
            'if there are 32 bits per pixel (4 bytes * 8 = 32), then fill one 4-byte chunk at a time (1 pixel each)
            Call hDC_Clear32(imgDC, imgFillColor, lngW, lngH)
            Return True
        ElseIf lngBitsPerPixel = 24 Then
            'if there are 24 bits per pixel (3 bytes * 8 = 24), then fill one 3-byte chunk at a time (1 pixel each)
            Call hDC_Clear24(imgDC, imgFillColor, lngW, lngH)
            Return True
        Else
            'OUTPUT image is NOT 32 or 24 bpp; so fill via GDI instead
            Call hDC_GetDimensions(imgDC, lngW, lngH)
            'define the rectangle (in this case the entire area)
            Dim Rect() As Byte = New Byte(0) {}
            Call UDT_InitRECT(Rect)
            Call UDT_SetRECT(Rect, 0, 0, lngW, lngH)
            'create the fill brush
            Dim lhBrush As IntPtr
            lhBrush = CreateSolidBrush(imgFillColor)
            Call FillRect_NoUDT(imgDC, Rect, lhBrush)
            'delete the brush
            Call DeleteObject(lhBrush)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns a new memory DC, owned by the caller, with a bitmap of imgW by imgH selected into
    ''' it. Any imgBPP other than 16, 24 or 32 becomes 24.
    ''' </summary>
    Public Function hDC_Create(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByVal imgBackColor As Integer, Optional ByVal doClearTheImage As Boolean = True) As System.IntPtr
        'Check for an invalid bits per pixel (BPP) value
        If (imgBPP <> 16) And (imgBPP <> 24) And (imgBPP <> 32) Then imgBPP = 24
        'Make sure our image has an actual size
        If imgW = 0 Then
            ' A zero width or height becomes 1 so the bitmap has at least one pixel; negative
            ' values are passed on unchanged.
            imgW = 1
        End If
        If imgH = 0 Then
            imgH = 1
        End If

        'Define what will be hdc
        Dim lngNewDC As IntPtr
        Dim lngNewBmp As IntPtr
        Dim OldBMP As IntPtr
        'create the DC:
        'CreateCompatibleDC;  If this handle is NULL, the function creates a memory
        'device context compatible with the application's current screen.
        lngNewDC = CreateCompatibleDC(IntPtr.Zero)
        'Now, create a bitmap big enough to draw into
        Dim bits_addr2 As IntPtr = IntPtr.Zero
        lngNewBmp = hDIB_CreateForDC(imgW, imgH, imgBPP, bits_addr2, lngNewDC)

        'Select the PIC into the device context
        OldBMP = SelectObject(lngNewDC, lngNewBmp)

        'Ensure we stretch in the best way possible
        Call hDC_SetStretchToGray(lngNewDC, True)
        ' hDC_Clear works through the DC, so it runs after the new bitmap is selected into it.
        ' With doClearTheImage False the contents are whatever the new bitmap holds.
        If doClearTheImage = True Then
            'Initialize this memory DC and erase any existing data that happens to be in there (so we start from a fresh slate).
            Call hDC_Clear(lngNewDC, imgBackColor)
        End If
        'Dispose of the old bitmap
        Call hDIB_Destroy(OldBMP)

        Return lngNewDC

    End Function

End Module
