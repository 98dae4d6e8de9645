Partial Class clsConvert_AFP2DC
    Implements IDisposable

    ''' <summary>
    ''' Reads one BIM image object from the open AFP file at afpFileOffset, decodes each of its
    ''' tiles into one 24-bit white canvas, then rotates it if needed and maps it onto a DC of the
    ''' area's size. The out parameters return that DC's size, DPI, placement and rotation, plus the
    ''' byte count the BIM reader reported. The caller owns retImgDC and must destroy it.
    ''' colorToMakeTransparent tells the caller which colour was left as background; -1 means none.
    ''' The function returns True whenever it runs to the end.
    ''' </summary>
    Public Function AFP2DC_DrawBIM_v2(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As IntPtr, ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer, ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer, ByRef bimNumBytesRead As Integer, ByRef colorToMakeTransparent As Integer) As Boolean
        Dim maxImagePixels As Integer
        Dim afpFileThisValue As Long
        Dim bimNumBytesTotal As Integer
        Dim newImgXcoord As Integer, newImgYcoord As Integer, areaXrot As Integer, areaYrot As Integer
        Dim areaXinc As Integer, areaYinc As Integer, imgXrot As Integer, imgYrot As Integer
        Dim ImgWidth As Integer, ImgHeight As Integer, imgResX As Integer, imgResY As Integer, aFillColor As Integer
        Dim areaWidth As Integer, areaHeight As Integer, areaXdpi As Integer, areaYdpi As Integer
        Dim bimObj1ISPwidth As Integer, bimObj1ISPheight As Integer, bimObj1ISPresX As Integer, bimObj1ISPresY As Integer
        Dim displayDpiX As Integer = 0
        Dim displayDpiY As Integer = 0
        Dim fillColorLetter As String
        Dim bimImgMode As Byte
        Dim bimTileCount As Integer
        Dim bimImgDataBytes() As Byte           'ImageData Bytes
        Dim bimImgDataType As Byte
        Dim bimNumBands As Integer
        Dim savedAreaXdpi As Integer, savedAreaYdpi As Integer
        Dim bimImgWidth As Integer              'BimImage - width of image
        Dim bimObjImgHeight As Integer          'BimImage - height of image
        Dim nextTileXpos As Integer
        Dim nextTileYpos As Integer
        Dim nextTileWidth As Integer
        Dim nextTileHeight As Integer
        Dim nextTileBitsPerPel As Integer
        Dim nextTileNumBands As Integer         'Num Bands in next Tile
        Dim nextTileIsRepeating As Boolean
        Dim nextTileIsCompressed As Boolean
        Dim nextTileDataType As Byte
        Dim nextTileColorType As Byte
        Dim bandInfoInclude As Boolean
        Dim ImgNpels As Integer
        Dim firstTileNum As Integer, lastTileNum As Integer
        Dim firstBandNum As Integer, lastBandNum As Integer
        Dim nextTileBandBitsPerPel As Integer
        Dim nextTileData() As Byte
        Dim nextTileDataLen As Integer
        Dim retAreaDC1 As IntPtr
        Dim sourceImgDC As IntPtr
        Dim tileDC As IntPtr
        Dim nextTileDC As IntPtr
        Dim tileNum As Integer
        Dim bandNum As Integer
        Dim rotatedDC As IntPtr
        Dim rotatedWidth As Integer
        Dim rotatedHeight As Integer
        Dim nextTileImgData() As Byte
        Dim nextTileImagDataCount As Integer
        Dim nextTileImagDataType As Byte
        Dim nextTileImagBitsPerPel As Integer
        Dim nextTileImagToCreate As Boolean
        Dim tempDC As IntPtr
        Dim nextTileImagPelCount As Integer
        Dim nextTileImagScanCount As Integer
        Dim nextTileImagIsCompressed As Boolean
        Dim nextTileImagIsRepeating As Boolean
        Dim nextTileDC1() As IntPtr '(1-bit monochrome)
        Dim nextTileYColor() As Byte
        Dim nextTileMColor() As Byte
        Dim nextTileCColor() As Byte
        Dim nextTileKColor() As Byte
        Dim nextTileMonochromeColor() As Byte
        Dim nextTileFlatColor() As Byte

        ' Outputs are cleared first so a caller never sees values left over from an earlier
        ' object.
        bimNumBytesRead = 0
        retImgDC = 0
        retImgDCwidth = 0
        retImgDCheight = 0

        ' Pixel limit handed to Image_ScaleSizeAndResolution for both the area and the image,
        ' which keeps the DCs created below within that many pixels.
        maxImagePixels = 17624000

        'Save the current byte-position.
        afpFileThisValue = afpFileOffset
        bimNumBytesTotal = 0

        ' The display DPI fetched here is later stamped on the decoded plane bitmaps and passed to
        ' every AFP2DC_DrawBIM_DrawBytes call.
        Call Display_GetInfo(0, 0, displayDpiX, displayDpiY, 0)
        fillColorLetter = "K"
        bimImgMode = 32

        'Get BIM object data from AFP file.
        modAFP.AFPread_GetObjectInfo_BIM("", afpFileOffset, areaWidth, areaHeight, areaXdpi, areaYdpi, newImgXcoord, newImgYcoord, areaXrot, areaYrot, areaXinc, areaYinc, imgXrot, imgYrot, ImgWidth, ImgHeight, imgResX, imgResY, aFillColor, bimImgMode, bimTileCount, bimNumBytesTotal, "", afpFileNumber, 0, False)
        ' The ISP values read here take priority over the BIM values wherever they are non-zero,
        ' as applied just below.
        modAFP.AFPread_GetObjectInfo_ISP("", afpFileOffset, bimObj1ISPwidth, bimObj1ISPheight, bimObj1ISPresX, bimObj1ISPresY, afpFileNumber)
        '
        'Check for tile data when no resolution is known.
        ReDim bimImgDataBytes(0)
        ' Runs only when neither source gave a horizontal resolution. The first tile is probed
        ' (tile 0 for an untiled image, tile 1 otherwise) to learn its data type. For types 131
        ' and 13 the raw image bytes are read and the size and resolution are taken from them
        ' instead.
        If (bimObj1ISPresX = 0 And areaXdpi = 0) Then
            If (bimTileCount = 0) Then
                modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 0, 0, 0, 0, 0, bimNumBands, 0, bimImgDataType, False, False, 0, False, afpFileNumber)
            Else
                modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 1, 0, 0, 0, 0, bimNumBands, 0, bimImgDataType, False, False, 0, False, afpFileNumber)
            End If
            If (bimImgDataType = 131 OrElse bimImgDataType = 13) Then
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, 1, 0, False, 0, 0, bimImgDataBytes, 0, False, False, False, afpFileNumber, 0, 0, True)
                modAFP.IOCA_GetImageSizeFromIPDimageData(bimImgDataBytes, bimObj1ISPwidth, bimObj1ISPheight, bimObj1ISPresX, bimObj1ISPresY)
            End If
        End If
        If (bimObj1ISPwidth <> 0) Then ImgWidth = bimObj1ISPwidth
        If (bimObj1ISPheight <> 0) Then ImgHeight = bimObj1ISPheight
        If (bimObj1ISPresX <> 0) Then imgResX = bimObj1ISPresX
        If (bimObj1ISPresY <> 0) Then imgResY = bimObj1ISPresY
        ' An area with no DPI of its own inherits the image resolution, so the comparison below
        ' cannot divide by zero unless the image resolution is also zero.
        If (areaXdpi = 0) Then areaXdpi = imgResX
        If (areaYdpi = 0) Then areaYdpi = imgResY
        ' The area may not be finer than the image. Both axes are rescaled when either one is
        ' finer. Example: area width 2400 at 600 dpi with image resolution 300 gives 2400 * (300 /
        ' 600) = 1200 at 300 dpi, so the physical size stays the same.
        If (areaXdpi > imgResX Or areaYdpi > imgResY) Then
            areaWidth = CInt(areaWidth * (imgResX / areaXdpi))
            areaXdpi = imgResX
            areaHeight = CInt(areaHeight * (imgResY / areaYdpi))
            areaYdpi = imgResY
        End If

        'Scale the area size.
        savedAreaXdpi = areaXdpi
        savedAreaYdpi = areaYdpi
        ' Shrinks the area's pixel size and DPI together when it would exceed maxImagePixels,
        ' writing the results back into the same variables.
        Call Image_ScaleSizeAndResolution(areaWidth, areaHeight, areaXdpi, areaYdpi, maxImagePixels, areaWidth, areaHeight, areaXdpi, areaYdpi, 0, 0, 0, 0)

        'Save the image size, then scale it.
        bimImgWidth = ImgWidth
        bimObjImgHeight = ImgHeight
        Call Image_ScaleSizeAndResolution(ImgWidth, ImgHeight, imgResX, imgResY, maxImagePixels, ImgWidth, ImgHeight, imgResX, imgResY, 0, 0, 0, 0)

        ' Stays -1 unless a 1-bit tile takes the general path below, which sets it to the key
        ' colour that the monochrome tile was cleared to.
        colorToMakeTransparent = -1
        bandInfoInclude = False
        ImgNpels = 0
        firstTileNum = 0
        lastTileNum = 0
        ' An untiled image leaves both bounds at 0, so the loop below still runs once, with
        ' tileNum 0.
        If (bimTileCount > 0) Then 'This is a tiled-image data.
            firstTileNum = 1
            lastTileNum = bimTileCount           'Get the last-tile num.
        End If
        '
        firstBandNum = 0
        lastBandNum = 0
        ReDim nextTileData(0)
        nextTileDataLen = 0

        ' Every tile is ANDed into this white canvas. White is needed because AND with all bits
        ' set leaves the tile's pixels unchanged.
        sourceImgDC = hDC_Create(ImgWidth, ImgHeight, 24, RGB(255, 255, 255), True)    'Create the final image.

        For tileNum = firstTileNum To lastTileNum
            'Get the next Image Tile info.
            modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, tileNum, nextTileXpos, nextTileYpos, nextTileWidth, nextTileHeight, nextTileNumBands, nextTileBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileColorType, bandInfoInclude, afpFileNumber)
            If (nextTileWidth = 0) Then nextTileWidth = bimImgWidth
            If (nextTileHeight = 0) Then nextTileHeight = bimObjImgHeight
            If (nextTileBitsPerPel = 0) Then nextTileBitsPerPel = 1
            ReDim nextTileImgData(0)
            ' Reads the tile's image data block with its own pel and scan counts. When data is
            ' present, those counts default to the tile size and the data is drawn into tempDC,
            ' which is released at the end of the iteration.
            modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 0, True, nextTileImagBitsPerPel, nextTileImagDataCount, nextTileImgData, nextTileImagDataType, nextTileImagIsCompressed, nextTileImagIsRepeating, nextTileImagToCreate, afpFileNumber, nextTileImagPelCount, nextTileImagScanCount, True)
            If (nextTileImagDataCount > 0) Then
                If (nextTileImagPelCount = 0) Then nextTileImagPelCount = nextTileWidth
                If (nextTileImagScanCount = 0) Then nextTileImagScanCount = nextTileHeight
                tempDC = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)
                Call AFP2DC_DrawBIM_DrawBytes(tempDC, nextTileImagPelCount, nextTileImagScanCount, 1, nextTileImagDataType, nextTileImagIsCompressed, nextTileImagIsRepeating, nextTileImagDataCount, nextTileImgData, 0, displayDpiX, displayDpiY, "K", 0, nextTileImagToCreate)
            End If

            ' Fresh white canvas for this tile. Each branch below either draws straight into it or
            ' ANDs its own result into it.
            tileDC = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)
            firstBandNum = 0
            lastBandNum = 0
            If (nextTileNumBands > 0) Then
                firstBandNum = 1
                lastBandNum = nextTileNumBands
            End If
            ' Four-band tile with colour type 4. Bands 1 to 4 are read into four separate buffers,
            ' and the data type then decides how they are turned into pixels.
            If (nextTileColorType = 4 And lastBandNum = 4) Then    '4-Color-Planes.
                '4 images of the same tile size, one for each color plane.

                ReDim nextTileDC1(3)
                ReDim nextTileYColor(0) : ReDim nextTileMColor(0) : ReDim nextTileCColor(0) : ReDim nextTileKColor(0)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 1, False, nextTileBandBitsPerPel, 0, nextTileYColor, 0, False, False, False, afpFileNumber, 0, 0, True)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 2, False, nextTileBandBitsPerPel, 0, nextTileMColor, 0, False, False, False, afpFileNumber, 0, 0, True)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 3, False, nextTileBandBitsPerPel, 0, nextTileCColor, 0, False, False, False, afpFileNumber, 0, 0, True)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 4, False, nextTileBandBitsPerPel, 0, nextTileKColor, 0, False, False, False, afpFileNumber, 0, 0, True)

                Dim tiffImg1() As Byte : ReDim tiffImg1(0)
                ' Type 13: the four band buffers are wrapped into one four-layer CMYK LZW TIFF in
                ' memory, decoded into a Bitmap and drawn at its natural size.
                If (nextTileDataType = 13) Then
                    Call TIFwrite_WriteImage_CMYK_LZW_4Layer(tiffImg1, 0, nextTileWidth, nextTileHeight, 0, 0, nextTileYColor, nextTileYColor.Length, nextTileMColor, nextTileMColor.Length, nextTileCColor, nextTileCColor.Length, nextTileKColor, nextTileKColor.Length, False)
                    Dim bitmap1 As Bitmap = Nothing : Call ArrayB_to_Image(tiffImg1, bitmap1, 0)
                    Call hDC_DrawImageObjectUnscaled(tileDC, bitmap1, 0, 0)
                    bitmap1.Dispose()
                ElseIf (nextTileDataType = 131) Then
                    Dim bitmap1 As Bitmap = Nothing
                    Dim bitmap2 As Bitmap = Nothing
                    Dim bitmap3 As Bitmap = Nothing
                    Dim bitmap4 As Bitmap = Nothing
                    Dim bitmapScaled As Bitmap = Nothing
                    Dim perc As Double = 1.0
                    ' Shrink factor applied by the pixel cap, never above 1. Example: an
                    ' 8000-pel-wide image scaled to 4000 gives 0.5, so a 1000 x 800 tile becomes
                    ' 500 x 400.
                    perc = (ImgWidth / bimImgWidth)
                    If (perc > 1) Then perc = 1
                    ' For type 131 each band buffer is decoded directly as an image file, then
                    ' shrunk by perc so it matches the scaled canvas.
                    Call ArrayB_to_Image(nextTileYColor, bitmap1, 0)
                    If (perc < 1) Then
                        bitmapScaled = New Bitmap(bitmap1, CInt(nextTileWidth * perc), CInt(nextTileHeight * perc))
                        bitmap1.Dispose()
                        bitmap1 = bitmapScaled
                    End If
                    bitmap1.SetResolution(displayDpiX, displayDpiY)
                    ' The band buffer is released as soon as its bitmap exists, which limits peak
                    ' memory while the four planes are held at once.
                    ReDim nextTileYColor(0)
                    ' The plane DC uses the scaled size. The product is implicitly rounded to
                    ' Integer, as it also is at the later width and height updates.
                    nextTileDC1(0) = hDC_Create(nextTileWidth * perc, nextTileHeight * perc, 24, RGB(255, 255, 255), True)
                    Call hDC_DrawImageObjectUnscaled(nextTileDC1(0), bitmap1, 0, 0)
                    bitmap1.Dispose()

                    Call ArrayB_to_Image(nextTileMColor, bitmap2, 0)
                    If (perc < 1) Then
                        bitmapScaled = New Bitmap(bitmap2, CInt(nextTileWidth * perc), CInt(nextTileHeight * perc))
                        bitmap2.Dispose()
                        bitmap2 = bitmapScaled
                    End If
                    bitmap2.SetResolution(displayDpiX, displayDpiY)
                    ReDim nextTileMColor(0)
                    nextTileDC1(1) = hDC_Create(nextTileWidth * perc, nextTileHeight * perc, 24, RGB(255, 255, 255), True)
                    Call hDC_DrawImageObjectUnscaled(nextTileDC1(1), bitmap2, 0, 0)
                    bitmap2.Dispose()

                    Call ArrayB_to_Image(nextTileCColor, bitmap3, 0)
                    If (perc < 1) Then
                        bitmapScaled = New Bitmap(bitmap3, CInt(nextTileWidth * perc), CInt(nextTileHeight * perc))
                        bitmap3.Dispose()
                        bitmap3 = bitmapScaled
                    End If
                    bitmap3.SetResolution(displayDpiX, displayDpiY)
                    ReDim nextTileCColor(0)
                    nextTileDC1(2) = hDC_Create(nextTileWidth * perc, nextTileHeight * perc, 24, RGB(255, 255, 255), True)
                    Call hDC_DrawImageObjectUnscaled(nextTileDC1(2), bitmap3, 0, 0)
                    bitmap3.Dispose()

                    Call ArrayB_to_Image(nextTileKColor, bitmap4, 0)
                    If (perc < 1) Then
                        bitmapScaled = New Bitmap(bitmap4, CInt(nextTileWidth * perc), CInt(nextTileHeight * perc))
                        bitmap4.Dispose()
                        bitmap4 = bitmapScaled
                    End If
                    bitmap4.SetResolution(displayDpiX, displayDpiY)
                    ReDim nextTileKColor(0)
                    nextTileDC1(3) = hDC_Create(nextTileWidth * perc, nextTileHeight * perc, 24, RGB(255, 255, 255), True)
                    Call hDC_DrawImageObjectUnscaled(nextTileDC1(3), bitmap4, 0, 0)
                    bitmap4.Dispose()

                    ' tileDC is released here and is expected to be set again by hDC_Combine4CMYK
                    ' from the four plane DCs.
                    Call hDC_Destroy(tileDC)
                    ' The tile size is switched to the scaled values so the copy into the image
                    ' canvas below uses the combined tile's real extent.
                    nextTileWidth = nextTileWidth * perc
                    nextTileHeight = nextTileHeight * perc

                    Call hDC_Combine4CMYK(nextTileDC1(0), nextTileDC1(1), nextTileDC1(2), nextTileDC1(3), nextTileWidth, nextTileHeight, tileDC, False)

                    colorToMakeTransparent = -1
                    Call hDC_Clear(nextTileDC, colorToMakeTransparent)
                    Call hDC_Destroy(nextTileDC1(0))
                    Call hDC_Destroy(nextTileDC1(1))
                    Call hDC_Destroy(nextTileDC1(2))
                    Call hDC_Destroy(nextTileDC1(3))
                    If (perc < 1) Then If (Not (IsNothing(bitmapScaled))) Then bitmapScaled.Dispose()

                Else 'Draw each color plane separately, then combine them.
                    nextTileDC1(0) = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)
                    nextTileDC1(1) = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)
                    nextTileDC1(2) = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)
                    nextTileDC1(3) = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)

                    Call AFP2DC_DrawBIM_DrawBytes(nextTileDC1(0), nextTileWidth, nextTileHeight, nextTileBandBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileYColor.Length, nextTileYColor, RGB(0, 255, 255), displayDpiX, displayDpiY, "C", nextTileColorType, bandInfoInclude)
                    Call AFP2DC_DrawBIM_DrawBytes(nextTileDC1(1), nextTileWidth, nextTileHeight, nextTileBandBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileMColor.Length, nextTileMColor, RGB(255, 0, 255), displayDpiX, displayDpiY, "M", nextTileColorType, bandInfoInclude)
                    Call AFP2DC_DrawBIM_DrawBytes(nextTileDC1(2), nextTileWidth, nextTileHeight, nextTileBandBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileCColor.Length, nextTileCColor, RGB(255, 255, 0), displayDpiX, displayDpiY, "Y", nextTileColorType, bandInfoInclude)
                    Call AFP2DC_DrawBIM_DrawBytes(nextTileDC1(3), nextTileWidth, nextTileHeight, nextTileBandBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileKColor.Length, nextTileKColor, RGB(0, 0, 0), displayDpiX, displayDpiY, "K", nextTileColorType, bandInfoInclude)

                    ' The tile must be pure white before the SRCAND copies. Otherwise its leftover
                    ' pixels would be ANDed into the result.
                    Call hDC_Clear(tileDC, RGB(255, 255, 255))

                    Call hDC_CopySection_InTiles(nextTileDC1(0), tileDC, 0, 0, -1, -1, 0, 0, -1, -1, True, False, SRCAND, -1)
                    Call hDC_CopySection_InTiles(nextTileDC1(1), tileDC, 0, 0, -1, -1, 0, 0, -1, -1, True, False, SRCAND, -1)
                    Call hDC_CopySection_InTiles(nextTileDC1(2), tileDC, 0, 0, -1, -1, 0, 0, -1, -1, True, False, SRCAND, -1)
                    Call hDC_CopySection_InTiles(nextTileDC1(3), tileDC, 0, 0, -1, -1, 0, 0, -1, -1, True, False, SRCAND, -1)

                    Call hDC_Destroy(nextTileDC1(0))
                    Call hDC_Destroy(nextTileDC1(1))
                    Call hDC_Destroy(nextTileDC1(2))
                    Call hDC_Destroy(nextTileDC1(3))

                    colorToMakeTransparent = -1
                    Call hDC_Clear(nextTileDC, colorToMakeTransparent)
                End If

            ElseIf (nextTileColorType = 4 And lastBandNum <= 1) Then
                ReDim nextTileMonochromeColor(0)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 0, False, nextTileBandBitsPerPel, 0, nextTileMonochromeColor, 0, False, False, False, afpFileNumber, 0, 0, True)

                If (nextTileDataType = 13) Then
                    Dim tiffImg1() As Byte : ReDim tiffImg1(0)
                    Call TIFwrite_WriteImage_CMYK_LZW_1Layer(tiffImg1, 0, nextTileWidth, nextTileHeight, 0, 0, nextTileMonochromeColor, nextTileMonochromeColor.Length)
                    Dim bitmap1 As Bitmap = Nothing : Call ArrayB_to_Image(tiffImg1, bitmap1, 0)
                    Call hDC_DrawImageObjectUnscaled(tileDC, bitmap1, 0, 0)
                    bitmap1.Dispose()
                ElseIf (nextTileDataType = 131) Then
                    Dim bitmap1 As Bitmap = Nothing : Call ArrayB_to_Image(nextTileMonochromeColor, bitmap1, 0)
                    Call hDC_DrawImageObjectUnscaled(tileDC, bitmap1, 0, 0)
                    bitmap1.Dispose()
                End If

            ElseIf (nextTileBitsPerPel = 24 And nextTileDataType = 13) Then
                '24-bit RGB tile.
                ReDim nextTileFlatColor(0)
                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, 0, False, nextTileBandBitsPerPel, 0, nextTileFlatColor, 0, False, False, False, afpFileNumber, 0, 0, True)
                Dim tiffImg1() As Byte : ReDim tiffImg1(0)
                Call TIFwrite_WriteImage_24bitRGB_LZW_1Layer(tiffImg1, 0, nextTileWidth, nextTileHeight, 0, 0, nextTileFlatColor, nextTileFlatColor.Length, 1)
                Dim bitmap1 As Bitmap = Nothing : Call ArrayB_to_Image(tiffImg1, bitmap1, 0)
                Call hDC_DrawImageObjectUnscaled(tileDC, bitmap1, 0, 0)
                bitmap1.Dispose()

            Else 'Color images and monochrome images.

                nextTileDC = hDC_Create(nextTileWidth, nextTileHeight, 24, RGB(255, 255, 255), True)

                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, tileNum, bandNum, False, nextTileBandBitsPerPel, nextTileDataLen, nextTileData, 0, False, False, False, afpFileNumber, 0, 0, True)

                ' For 1-bit data the background is a key colour the caller can later drop. The key
                ' is grey when the fill colour is white, so it stays distinct from the ink, and
                ' white otherwise.
                If (nextTileBitsPerPel = 1) Then 'When Monochrome, clear to the transparent color.
                    If (aFillColor = RGB(255, 255, 255)) Then
                        colorToMakeTransparent = RGB(127, 127, 127)
                        Call hDC_Clear(nextTileDC, colorToMakeTransparent)
                    Else
                        colorToMakeTransparent = RGB(255, 255, 255)
                        Call hDC_Clear(nextTileDC, colorToMakeTransparent)
                    End If
                    Call hDC_Clear(nextTileDC, colorToMakeTransparent)
                Else
                    Call hDC_Clear(nextTileDC, RGB(255, 255, 255))
                End If

                ' Without a band-specific depth, the tile's own bits per pel are used for
                ' decoding.
                If (nextTileBandBitsPerPel = 0) Then nextTileBandBitsPerPel = nextTileBitsPerPel

                Call AFP2DC_DrawBIM_DrawBytes(nextTileDC, (nextTileWidth + ImgNpels), nextTileHeight, nextTileBandBitsPerPel, nextTileDataType, nextTileIsCompressed, nextTileIsRepeating, nextTileDataLen, nextTileData, aFillColor, displayDpiX, displayDpiY, fillColorLetter, nextTileColorType, bandInfoInclude)

                Call hDC_CopySection_InTiles(nextTileDC, tileDC, 0, 0, -1, -1, 0, 0, -1, -1, True, True, SRCAND, -1)

            End If

            'Copy the tile into the image at its offset.
            Call hDC_CopySection_InTiles(tileDC, sourceImgDC, 0, 0, (nextTileWidth - 1), (nextTileHeight - 1), nextTileXpos, nextTileYpos, ImgWidth, ImgHeight, False, True, SRCAND, -1)

            ' The per-tile DCs are released on every pass, so only sourceImgDC survives the loop.
            Call hDC_Destroy(tempDC)
            Call hDC_Destroy(tileDC)
            Call hDC_Destroy(nextTileDC)

            ' tempDC is reset so a later tile with no image data does not hand the already
            ' destroyed handle to hDC_Destroy again.
            tempDC = 0

        Next tileNum

        ' With a non-zero image rotation the canvas is rotated onto a new DC. It is then copied
        ' onto a fresh white DC of the rotated size, whose width and height take over before
        ' mapping into the area.
        If (imgXrot <> 0) Then
            'Rotate the image onto a new DC.
            Call hDC_RotateOntoNewDC_MOD90(sourceImgDC, ImgWidth, ImgHeight, imgXrot, rotatedDC, rotatedWidth, rotatedHeight, 24)
            Call hDC_Destroy(sourceImgDC)
            sourceImgDC = hDC_Create(rotatedWidth, rotatedHeight, 24, RGB(255, 255, 255), True)
            Call hDC_Clear(sourceImgDC, RGB(255, 255, 255))
            Call hDC_CopySection_InTiles(rotatedDC, sourceImgDC, 0, 0, -1, -1, 0, 0, -1, -1, False, True, SRCAND, -1)
            Call hDC_Destroy(rotatedDC)
            ImgWidth = rotatedWidth
            ImgHeight = rotatedHeight
            retAreaDC1 = hDC_Create(areaWidth, areaHeight, 24, RGB(255, 255, 255), True)
            ' The rotated image is fitted into the area using the image and area resolutions,
            ' bimImgMode and the area increments. -1 is passed as the transparent colour on this
            ' path.
            Call AFP2DC_DrawBIM_DrawImageWithMIO(sourceImgDC, retAreaDC1, ImgWidth, ImgHeight, imgResX, imgResY, areaWidth, areaHeight, areaXdpi, areaYdpi, bimImgMode, areaXinc, areaYinc, -1)
            Call hDC_Destroy(sourceImgDC)
        Else
            ' When size and horizontal resolution already match the area, the canvas itself
            ' becomes the result with no copy, and ownership passes to the caller.
            If (ImgWidth = areaWidth And ImgHeight = areaHeight And imgResX = areaXdpi) Then
                retAreaDC1 = sourceImgDC
            Else
                ' Otherwise the area DC is created filled with the transparent key, and the image
                ' is drawn into it with the same key, so uncovered area stays removable.
                retAreaDC1 = hDC_Create(areaWidth, areaHeight, 24, colorToMakeTransparent, True)
                Call AFP2DC_DrawBIM_DrawImageWithMIO(sourceImgDC, retAreaDC1, ImgWidth, ImgHeight, imgResX, imgResY, areaWidth, areaHeight, areaXdpi, areaYdpi, bimImgMode, areaXinc, areaYinc, colorToMakeTransparent)
                Call hDC_Destroy(sourceImgDC)
            End If
        End If

        ' The returned size and DPI are the area's scaled values, not the image's. bimNumBytesRead
        ' is the total the BIM reader reported.
        retImgDC = retAreaDC1
        retImgDCwidth = areaWidth
        retImgDCheight = areaHeight
        retImgDCdpiX = areaXdpi
        retImgDCdpiY = areaYdpi
        retImgXpos = newImgXcoord
        retImgYpos = newImgYcoord
        retAreaXrot = areaXrot
        bimNumBytesRead = bimNumBytesTotal
        Return True
    End Function


End Class
