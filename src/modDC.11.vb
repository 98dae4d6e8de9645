' Compares two equal-sized images pixel by pixel and builds a picture of where they differ. It
' also reads raw pixel rows from bitmaps and device contexts, masks a device-context image into a
' 32-bit image, and fills a device context with one color. The public compare entry points accept
' either Image objects or HDCs and return False early when an image is missing or the two sizes
' differ. They read each image into an array with Image_GetBytes, Image_GetBytes_AsINTs or
' hDC_GetImageBytes, then walk the rows using the stride those readers report. Difference images
' start as a white 24-bit bitmap: highlight shapes are painted through its HDC, and a 32-bit ARGB
' overlay filled from a byte array is drawn on top only after that HDC is released. No state is
' shared between calls; each call creates and disposes its own bitmaps, brushes and pens.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Module modDC

    ''' <summary>
    ''' Compares two pixel arrays read as one Integer per pixel and returns True only when every
    ''' pixel outside the ignore rectangles matches. imgStrideABS arrives as a byte count and is
    ''' turned into an Integer count first. Differing pixels get a highlight on the white canvas and
    ''' a colored overlay pixel; matching pixels become transparent or gray. retComparedImage is
    ''' assigned only when the image is kept, so callers clear it beforehand.
    ''' </summary>
    Public Function ImageINTs_Compare_GetComparedImage(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgStrideABS As Integer, ByRef img1Bytes As Integer(), ByRef img2Bytes As Integer(),
        ByVal imgPixelFormat As Imaging.PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer,
        ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, Optional ByVal returnNothingIfMatch100pct As Boolean = True) _
        As Boolean
        ' 20200818 gets a white background differences image only. Draws red or colored dots on a white background to show bytes differ, highlights differences
        imgStrideABS \= 4
        ' Row start offsets into img1Bytes and img2Bytes, counted in Integers; one stride, already
        ' divided by four, serves both arrays.
        Dim idBytes1 As Integer = 0
        Dim idBytes2 As Integer = 0
        Dim tempNewPxlLocInArray1 As Integer = 0
        Dim tempNewPxlLocInArray2 As Integer = 0
        Dim pxlStride As Integer = 1

        Dim x As Integer
        Dim y As Integer

        Dim tempIsComparedIdentical As Boolean = True ' assumption of perfect match between images is better proven false
        Dim tempReturnBool As Boolean

        Dim tempCounterX As Integer

        Dim tempImg1PxlColor As Integer
        Dim tempImg2PxlColor As Integer

        Dim tempTotalPxls As Integer
        Dim tempMatchedPxls As Integer

        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20 ' set default radius of highlight arc circle, 0 is interpreted as 1-pixel circle

        Dim tempWidth As Integer = imgWidth
        Dim tempHeight As Integer = imgHeight

        ' The result canvas is 24-bit and carries no alpha, so the overlay's transparency only
        ' matters while it is being drawn onto this white surface.
        Dim bmpWhiteBkgdCompare As New Bitmap(tempWidth, tempHeight, Imaging.PixelFormat.Format24bppRgb)
        Dim gfxWhiteBkgdCompare As Graphics = System.Drawing.Graphics.FromImage(bmpWhiteBkgdCompare)
        gfxWhiteBkgdCompare.Clear(System.Drawing.Color.FromArgb(255, 255, 255, 255))

        ' While this HDC is held, GDI+ calls on gfxWhiteBkgdCompare are not allowed, which is why
        ' ReleaseHdc comes before the final DrawImage. The brush and pen get the highlight color
        ' as a GDI RGB value and are destroyed after the loop.
        Dim dcCompare1 As IntPtr = gfxWhiteBkgdCompare.GetHdc()
        Dim hBr As IntPtr = hBrush_CreateSolidBrush(RGB(highlightColor.R, highlightColor.G, highlightColor.B))
        Dim hPN As IntPtr = hPen_Create(1, RGB(highlightColor.R, highlightColor.G, highlightColor.B), PS_SOLID)
        Dim tempRECT(0) As Byte
        UDT_InitRECT(tempRECT)
        Dim tempHiliteRadius As Integer = highlightRadiusPixels

        Const bytesPerPixel As Integer = 4
        ' The overlay is 32-bit ARGB, and tempBytes below is its pixel buffer in B,G,R,A byte
        ' order, four bytes per pixel. The buffer is written back with Image_PutBytes only if the
        ' image is kept.
        Dim bmpForDrawingHighlights As New Bitmap(imgWidth, imgHeight, Imaging.PixelFormat.Format32bppArgb)
        bmpForDrawingHighlights.MakeTransparent()
        Dim gfxForDrawingHighlights As Graphics = System.Drawing.Graphics.FromImage(bmpForDrawingHighlights)
        Dim tempBytes(0) As Byte
        Dim tempDstBytesPerScanLine As Integer = Image_GetBytesPerScanLine(imgWidth, bytesPerPixel * 8, 4)
        ' ReDim gives scanline times height plus one zero bytes. Every pixel the loop does not
        ' write, such as a differing pixel inside an ignore rectangle, therefore keeps alpha 0 and
        ' stays fully transparent.
        ReDim tempBytes((tempDstBytesPerScanLine * imgHeight))
        Dim tempBytesPerScanLineABS As Integer = Math.Abs(tempDstBytesPerScanLine)
        Dim idBytesDst As Integer = 0
        Dim idBytesDstStep1 As Integer = 0
        Dim dcGfx As IntPtr = gfxForDrawingHighlights.GetHdc()
        Dim tempBytesDrawOnWhite(3) As Byte
        Dim tempImg2TempByteX As Integer = 0
        Dim tempImg2TempByteY As Integer = 0

        Dim canDoNextHighlight As Boolean = False
        ' Alpha for overlay pixels that show a difference or a non-white match is 140 of 255, so
        ' the white background and the highlights partly show through.
        Dim tempColorA As Byte = 140
        Dim tempNearestRectDrawPoint As Point = New Point(-100, -100)
        Dim onlyHiliteBorderRectPixels As Boolean = False

        Dim tempImg2GrayVal As Byte = 127

        ' Each array grows by five zero elements past its old end. Because both parameters are
        ' ByRef, the caller's arrays are replaced by the longer ones.
        ReDim Preserve img1Bytes(img1Bytes.Length + 4)
        ReDim Preserve img2Bytes(img2Bytes.Length + 4)

        Dim tempImg2TempByteArray(3) As Byte

        ' Rows are walked in array order. Image_GetBytes_AsINTs returns them top-down, so y is the
        ' image row used by the ignore rectangles and the highlight coordinates.
        For y = 0 To imgHeight - 1 ' Down -> UP
            tempNewPxlLocInArray1 = idBytes1
            tempNewPxlLocInArray2 = idBytes2

            idBytesDstStep1 = idBytesDst

            For x = 0 To imgWidth - 1
                ' One Integer holds one pixel's bytes, so two pixels are equal only when all four
                ' bytes, alpha included, are equal.
                tempImg1PxlColor = img1Bytes(tempNewPxlLocInArray1)
                tempImg2PxlColor = img2Bytes(tempNewPxlLocInArray2)

                ' initial assumption that image1 pixels matches image2 pixels
                If Not tempImg1PxlColor = tempImg2PxlColor Then
                    ' img 1 and 2 DO NOT MATCH pixel colors <<<<<<<<<<<<

                    onlyHiliteBorderRectPixels = False

                    ' Only the first rectCount entries of rectsIgnoreAreas are tested. A rectCount
                    ' of 0 tests none, and a rectCount larger than the array raises an index
                    ' error. A differing pixel inside any rectangle is neither highlighted nor
                    ' counted.
                    Dim tempTotalRects As Integer = rectCount - 1
                    Dim rectIndex As Integer = 0
                    While rectIndex <= tempTotalRects
                        If rectsIgnoreAreas(rectIndex).Contains(x, y) Then
                            onlyHiliteBorderRectPixels = True
                            Exit While
                        End If
                        rectIndex += 1
                    End While

                    If Not onlyHiliteBorderRectPixels Then
                        ' The highlight is painted through the GDI HDC of the white canvas,
                        ' centred on the pixel with the given radius, so differences close
                        ' together merge into one marked area.
                        hDC_DrawCircle_WithBrushAndPen(dcCompare1, hBr, hPN, x, y, tempHiliteRadius)

                        tempIsComparedIdentical = False
                        tempCounterX += 1

                        ' if white pixels are distinguishable from gray pixels for extra info
                        If (tempImg1PxlColor = &HFFFFFF OrElse tempImg2PxlColor = 0) Then

                            ' Overlay bytes are in B,G,R,A order. This branch writes blue at alpha
                            ' 140 when image 1 is &HFFFFFF or image 2 is 0; the next branch writes
                            ' red for the reverse case.
                            tempBytes(idBytesDstStep1 + 3) = tempColorA
                            tempBytes(idBytesDstStep1 + 0) = 255
                            tempBytes(idBytesDstStep1 + 1) = 0
                            tempBytes(idBytesDstStep1 + 2) = 0

                        ElseIf (tempImg2PxlColor = &HFFFFFF OrElse tempImg1PxlColor = 0) Then

                            tempBytes(idBytesDstStep1 + 3) = tempColorA
                            tempBytes(idBytesDstStep1 + 0) = 0
                            tempBytes(idBytesDstStep1 + 1) = 0
                            tempBytes(idBytesDstStep1 + 2) = 255

                        Else
                            ' not white or black, write the original color as little bit transparent
                            tempImg2TempByteArray = BitConverter.GetBytes(img2Bytes(tempNewPxlLocInArray2))
                            ' GetBytes gives the Integer's bytes low first, which on little-endian
                            ' hardware is the pixel's B, G, R, A order. Bytes 0 to 2 therefore
                            ' copy image 2's color as it is.
                            tempBytes(idBytesDstStep1 + 3) = tempColorA
                            tempBytes(idBytesDstStep1 + 0) = tempImg2TempByteArray(0)
                            tempBytes(idBytesDstStep1 + 1) = tempImg2TempByteArray(1)
                            tempBytes(idBytesDstStep1 + 2) = tempImg2TempByteArray(2)

                        End If

                    End If

                    ' CONTINUES if images pixels DO NOT MATCH <<<<<<<<<<<<
                Else
                    ' img 1 and 2 DO MATCH pixel colors <<<<<<<<<<<<

                    If tempImg1PxlColor = &HFFFFFF Then

                        ' draw white when at the alpha channel byte that requires 0 transparancy
                        tempBytes(idBytesDstStep1 + 3) = 0

                    Else

                        ' not white, write the original color as gray
                        tempImg2TempByteArray = BitConverter.GetBytes(img2Bytes(tempNewPxlLocInArray2))
                        tempImg2GrayVal = tempImg2TempByteArray(1) ' use 2nd to show variations in gray

                        ' Example: a matching pixel with bytes B=30, G=90, R=200 is shown as gray
                        ' 90,90,90 at alpha 140.
                        tempBytes(idBytesDstStep1 + 3) = tempColorA
                        tempBytes(idBytesDstStep1 + 0) = tempImg2GrayVal
                        tempBytes(idBytesDstStep1 + 1) = tempImg2GrayVal
                        tempBytes(idBytesDstStep1 + 2) = tempImg2GrayVal

                    End If

                End If

                ' Source offsets advance one Integer per pixel and the overlay offset four bytes.
                ' Row padding is skipped because each row restarts from the row starts advanced
                ' below.
                tempNewPxlLocInArray1 += pxlStride
                tempNewPxlLocInArray2 += pxlStride
                idBytesDstStep1 += bytesPerPixel
            Next

            ' Sources step by the stride in Integers and the overlay by its own scanline length,
            ' so a difference in padding between the two layouts does not shift pixels.
            idBytes1 += imgStrideABS
            idBytes2 += imgStrideABS
            idBytesDst += tempBytesPerScanLineABS
        Next

        ' The brush and pen are destroyed and both HDCs released before any GDI+ drawing below,
        ' because GDI+ rejects calls on a Graphics whose HDC is still held.
        hBrush_Destroy(hBr)
        hPen_Destroy(hPN)

        gfxWhiteBkgdCompare.ReleaseHdc(dcCompare1)
        gfxForDrawingHighlights.ReleaseHdc(dcGfx)

        gfxForDrawingHighlights.Dispose()

        ' Worked example: 100 by 50 pixels with 25 counted differences gives 4975 / 5000 * 100 =
        ' 99.5. The / operator yields a Double, so there is no integer truncation.
        tempTotalPxls = (imgWidth * imgHeight)
        tempMatchedPxls = (tempTotalPxls - tempCounterX)
        retMatchedPct = ((tempMatchedPxls / tempTotalPxls) * 100)
        ' The image is kept when the caller asked for it regardless, or when any difference was
        ' counted. Otherwise the white canvas is disposed and retComparedImage is left as it was.
        If (returnNothingIfMatch100pct = False) Or retMatchedPct < 100 Then
            ' copy the bytes to the bm img, then draw the high alpha bytes onto the DC
            Image_PutBytes(bmpForDrawingHighlights, tempBytes)
            gfxWhiteBkgdCompare.DrawImage(bmpForDrawingHighlights, 0, 0, tempWidth, tempHeight)
            gfxWhiteBkgdCompare.Dispose()
            retComparedImage = bmpWhiteBkgdCompare
        Else
            gfxWhiteBkgdCompare.Dispose()
            bmpWhiteBkgdCompare.Dispose()
        End If

        bmpForDrawingHighlights.Dispose()

        ' True exactly when no counted pixel differed; differences inside ignore rectangles do not
        ' lower the result.
        tempReturnBool = (retMatchedPct = 100)
        Return tempReturnBool
    End Function

    ''' <summary>
    ''' Entry point for Image objects that compares whole pixels as Integers. Both images must be
    ''' present and of equal width and height, or it returns False without touching retMatchedPct or
    ''' retComparedImage. An Image that is not a Bitmap makes DirectCast throw.
    ''' </summary>
    Public Function Image_Compare_GetComparedImage_INT32(ByVal img1DC As Image, ByVal img2DC As Image,
        ByVal imgPixelFormat As Imaging.PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer,
        ByRef retComparedImage As Image, ByRef retMatchedPct As Double,
        ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, Optional ByVal returnNothingIfMatch100pct As Boolean = True) _
        As Boolean
        ' 20200928 converts image to INTs, not hdc, and calls the INTs compare fn directly
        Dim img1SamePxlFrmtWidth, img1SamePxlFrmtHeight As Integer
        Dim img2SamePxlFrmtWidth, img2SamePxlFrmtHeight As Integer

        If IsNothing(img1DC) OrElse IsNothing(img2DC) Then
            Return False
        Else
            img1SamePxlFrmtWidth = img1DC.Width
            img1SamePxlFrmtHeight = img1DC.Height
            img2SamePxlFrmtWidth = img2DC.Width
            img2SamePxlFrmtHeight = img2DC.Height
            If img1SamePxlFrmtWidth <> img2SamePxlFrmtWidth OrElse Not img1SamePxlFrmtHeight = img2SamePxlFrmtHeight Then
                Return False
            Else
                ' 20200221 selected images have same width and height, proceed with comparison

                If Not IsNothing(retComparedImage) Then

                End If
                ' retComparedImage is cleared here so that, when the Integer comparison keeps no
                ' image for a full match, the caller sees Nothing.
                retComparedImage = Nothing

                Dim pxlStride1 As Integer
                Dim pxlBytes1() As Integer = {0}
                ' Both images are read in the same imgPixelFormat; a Format32bppRgb request is
                ' read as 24-bit by Image_GetBytes_AsINTs.
                Image_GetBytes_AsINTs(DirectCast(img1DC, Bitmap), pxlBytes1, imgPixelFormat, pxlStride1)
                Dim pxlStrideABS_1 As Integer = Math.Abs(pxlStride1)

                Dim pxlStride2 As Integer
                Dim pxlBytes2() As Integer = {0}
                Image_GetBytes_AsINTs(DirectCast(img2DC, Bitmap), pxlBytes2, imgPixelFormat, pxlStride2)
                Dim pxlStrideABS_2 As Integer = Math.Abs(pxlStride2)
                ' Only the first image's stride is passed, so one row step serves both arrays.
                Dim tempReturnBool As Boolean = ImageINTs_Compare_GetComparedImage(img1SamePxlFrmtWidth, img1SamePxlFrmtHeight, pxlStrideABS_1, pxlBytes1, pxlBytes2, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct)

                Return tempReturnBool

            End If

        End If

    End Function

    ''' <summary>
    ''' Entry point for Image objects that reads raw bytes instead of Integers. It hands them to
    ''' ImageBytes_Compare_GetComparedImage together with the pixel and color tolerances and the
    ''' white, gray and percentage-only switches. The same Nothing and size checks as the Integer
    ''' version return False early.
    ''' </summary>
    Public Function Image_Compare_GetComparedImage(ByVal img1DC As Image, ByVal img2DC As Image,
        ByVal imgPixelFormat As Imaging.PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer,
        ByRef retComparedImage As Image, ByRef retMatchedPct As Double,
        ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal returnNothingIfMatch100pct As Boolean,
        ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double,
        Optional ByVal compareWhitePixels As Boolean = True, Optional ByVal compareGrayPixels As Boolean = True, Optional ByVal getPctOnly As Boolean = False) As Boolean
        ' 20200818 expanding on features so rather than exact match finding of colors and locations, some tolerance is allowed in finding a duplicate image
        Dim img1SamePxlFrmtWidth, img1SamePxlFrmtHeight As Integer
        Dim img2SamePxlFrmtWidth, img2SamePxlFrmtHeight As Integer

        If IsNothing(img1DC) OrElse IsNothing(img2DC) Then
            Return False
        Else
            img1SamePxlFrmtWidth = img1DC.Width
            img1SamePxlFrmtHeight = img1DC.Height
            img2SamePxlFrmtWidth = img2DC.Width
            img2SamePxlFrmtHeight = img2DC.Height
            If img1SamePxlFrmtWidth <> img2SamePxlFrmtWidth OrElse Not img1SamePxlFrmtHeight = img2SamePxlFrmtHeight Then
                Return False
            Else
                ' 20200221 selected images have same width and height, proceed with comparison

                If Not IsNothing(retComparedImage) Then

                End If
                retComparedImage = Nothing

                Dim pxlStride1 As Integer
                Dim pxlBytes1() As Byte = {0}
                Image_GetBytes(DirectCast(img1DC, Bitmap), pxlBytes1, imgPixelFormat, pxlStride1)
                Dim pxlStrideABS_1 As Integer = Math.Abs(pxlStride1)

                Dim pxlStride2 As Integer
                Dim pxlBytes2() As Byte = {0}
                Image_GetBytes(DirectCast(img2DC, Bitmap), pxlBytes2, imgPixelFormat, pxlStride2)
                Dim pxlStrideABS_2 As Integer = Math.Abs(pxlStride2)

                ' As in the Integer version, only image 1's stride is forwarded.
                Dim tempReturnBool As Boolean = ImageBytes_Compare_GetComparedImage(img1SamePxlFrmtWidth, img1SamePxlFrmtHeight, pxlStrideABS_1, pxlBytes1, pxlBytes2,
                                                                                imgPixelFormat, highlightColor, highlightRadiusPixels,
                                                                                retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct,
                                                                               tolerance_XYpixels, tolerance_ColorPct, compareWhitePixels, compareGrayPixels,
                                                                               getPctOnly)

                Return tempReturnBool

            End If

        End If

    End Function

    ''' <summary>
    ''' Device-context counterpart of Image_Compare_GetComparedImage. Sizes come from
    ''' hDC_GetDimensions and bytes from hDC_GetImageBytes, and the comparison runs with white and
    ''' gray pixels compared and a full image requested. A zero handle or unequal sizes return
    ''' False.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_Harder(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr,
        ByVal imgPixelFormat As Imaging.PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer,
        ByRef retComparedImage As Image, ByRef retMatchedPct As Double,
        ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal returnNothingIfMatch100pct As Boolean,
        ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double) _
        As Boolean
        ' 20200825 same fn calls the bytes compare fn which incorporates the tolerance parameters
        Dim img1SamePxlFrmtWidth, img1SamePxlFrmtHeight As Integer
        Dim img2SamePxlFrmtWidth, img2SamePxlFrmtHeight As Integer

        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then
            Return False
        Else
            hDC_GetDimensions(img1DC, img1SamePxlFrmtWidth, img1SamePxlFrmtHeight)
            hDC_GetDimensions(img2DC, img2SamePxlFrmtWidth, img2SamePxlFrmtHeight)
            If img1SamePxlFrmtWidth <> img2SamePxlFrmtWidth OrElse Not img1SamePxlFrmtHeight = img2SamePxlFrmtHeight Then
                Return False
            Else
                ' 20200221 selected images have same width and height, proceed with comparison

                If Not IsNothing(retComparedImage) Then

                End If
                retComparedImage = Nothing

                Dim pxlStride1 As Integer
                Dim pxlBytes1() As Byte = {0}
                ' imgPixelFormat is a PixelFormat value, so this call goes to the PixelFormat
                ' overload of hDC_GetImageBytes.
                hDC_GetImageBytes(img1DC, pxlBytes1, imgPixelFormat, pxlStride1)
                Dim pxlStrideABS_1 As Integer = Math.Abs(pxlStride1)

                Dim pxlStride2 As Integer
                Dim pxlBytes2() As Byte = {0}
                hDC_GetImageBytes(img2DC, pxlBytes2, imgPixelFormat, pxlStride2)
                Dim pxlStrideABS_2 As Integer = Math.Abs(pxlStride2)

                Dim tempReturnBool As Boolean = ImageBytes_Compare_GetComparedImage(img1SamePxlFrmtWidth, img1SamePxlFrmtHeight, pxlStrideABS_1, pxlBytes1, pxlBytes2,
                                                                                imgPixelFormat, highlightColor, highlightRadiusPixels,
                                                                                retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct,
                                                                                tolerance_XYpixels, tolerance_ColorPct, True, True, False)

                Return tempReturnBool

            End If

        End If

    End Function

    ''' <summary>
    ''' Device-context comparison done inline. Three bytes per pixel are compared, each difference
    ''' is highlighted on a white canvas and colored in a 32-bit overlay, and the canvas is returned
    ''' even for a full match. Ignore rectangles suppress both the highlight and the count.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_4(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr,
        ByVal imgPixelFormat As Imaging.PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer,
        ByRef retComparedImage As Image, ByRef retMatchedPct As Double,
        ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer) _
        As Boolean ' 20200417 adapted to return the compare img only
        Dim img1SamePxlFrmtWidth, img1SamePxlFrmtHeight As Integer
        Dim img2SamePxlFrmtWidth, img2SamePxlFrmtHeight As Integer

        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then
            Return False
        Else
            hDC_GetDimensions(img1DC, img1SamePxlFrmtWidth, img1SamePxlFrmtHeight)
            hDC_GetDimensions(img2DC, img2SamePxlFrmtWidth, img2SamePxlFrmtHeight)
            If img1SamePxlFrmtWidth <> img2SamePxlFrmtWidth OrElse Not img1SamePxlFrmtHeight = img2SamePxlFrmtHeight Then
                Return False
            Else
                ' 20200221 selected images have same width and height, proceed with comparison

                If Not IsNothing(retComparedImage) Then

                End If
                retComparedImage = Nothing

                Dim pxlStride1 As Integer
                Dim pxlBytes1() As Byte = {0}
                hDC_GetImageBytes(img1DC, pxlBytes1, imgPixelFormat, pxlStride1)
                Dim pxlStrideABS_1 As Integer = Math.Abs(pxlStride1)

                Dim pxlStride2 As Integer
                Dim pxlBytes2() As Byte = {0}
                hDC_GetImageBytes(img2DC, pxlBytes2, imgPixelFormat, pxlStride2)
                Dim pxlStrideABS_2 As Integer = Math.Abs(pxlStride2)

                Dim idBytes1 As Integer = 0
                Dim tempNewPxlLocInArray1 As Integer = 0
                Dim idBytes2 As Integer = 0
                Dim tempNewPxlLocInArray2 As Integer = 0
                ' Pixels are read and stepped as three bytes each whatever imgPixelFormat is, so
                ' both arrays must hold 24-bit rows.
                Dim pxlByteLength As Integer = 3
                Dim bitsPerPixel As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
                Dim pxlStride As Integer = 0

                Dim x As Integer
                Dim y As Integer

                Dim tempIsComparedIdentical As Boolean = True ' assumption of perfect match between images is better proven false

                If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20 ' set default radius of highlight arc circle, 0 is interpreted as 1-pixel circle

                Dim tempWidth As Integer = img1SamePxlFrmtWidth
                Dim tempHeight As Integer = img1SamePxlFrmtHeight

                Dim bmpWhiteBkgdCompare As New Bitmap(tempWidth, tempHeight, Imaging.PixelFormat.Format24bppRgb)
                Dim gfxWhiteBkgdCompare As Graphics = System.Drawing.Graphics.FromImage(bmpWhiteBkgdCompare)
                gfxWhiteBkgdCompare.Clear(System.Drawing.Color.FromArgb(255, 255, 255, 255))

                Dim dcCompare1 As IntPtr = gfxWhiteBkgdCompare.GetHdc()
                Dim hBr As IntPtr = hBrush_CreateSolidBrush(RGB(highlightColor.R, highlightColor.G, highlightColor.B))
                Dim hPN As IntPtr = hPen_Create(1, RGB(highlightColor.R, highlightColor.G, highlightColor.B), PS_SOLID)
                Dim tempRECT(0) As Byte
                UDT_InitRECT(tempRECT)
                Dim tempHiliteRadius As Integer = highlightRadiusPixels

                Const bytesPerPixel As Integer = 4
                Dim bmpForDrawingHighlights As New Bitmap(img1SamePxlFrmtWidth, img1SamePxlFrmtHeight, Imaging.PixelFormat.Format32bppArgb)
                bmpForDrawingHighlights.MakeTransparent()
                Dim gfxForDrawingHighlights As Graphics = System.Drawing.Graphics.FromImage(bmpForDrawingHighlights)
                Dim tempBytes(0) As Byte
                Dim tempDstBytesPerScanLine As Integer
                ' The overlay buffer comes from the freshly made transparent bitmap itself, so its
                ' length and stride match what Image_PutBytes writes back.
                Image_GetBytes(bmpForDrawingHighlights, tempBytes, Imaging.PixelFormat.Format32bppArgb, tempDstBytesPerScanLine)
                Dim tempBytesPerScanLineABS As Integer = Math.Abs(tempDstBytesPerScanLine)
                Dim idBytesDst As Integer = 0
                Dim idBytesDstStep1 As Integer = 0
                Dim dcGfx As IntPtr = gfxForDrawingHighlights.GetHdc()
                Dim tempImg1PxlColor As UInt32
                Dim tempImg2PxlColor As UInt32
                ' In this four-byte scratch, the three-byte copies never write the last byte,
                ' which stays 0. A pixel with B=G=R=255 therefore reads as &HFFFFFF, and black
                ' reads as 0.
                Dim tempPxlBytes(3) As Byte
                Dim tempCounterX As Integer = 0
                Dim onlyHiliteBorderRectPixels As Boolean = False

                Dim tempTotalPxls As Integer
                Dim tempMatchedPxls As Integer

                For y = 0 To img1SamePxlFrmtHeight - 1 ' Down -> UP
                    tempNewPxlLocInArray1 = idBytes1
                    tempNewPxlLocInArray2 = idBytes2

                    idBytesDstStep1 = idBytesDst

                    For x = 0 To img1SamePxlFrmtWidth - 1
                        tempImg1PxlColor = 0
                        tempImg2PxlColor = 0
                        Array.Copy(pxlBytes1, tempNewPxlLocInArray1, tempPxlBytes, 0, pxlByteLength)
                        tempImg1PxlColor = BitConverter.ToUInt32(tempPxlBytes, 0)
                        Array.Copy(pxlBytes2, tempNewPxlLocInArray2, tempPxlBytes, 0, pxlByteLength)
                        tempImg2PxlColor = BitConverter.ToUInt32(tempPxlBytes, 0)

                        ' 20200809 implementing rect's ignore for drawing
                        onlyHiliteBorderRectPixels = False
                        ' Ignore rectangles are searched only for differing pixels; matching
                        ' pixels skip the search.
                        If Not tempImg1PxlColor = tempImg2PxlColor Then
                            Dim tempTotalRects As Integer = rectCount - 1
                            Dim rectIndex As Integer = 0
                            While rectIndex <= tempTotalRects
                                If rectsIgnoreAreas(rectIndex).Contains(x, y) Then
                                    onlyHiliteBorderRectPixels = True
                                    Exit While
                                End If
                                rectIndex += 1
                            End While
                        End If

                        If tempImg1PxlColor <> tempImg2PxlColor AndAlso Not onlyHiliteBorderRectPixels Then
                            ' img 1 and 2 DO NOT MATCH pixel colors <<<<<<<<<<<<
                            hDC_DrawRect_WithBrush(dcCompare1, x - tempHiliteRadius, y - tempHiliteRadius, x + (tempHiliteRadius * 2), y + (tempHiliteRadius * 2), hBr)
                            hDC_DrawCircle_WithBrushAndPen(dcCompare1, hBr, hPN, x, y, tempHiliteRadius)

                            tempIsComparedIdentical = False
                            tempCounterX += 1

                            ' Overlay bytes are B,G,R,A. Image 1 white or image 2 black gives
                            ' opaque green, the reverse gives opaque red, and any other difference
                            ' copies image 2's color at alpha 127. Or is used, so both comparisons
                            ' are always evaluated.
                            If (tempImg1PxlColor = &HFFFFFF Or tempImg2PxlColor = 0) Then

                                tempBytes(idBytesDstStep1 + 3) = 255
                                tempBytes(idBytesDstStep1 + 0) = 0
                                tempBytes(idBytesDstStep1 + 1) = 255
                                tempBytes(idBytesDstStep1 + 2) = 0

                            ElseIf (tempImg2PxlColor = &HFFFFFF Or tempImg1PxlColor = 0) Then

                                tempBytes(idBytesDstStep1 + 3) = 255
                                tempBytes(idBytesDstStep1 + 0) = 0
                                tempBytes(idBytesDstStep1 + 1) = 0
                                tempBytes(idBytesDstStep1 + 2) = 255

                            Else
                                ' not white or black, write the original color as little bit transparent
                                tempBytes(idBytesDstStep1 + 3) = 127
                                tempBytes((idBytesDstStep1) + 0) = pxlBytes2((tempNewPxlLocInArray2) + 0)
                                tempBytes((idBytesDstStep1) + 1) = pxlBytes2((tempNewPxlLocInArray2) + 1)
                                tempBytes((idBytesDstStep1) + 2) = pxlBytes2((tempNewPxlLocInArray2) + 2)

                            End If

                        Else
                            ' pixels match or lie in an ignored area, draw them as gray, white becomes fully transparent
                            tempBytes(idBytesDstStep1 + 3) = 255
                            ' Gray comes from image 2's green byte and is drawn opaque. When image
                            ' 1 is white, the alpha is reset to 0 so the white canvas shows
                            ' instead. Differing pixels inside ignore rectangles also land here,
                            ' so they appear gray rather than colored.
                            tempBytes((idBytesDstStep1) + 0) = pxlBytes2((tempNewPxlLocInArray2) + 1)
                            tempBytes((idBytesDstStep1) + 1) = pxlBytes2((tempNewPxlLocInArray2) + 1)
                            tempBytes((idBytesDstStep1) + 2) = pxlBytes2((tempNewPxlLocInArray2) + 1)
                            If tempImg1PxlColor = &HFFFFFF Then tempBytes(idBytesDstStep1 + 3) = 0

                        End If

                        ' Both sources step three bytes per pixel and the overlay four; each row
                        ' restarts from its stride-based start below.
                        tempNewPxlLocInArray1 += pxlByteLength
                        tempNewPxlLocInArray2 += pxlByteLength
                        idBytesDstStep1 += bytesPerPixel
                    Next

                    idBytes1 += pxlStrideABS_1
                    idBytes2 += pxlStrideABS_2
                    idBytesDst += tempBytesPerScanLineABS
                Next

                hBrush_Destroy(hBr)
                hPen_Destroy(hPN)

                ' Both HDCs are released before the GDI+ calls that follow, as on the Integer
                ' path.
                gfxWhiteBkgdCompare.ReleaseHdc(dcCompare1)

                gfxForDrawingHighlights.ReleaseHdc(dcGfx)
                gfxForDrawingHighlights.Dispose()
                ' The overlay bytes go into the bitmap only after its Graphics is released and
                ' disposed; the bitmap is then blended onto the white canvas.
                Image_PutBytes(bmpForDrawingHighlights, tempBytes)
                gfxWhiteBkgdCompare.DrawImage(bmpForDrawingHighlights, 0, 0, tempWidth, tempHeight)
                gfxWhiteBkgdCompare.Dispose()
                retComparedImage = bmpWhiteBkgdCompare

                bmpForDrawingHighlights.Dispose()

                tempTotalPxls = (img1SamePxlFrmtWidth * img1SamePxlFrmtHeight)
                tempMatchedPxls = (tempTotalPxls - tempCounterX)
                ' Same formula as the Integer version; ignored differences count as matched.
                retMatchedPct = ((tempMatchedPxls / tempTotalPxls) * 100)

                Return (retMatchedPct = 100)

            End If

        End If

    End Function

    ''' <summary>
    ''' Scans both DC images in the row order returned by hDC_GetImageBytes. It returns True with
    ''' the x,y of the first pixel whose three bytes differ in any byte. retNonMatchingPixelXY stays
    ''' (-1,-1) when nothing differs, and also when a handle is zero or the sizes differ; all of
    ''' these return False.
    ''' </summary>
    Public Function hdc_Compare_GetFirstNonMatchingPixel(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr,
        ByVal imgPixelFormat As Imaging.PixelFormat,
        ByRef retNonMatchingPixelXY As Point) _
        As Boolean
        retNonMatchingPixelXY = New Point(-1, -1)
        Dim img1SamePxlFrmtWidth, img1SamePxlFrmtHeight As Integer
        Dim img2SamePxlFrmtWidth, img2SamePxlFrmtHeight As Integer

        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then
            ' Assigning to the function name sets the return value; execution continues to End
            ' Function.
            hdc_Compare_GetFirstNonMatchingPixel = False
        Else
            hDC_GetDimensions(img1DC, img1SamePxlFrmtWidth, img1SamePxlFrmtHeight)
            hDC_GetDimensions(img2DC, img2SamePxlFrmtWidth, img2SamePxlFrmtHeight)
            If img1SamePxlFrmtWidth <> img2SamePxlFrmtWidth OrElse Not img1SamePxlFrmtHeight = img2SamePxlFrmtHeight Then
                hdc_Compare_GetFirstNonMatchingPixel = False
            Else
                ' 20200221 selected images have same width and height, proceed with comparison
                Dim pxlStride1 As Integer
                Dim pxlBytes1() As Byte = {0}
                hDC_GetImageBytes(img1DC, pxlBytes1, imgPixelFormat, pxlStride1)
                Dim pxlStrideABS_1 As Integer = Math.Abs(pxlStride1)

                Dim pxlStride2 As Integer
                Dim pxlBytes2() As Byte = {0}
                hDC_GetImageBytes(img2DC, pxlBytes2, imgPixelFormat, pxlStride2)
                Dim pxlStrideABS_2 As Integer = Math.Abs(pxlStride2)

                Dim idBytes1 As Integer = 0
                Dim tempNewPxlLocInArray1 As Integer = 0
                Dim idBytes2 As Integer = 0
                Dim tempNewPxlLocInArray2 As Integer = 0
                Dim pxlByteLength As Integer = 3
                Dim bitsPerPixel As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
                Dim tempByteIndex As Integer = 0

                Dim x As Integer
                Dim y As Integer

                Dim tempIsComparedIdentical As Boolean = True ' assumption of perfect match between images is better proven false

                For y = 0 To img1SamePxlFrmtHeight - 1 ' Down -> UP
                    tempNewPxlLocInArray1 = idBytes1
                    tempNewPxlLocInArray2 = idBytes2

                    For x = 0 To img1SamePxlFrmtWidth - 1
                        ' Example: if the first difference is at byte 1 of pixel (4,2), the byte
                        ' loop exits and the x loop exits on the flag. The y loop then exits after
                        ' advancing its row starts, leaving (4,2) as the result.
                        For tempByteIndex = 0 To pxlByteLength - 1
                            If Not pxlBytes1((tempNewPxlLocInArray1) + tempByteIndex) = pxlBytes2((tempNewPxlLocInArray2) + tempByteIndex) Then
                                tempIsComparedIdentical = False
                                ' img 1 and 2 DO NOT MATCH pixel colors <<<<<<<<<<<<
                                retNonMatchingPixelXY = New Point(x, y)
                                Exit For
                            End If
                        Next

                        tempNewPxlLocInArray1 += pxlByteLength
                        tempNewPxlLocInArray2 += pxlByteLength
                        If Not tempIsComparedIdentical Then Exit For

                    Next

                    idBytes1 += pxlStrideABS_1
                    idBytes2 += pxlStrideABS_2
                    If Not tempIsComparedIdentical Then Exit For ' 20200902 moved out of Next X loop as it was erroneous

                Next
                hdc_Compare_GetFirstNonMatchingPixel = Not tempIsComparedIdentical

            End If

        End If

    End Function

    ''' <summary>
    ''' Builds a 32-bit ARGB image from a source DC. With no mask, the source is combined onto a new
    ''' white bitmap through Image_CopyDCsection_GDIplus. With a 24-bit mask DC, each source pixel
    ''' becomes opaque or fully transparent depending on the mask. If srcDC is zero, neither branch
    ''' runs and retImage32bit is left unchanged.
    ''' </summary>
    Public Sub hDC_ApplyTransparencyMask24(ByVal srcDC As IntPtr, ByVal maskDC24bit As IntPtr,
                                           ByRef retImage32bit As Image)
        ' 20200818 starting changes latest

        Dim tempWidth, tempHeight As Integer
        Dim imgPixelFormat As Imaging.PixelFormat
        Dim srcImgBytes() As Byte
        Dim srcImgBytesPerScanLineABS As Integer
        Dim srcImgBytesPerScanLine As Integer
        Dim srcImgPixelWidth As Integer
        Dim srcImgPixelHeight As Integer
        Dim srcDC_BPP As Integer

        Dim maskImgBytes() As Byte
        Dim maskImgBytesPerScanLineABS As Integer
        Dim maskImgBytesPerScanLine As Integer
        Dim maskImgPixelWidth As Integer
        Dim maskImgPixelHeight As Integer
        Dim maskDC_BPP As Integer

        Dim dstImgNewBytes() As Byte
        Dim dstImgEffectiveBytesPerScanLine As Integer
        Dim dstImgEffectiveBytesPerScanLineABS As Integer

        If maskDC24bit = IntPtr.Zero And Not srcDC = IntPtr.Zero Then

            ' 2. reset the dest image with just a read of width, height and draw
            hDC_GetDimensions(srcDC, tempWidth, tempHeight)
            retImage32bit = New Bitmap(tempWidth, tempHeight, Imaging.PixelFormat.Format32bppArgb)
            Image_Clear(retImage32bit, System.Drawing.Color.FromArgb(255, 255, 255, 255))
            DirectCast(retImage32bit, Bitmap).MakeTransparent()
            ' SRCAND combines source and destination with a bitwise AND, so over the area cleared
            ' to white the source colors come through unchanged.
            Image_CopyDCsection_GDIplus(srcDC, retImage32bit,
                                        0, 0, -1, -1,
                                        0, 0, -1, -1, False, False, SRCAND, -1)

        ElseIf Not maskDC24bit = IntPtr.Zero AndAlso Not srcDC = IntPtr.Zero Then

            imgPixelFormat = Imaging.PixelFormat.Format24bppRgb
            ReDim srcImgBytes(0)

            ' Source and mask are both read as 24-bit rows. Only the length of each stride is kept
            ' for stepping rows.
            hDC_GetImageBytes(srcDC, srcImgBytes, imgPixelFormat, srcImgBytesPerScanLine)
            srcDC_BPP = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
            srcImgBytesPerScanLineABS = Math.Abs(srcImgBytesPerScanLine)

            ReDim maskImgBytes(0)

            hDC_GetImageBytes(maskDC24bit, maskImgBytes, Imaging.PixelFormat.Format24bppRgb, maskImgBytesPerScanLine)
            maskDC_BPP = 24
            maskImgBytesPerScanLineABS = Math.Abs(maskImgBytesPerScanLine)
            hDC_GetDimensions(maskDC24bit, maskImgPixelWidth, maskImgPixelHeight)
            hDC_GetDimensions(srcDC, tempWidth, tempHeight)

            retImage32bit = New Bitmap(tempWidth, tempHeight, Imaging.PixelFormat.Format32bppArgb)

            ReDim dstImgNewBytes(0)
            ' The destination buffer is read from the new, all-zero bitmap, so its length equals
            ' its stride times its height.
            Image_GetBytes(DirectCast(retImage32bit, Bitmap), dstImgNewBytes, Imaging.PixelFormat.Format32bppArgb, dstImgEffectiveBytesPerScanLine)
            dstImgEffectiveBytesPerScanLineABS = Math.Abs(dstImgEffectiveBytesPerScanLine)

            hDC_GetDimensions(srcDC, srcImgPixelWidth, srcImgPixelHeight)
            If srcImgPixelWidth = 0 Or srcImgPixelHeight = 0 Then
            End If

            Dim tempSrcBytesPerScanLine As Integer = Image_GetBytesPerScanLine(srcImgPixelWidth, srcDC_BPP, 4)
            Dim tempLocInArray1 As Integer = 0
            Dim tempRowStart1 As Integer = 0
            Dim tempLocInArray2 As Integer = 0
            Dim tempRowStart2 As Integer = 0
            Dim tempDstLocInArray As Integer = 0
            Dim tempDstRowStart As Integer = 0
            Dim tempImgX, tempImgY As Integer
            ' The loop follows the source's size, so the mask must be at least as wide and tall,
            ' or its array index runs past the end.
            For tempImgY = 0 To srcImgPixelHeight - 1
                tempLocInArray1 = tempRowStart1
                tempLocInArray2 = tempRowStart2
                For tempImgX = 0 To srcImgPixelWidth - 1
                    ' mask bytes above 127 hide the source pixel, the rest copy it opaque
                    If maskImgBytes(tempLocInArray2) > 127 Then
                        ' Only the mask pixel's first byte, the blue one in 24-bit order, is
                        ' tested. A hidden pixel is written as four zero bytes, which is
                        ' transparent black, while a kept pixel takes the source's B, G, R bytes.
                        dstImgNewBytes(tempDstLocInArray + 0) = 0
                        dstImgNewBytes(tempDstLocInArray + 1) = 0
                        dstImgNewBytes(tempDstLocInArray + 2) = 0
                        dstImgNewBytes(tempDstLocInArray + 3) = 0
                    Else
                        dstImgNewBytes(tempDstLocInArray + 0) = srcImgBytes(tempLocInArray1 + 0)
                        dstImgNewBytes(tempDstLocInArray + 1) = srcImgBytes(tempLocInArray1 + 1)
                        dstImgNewBytes(tempDstLocInArray + 2) = srcImgBytes(tempLocInArray1 + 2)
                        dstImgNewBytes(tempDstLocInArray + 3) = 255
                    End If
                    tempLocInArray1 += 3
                    tempLocInArray2 += 3
                    ' The destination offset runs on without row resets. A 32-bit row holds four
                    ' bytes per pixel with no padding, so this lands on the same positions as
                    ' row-based indexing.
                    tempDstLocInArray += 4
                Next
                ' Source and mask rows restart from their own strides, whose padding can differ
                ' from each other.
                tempRowStart1 += srcImgBytesPerScanLineABS
                tempRowStart2 += maskImgBytesPerScanLineABS
                tempDstRowStart += dstImgEffectiveBytesPerScanLineABS
            Next

            Image_PutBytes(DirectCast(retImage32bit, Bitmap), dstImgNewBytes)
        End If
    End Sub

    ''' <summary>
    ''' Copies a Bitmap's pixels into retBytes, one full absolute stride per row including padding,
    ''' and returns the signed stride from LockBits. A Format32bppRgb request is read as 24-bit.
    ''' </summary>
    Public Sub Image_GetBytes(ByVal objBMP As Bitmap, ByRef retBytes() As Byte, ByVal currPxlFormat As System.Drawing.Imaging.PixelFormat, ByRef retStrideBytes As Integer)

        If currPxlFormat = Imaging.PixelFormat.Format32bppRgb Then currPxlFormat = Imaging.PixelFormat.Format24bppRgb ' 20200206
        ' examines the image passed and returns its bytes as a 1D array of bytes
        Dim bmpDat As BitmapData = Nothing
        ' The lock is ReadOnly in the requested format, and GDI+ converts the pixels when the
        ' bitmap's own format differs. UnlockBits at the end releases the lock.
        bmpDat = objBMP.LockBits(New Rectangle(0, 0, objBMP.Width, objBMP.Height), Imaging.ImageLockMode.ReadOnly, currPxlFormat)
        Dim imgStride As Integer = bmpDat.Stride
        Dim imgStrideABS As Integer = Math.Abs(imgStride)
        Dim srcScan0 As IntPtr = bmpDat.Scan0
        Dim byteCount As Integer = imgStrideABS * objBMP.Height
        ReDim retBytes(byteCount - 1)
        ' 20191114 need to check for inverted and also cater for the NEGATIVE STRIDE so the returned images are the actual images
        If imgStride < 0 Then

            ' With a negative stride, Scan0 is the top row and later rows lie at lower addresses,
            ' so stepping by the signed stride copies them top-down. Example: stride -32 and
            ' height 3 copy from Scan0, Scan0-32 and Scan0-64 into offsets 0, 32 and 64.
            Dim j As Integer = 0
            Dim rowPtr As IntPtr
            rowPtr = bmpDat.Scan0
            For i = 0 To objBMP.Height - 1
                Marshal.Copy(rowPtr, retBytes, j, Math.Abs(imgStride))
                rowPtr = New IntPtr(rowPtr.ToInt64 + imgStride)
                j += Math.Abs(imgStride)
            Next
        Else
            ' stride is positive, copy all rows in one go
            Marshal.Copy(srcScan0, retBytes, 0, byteCount)
        End If
        objBMP.UnlockBits(bmpDat)
        retStrideBytes = imgStride
    End Sub

    ''' <summary>
    ''' Same as Image_GetBytes but fills an Integer array of four bytes per element. Lengths and row
    ''' steps are the byte counts divided by four, so a 32-byte stride gives 8 Integers per row.
    ''' </summary>
    Public Sub Image_GetBytes_AsINTs(ByVal objBMP As Bitmap, ByRef retINTs() As Integer, ByVal currPxlFormat As System.Drawing.Imaging.PixelFormat, ByRef retStrideBytes As Integer)

        If currPxlFormat = Imaging.PixelFormat.Format32bppRgb Then currPxlFormat = Imaging.PixelFormat.Format24bppRgb ' 20200206
        ' examines the image passed and returns its bytes as a 1D array of integers
        Dim bmpDat As BitmapData = Nothing
        bmpDat = objBMP.LockBits(New Rectangle(0, 0, objBMP.Width, objBMP.Height), Imaging.ImageLockMode.ReadOnly, currPxlFormat)
        Dim imgStride As Integer = bmpDat.Stride
        Dim imgStrideABS As Integer = Math.Abs(imgStride)
        Dim srcScan0 As IntPtr = bmpDat.Scan0
        Dim byteCount As Integer = imgStrideABS * objBMP.Height
        ReDim retINTs(byteCount \ 4 - 1)
        ' 20191114 need to check for inverted and also cater for the NEGATIVE STRIDE so the returned images are the actual images
        If imgStride < 0 Then

            Dim j As Integer = 0
            Dim rowPtr As IntPtr
            rowPtr = srcScan0
            For i = 0 To objBMP.Height - 1
                Marshal.Copy(rowPtr, retINTs, j, imgStrideABS \ 4)
                rowPtr = IntPtr_Add(rowPtr, imgStride)
                j += imgStrideABS \ 4
            Next
        Else
            ' stride is positive, copy all rows in one go
            Marshal.Copy(srcScan0, retINTs, 0, byteCount \ 4)
        End If
        objBMP.UnlockBits(bmpDat)
        retStrideBytes = imgStride
    End Sub ' 20200710 PLACED HERE FROM HDC CONN ALSO

    ''' <summary>
    ''' Maps a bits-per-pixel count to a PixelFormat and calls the PixelFormat overload. Values
    ''' other than 1, 8, 16, 24 and 32 leave retBytes and tempStrideBytes unchanged.
    ''' </summary>
    Public Sub hDC_GetImageBytes(ByVal hDC As IntPtr, ByRef retBytes() As Byte, ByVal imgBPP As Integer, ByRef tempStrideBytes As Integer)
        ' selects the matching PixelFormat for the bits per pixel given
        Select Case imgBPP
            Case 1
                hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format1bppIndexed, tempStrideBytes)
            Case 8
                hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format8bppIndexed, tempStrideBytes)
            Case 16
                hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format16bppRgb555, tempStrideBytes)
            Case 24
                hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format24bppRgb, tempStrideBytes)
            Case 32
                hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format32bppArgb, tempStrideBytes)
        End Select
    End Sub

    ''' <summary>
    ''' Reads the pixel bits of the DIB section behind hDC. The row length is recomputed from the
    ''' width and DefaultBitsPerPixel, which starts at 24 and becomes 32 for a Format32bppRgb
    ''' request. The returned stride is negative whenever the rows were copied in reverse memory
    ''' order.
    ''' </summary>
    Public Sub hDC_GetImageBytes(ByVal hDC As IntPtr, ByRef retBytes() As Byte, ByVal dcCurrPixelFormat As Imaging.PixelFormat, ByRef tempStrideBytes As Integer)
        ' 20131208 use the DC's DIB section, then request a copy of its bits
        Dim ImageWidth As Integer
        Dim ImageHeight As Integer
        Dim DefaultBitsPerPixel As Integer = 24
        Dim tempDIBsecHandle As IntPtr = hDC_GetHBitMap(hDC)
        Dim dibInfoPtr As IntPtr = hDIB_GetInfo(tempDIBsecHandle, ImageWidth, ImageHeight, tempStrideBytes, 0, DefaultBitsPerPixel)
        Dim dibPointer As IntPtr = hDC_GetDIBpointer(hDC)
        Dim orgDIBPointer As IntPtr = dibPointer
        tempStrideBytes = Image_GetBytesPerScanLine(ImageWidth, DefaultBitsPerPixel, 4)
        ' The stride is negated for 24-bit, for Undefined at 24 or more bits, for 32bppRgb and for
        ' a 32-bit count. Each test requires tempStrideBytes > 0, so it is negated at most once.
        If dcCurrPixelFormat = Imaging.PixelFormat.Format24bppRgb And tempStrideBytes > 0 Then
            ' DIB data is bottom-up, so the stride is read as negative
            tempStrideBytes = tempStrideBytes * -1
        End If
        If dcCurrPixelFormat = Imaging.PixelFormat.Undefined And DefaultBitsPerPixel >= 24 And tempStrideBytes > 0 Then
            tempStrideBytes = tempStrideBytes * -1
        End If
        If dcCurrPixelFormat = Imaging.PixelFormat.Format32bppRgb And tempStrideBytes > 0 Then
            DefaultBitsPerPixel = 32
            tempStrideBytes = tempStrideBytes * -1
        End If
        If DefaultBitsPerPixel = 32 And tempStrideBytes > 0 Then
            tempStrideBytes = tempStrideBytes * -1
        End If
        If DefaultBitsPerPixel = 1 And tempStrideBytes > 0 Then
        End If
        ' bytesCount uses the absolute stride, so retBytes holds height full rows including
        ' padding.
        Dim tempStrideBytesABS As Integer = Math.Abs(tempStrideBytes)
        Dim bytesCount As Integer = (tempStrideBytesABS * ImageHeight)
        ReDim retBytes((bytesCount - 1))
        Dim retBytes1(0) As Byte
        If tempStrideBytes < 0 Then
            ' copy rows from the last one in memory backwards, so the returned image is top-down
            Dim j As Integer = 0
            ' Example: with an absolute stride of 32 and height 3, rows are read at DIB offsets
            ' 64, 32 and 0 into retBytes offsets 0, 32 and 64.
            Dim tempRowPtr As IntPtr = IntPtr_Add(orgDIBPointer, tempStrideBytesABS * (ImageHeight - 1))
            For i = 0 To ImageHeight - 1
                Marshal.Copy(tempRowPtr, retBytes, j, tempStrideBytesABS)
                tempRowPtr = IntPtr.Add(tempRowPtr, tempStrideBytes)
                j += tempStrideBytesABS
            Next
        Else
            ' With a positive stride, the DIB memory is copied in one block in its own order.
            Marshal.Copy(orgDIBPointer, retBytes, 0, bytesCount) ' copy all pixelbytes
        End If
    End Sub

    ''' <summary>
    ''' Adds in 64-bit arithmetic. In a 32-bit process, a result beyond the 32-bit range makes the
    ''' IntPtr constructor throw OverflowException.
    ''' </summary>
    Public Function IntPtr_Add(ByVal inpPtr As IntPtr, ByVal intToAdd As Long) As IntPtr
        ' adds an offset to a pointer
        Dim tempNewIntPtr As New System.IntPtr(inpPtr.ToInt64 + intToAdd)
        Return tempNewIntPtr
    End Function

    ''' <summary>
    ''' Builds a 24-bit buffer of height times row length, fills it with bkColor and writes it to
    ''' the DC through hDC_PutImageBytes. BitConverter gives bkColor's bytes low first, so
    ''' &amp;H00FF8040 becomes the three-byte pattern 40, 80, FF, that is B=40, G=80, R=FF in hex. A
    ''' bkColor of 0 skips the fill, since the new buffer is already all zero.
    ''' </summary>
    Private Sub hDC_Clear24(ByVal hDC As IntPtr, ByVal bkColor As Integer, ByVal dcWidth As Integer, ByVal dcHeight As Integer)
        Dim tempBytes(0) As Byte
        Dim tempStrideBytes As Integer = DIB_GetBytesPerScanLine(dcWidth, 24)
        ReDim tempBytes(dcHeight * Math.Abs(tempStrideBytes) - 1)
        Dim tempStrideABS As Integer = Math.Abs(tempStrideBytes)

        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim currPxlByteColor(3) As Byte
        currPxlByteColor = BitConverter.GetBytes(bkColor)
        If bkColor = &HFFFFFF Then
            ArrayB_PatternFill(tempBytes, tempBytes.Length, 0, currPxlByteColor, 3)
        ElseIf Not bkColor = 0 Then
            ArrayB_PatternFill(tempBytes, tempBytes.Length, 0, currPxlByteColor, 3)
        End If

        hDC_PutImageBytes(hDC, tempBytes, Imaging.PixelFormat.Format24bppRgb)
    End Sub

    ''' <summary>
    ''' 32-bit counterpart of hDC_Clear24. The pattern is all four bytes of bkColor, so its top byte
    ''' lands in the alpha position. A bkColor of 0 leaves the zero buffer, which is black with
    ''' alpha 0.
    ''' </summary>
    Private Sub hDC_Clear32(ByVal hDC As IntPtr, ByVal bkColor As Integer, ByVal dcWidth As Integer, ByVal dcHeight As Integer)
        Dim tempBytes(0) As Byte
        Dim tempStrideBytes As Integer = DIB_GetBytesPerScanLine(dcWidth, 32)
        ReDim tempBytes(dcHeight * Math.Abs(tempStrideBytes) - 1)
        Dim tempStrideABS As Integer = Math.Abs(tempStrideBytes)

        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim currPxlByteColor(3) As Byte
        currPxlByteColor = BitConverter.GetBytes(bkColor)
        If Not bkColor = 0 Then
            ArrayB_PatternFill(tempBytes, tempBytes.Length, 0, currPxlByteColor, 4)
        End If

        hDC_PutImageBytes(hDC, tempBytes, Imaging.PixelFormat.Format32bppArgb)

    End Sub

End Module
