Imports System.Globalization.CultureInfo
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Math
Partial Friend Class clsConvert_AFP2DC


    ''' <summary>
    ''' Builds the page font table from the bytes of a Map Coded Font field. Each MCF entry index
    ''' becomes the slot in AFPpageFontArray, and the slot is filled by a font lookup. Slots whose
    ''' entry has no usable name keep what they held before.
    ''' </summary>
    Private Sub AFP2DC_DoMCF(ByRef fieldData() As Byte, fieldLength As Integer, ByRef AFPpageFontArray() As AFPfont, afpFileName As String, openAFPfileNumber As Long, Optional ExternalResourcePaths As String = "")
        Dim numFonts As Integer
        Dim fontIndexInMCF As Integer
        Dim fontLocalID() As String
        Dim fontCodePage() As String
        Dim fontCharSet() As String
        Dim fontSize() As Double

        ReDim fontLocalID(0)
        ReDim fontCodePage(0)
        ReDim fontCharSet(0)
        ReDim fontSize(0)

        ' A value of 177 (&HB1) in byte 4, on a field longer than 16 bytes, sends the field to the
        ' MCF-1 parser; any other field goes to the MCF parser. Both parsers fill the same four
        ' parallel arrays and report numFonts and the highest entry index.
        If fieldData(4) = 177 And fieldLength > 16 Then
            Call modAFP.AFP_GetMCF1info_Bytes(fieldData, fieldLength, fontLocalID, fontCodePage, fontCharSet, fontSize, numFonts, fontIndexInMCF)
            ' ReDim without Preserve sizes fontSize to match the returned index and sets every
            ' element to zero. Fonts from the MCF-1 branch are therefore looked up with size 0.
            ReDim fontSize(fontIndexInMCF)
        Else
            Call modAFP.AFP_GetMCFinfo_Bytes(fieldData, fieldLength, fontLocalID, fontCodePage, fontCharSet, fontSize, numFonts, fontIndexInMCF)
        End If

        If numFonts > 0 Then

            ' The array only grows here and is never shrunk. Entries above fontIndexInMCF that
            ' were set by an earlier map stay in place.
            If fontIndexInMCF > AFPpageFontArray.Length - 1 Then ReDim Preserve AFPpageFontArray(fontIndexInMCF)
            Dim cnt As Integer
            ' The range is inclusive, so an MCF whose highest index is 3 fills slots 0 to 3.
            For cnt = 0 To fontIndexInMCF
                ' A slot is resolved when it has a local ID, or when it has both a code page and a
                ' character set. An entry with only one of the two is skipped.
                If Len(fontLocalID(cnt)) <> 0 Or (Len(fontCodePage(cnt)) <> 0 And Len(fontCharSet(cnt)) <> 0) Then
                    AFPpageFontArray(cnt) = AFP2DC_GetAFPfont_FromFontName_v4(afpFileName, openAFPfileNumber, fontLocalID(cnt), fontCodePage(cnt), fontCharSet(cnt), fontSize(cnt), ExternalResourcePaths)
                    If fontSize(cnt) <> 0 Then
                        fontSize(cnt) = fontSize(cnt)
                    End If
                End If
            Next

        Else
            ' With no fonts in the field, the table is reset to one empty slot. Later font lookups
            ' then find nothing mapped.
            ReDim AFPpageFontArray(0)

        End If

    End Sub

    ''' <summary>
    ''' Returns the upper bound, or -1 when UBound raises (for example on an array that was never
    ''' dimensioned). Callers can then loop from 0 to the result without a separate check.
    ''' </summary>
    Private Function ArrayAFPchar_GetUBound(ByRef afpCharArray() As AFPchar) As Integer
        ArrayAFPchar_GetUBound = -1
        ' Resume Next lets the failing UBound leave the preset -1 in place instead of raising to
        ' the caller.
        On Error Resume Next
        ArrayAFPchar_GetUBound = UBound(afpCharArray)
        On Error GoTo 0
    End Function

    Private Function ArrayAFPfont_GetUBound(ByRef AFPfontArray() As AFPfont) As Integer
        ArrayAFPfont_GetUBound = -1
        On Error Resume Next
        ArrayAFPfont_GetUBound = UBound(AFPfontArray)
        On Error GoTo 0
    End Function
#Region " Print BII/BIM as Raster Images to DC "
    ''' <summary>
    ''' Decodes an IM image (BII through EII) into a new 24-bit DC the size of the image. It returns
    ''' the DC with its size, resolution, position and rotation. afpFileOffset is left just past the
    ''' EII, and the caller owns the returned DC.
    ''' </summary>
    Public Function AFP2DC_DrawBII(afpFileNumber As Long, ByRef afpFileOffset As Long, afpFileSize As Long, ByRef retImgDC As IntPtr,
                                   ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer,
                                   ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer,
                                   ByRef biiNumBytesRead As Integer, ByRef colorToMakeTransparent As Integer) As Boolean
        'Print image to DC

        Dim cellSizeX As Integer
        Dim foreColor2 As Integer
        Dim colorTable As Integer()

        Dim biiDpiX As Integer
        Dim biiDpiY As Integer
        Dim biiWidth As Integer
        Dim biiHeight As Integer
        Dim cellSizeY As Integer
        Dim biiColorCode As Integer


        Dim recType As Integer
        Dim recLen As Integer

        Dim iocaXpos As Integer
        Dim iocaYpos As Integer
        Dim iocaAreaXrot As Integer
        Dim fillWidth As Integer
        Dim fillHeight As Integer

        Dim iocaWidth As Integer
        Dim iocaHeight As Integer

        Dim icpXpos As Integer
        Dim icpYpos As Integer
        Dim cellXpos As Integer
        Dim cellYpos As Integer

        Dim iocaDataLen As Integer

        Dim biiDataBytes() As Byte

        retImgDC = IntPtr.Zero
        biiNumBytesRead = 0
        retImgDC = IntPtr.Zero
        retImgDCwidth = 0
        retImgDCheight = 0


        ' Two-entry palette for bilevel cell data: index 0 is white background and index 1 is the
        ' foreground color.
        ReDim colorTable(1)
        colorTable(0) = RGB(255, 255, 255)
        colorTable(1) = ColorTranslator.ToOle(Color.Black)

        ' Reads the object's overall size, resolution and color from the header. These are the
        ' defaults that IID and ICP fields may later override.
        Call modAFP.AFPread_GetObjectExtents_BII("", afpFileOffset, biiWidth, biiHeight, biiDpiX, biiDpiY, 0, 0, biiNumBytesRead, "", biiColorCode, afpFileNumber)
        foreColor2 = modAFP.AFP_ColorCode2ColorRGB(biiColorCode, 0, 0, 0)
        ' The color named BROWN is drawn in the file state's spot color instead of its standard
        ' RGB value.
        If modAFP.AFP_ColorCode2ColorName(biiColorCode) = "BROWN" Then
            foreColor2 = ColorTranslator.ToOle(AFP2DC_CurrFileState.colorForSpot)
        End If
        colorTable(1) = foreColor2

        retImgDC = modDC.hDC_Create(biiWidth, biiHeight, 24, RGB(255, 255, 255), True)
        ' The background fill doubles as the transparency key for the caller. A white foreground
        ' would be lost against a white key, so mid-gray (127,127,127) is used in that case.
        ' Otherwise white is the key.
        If foreColor2 = RGB(255, 255, 255) Then
            colorToMakeTransparent = RGB(127, 127, 127)
            Call modDC.hDC_Clear(retImgDC, colorToMakeTransparent)
        Else
            colorToMakeTransparent = RGB(255, 255, 255)
            Call modDC.hDC_Clear(retImgDC, colorToMakeTransparent)
        End If

        ReDim biiDataBytes(0)

        ' Walks the structured fields one by one. After each field the offset moves ahead by
        ' recLen, until EII is seen or the file end is passed.
        Do
            If afpFileOffset > afpFileSize Then Exit Do
            Call modAFP.AFPfile_ReadField("", afpFileOffset, recType, recLen, afpFileNumber, False)


            Select Case recType
                Case &HD3A97B 'EII
                    GoTo done

                Case &HD3A67B 'IID
                    ' Each data-bearing field is read into a buffer sized exactly to its length
                    ' before parsing.
                    ReDim biiDataBytes(recLen - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, biiDataBytes)
                    ' The IID can replace the resolution, the default cell size and the color. Its
                    ' color goes straight into palette entry 1, without the BROWN substitution
                    ' done for the header color.
                    Call modAFP.AFP_GetIIDinfo_Bytes(biiDataBytes, 0, 0, biiDpiX, biiDpiY, cellSizeX, cellSizeY, biiColorCode)
                    foreColor2 = modAFP.AFP_ColorCode2ColorRGB(biiColorCode, 0, 0, 0)
                    colorTable(1) = foreColor2

                Case &HD3A77B 'IOC
                    ReDim biiDataBytes(recLen - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, biiDataBytes)
                    Call modAFP.AFP_GetIOCinfo_Bytes(biiDataBytes, iocaXpos, iocaYpos, iocaAreaXrot, 0)


                Case &HD3AC7B 'ICP
                    ReDim biiDataBytes(recLen - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, biiDataBytes)
                    ' ICP gives the cell position in the image plus the cell size and fill size.
                    ' Only the latest ICP is used by the next IRD.
                    Call modAFP.AFP_GetICPinfo_Bytes(biiDataBytes, recLen, icpXpos, icpYpos, iocaWidth, iocaHeight, fillWidth, fillHeight)
                    cellXpos = icpXpos
                    cellYpos = icpYpos
                Case &HD3EE7B 'IRD
                    ' A size of 65535 means "use the default". It becomes the IID cell size when
                    ' one was given, otherwise the full image size. A size of 0 also becomes the
                    ' full image size. Example: width 65535 with no IID cell size and a 1728-pixel
                    ' image resolves to 1728.
                    If iocaWidth = 65535 Then
                        If cellSizeX <> 0 Then
                            iocaWidth = cellSizeX
                        Else
                            iocaWidth = biiWidth
                        End If
                    ElseIf iocaWidth = 0 Then
                        iocaWidth = biiWidth
                    End If
                    If iocaHeight = 65535 Then
                        If cellSizeY <> 0 Then
                            iocaHeight = cellSizeY
                        Else
                            iocaHeight = biiHeight
                        End If
                    ElseIf iocaHeight = 0 Then
                        iocaHeight = biiHeight
                    End If
                    ' Fill area defaults to the cell itself, so a single cell is drawn once with
                    ' no tiling.
                    If fillWidth = 65535 Or fillWidth = 0 Then fillWidth = iocaWidth
                    If fillHeight = 65535 Or fillHeight = 0 Then fillHeight = iocaHeight
                    ' Gathers this IRD and the raster fields after it into one buffer. iocaDataLen
                    ' returns the total bytes they span.
                    Call modAFP.AFP_GetBlockOfFields_Bytes("", afpFileOffset, biiDataBytes, recLen, 0, iocaDataLen, afpFileNumber)

                    ' Draws the cell at its ICP position. When the fill area is larger than the
                    ' cell, the cell pattern repeats to cover it.
                    Call AFP2DC_DrawTiledImage(biiDataBytes, recLen, iocaWidth, iocaHeight, fillWidth, fillHeight, retImgDC, cellXpos, cellYpos, colorTable, False)
                    ' Replacing recLen with the gathered length makes the advance below skip every
                    ' raster field just consumed, not only the first.
                    recLen = iocaDataLen

            End Select
            afpFileOffset = afpFileOffset + recLen
        Loop
done:
        ' Steps past the EII itself, so the caller resumes at the next field after the image.
        afpFileOffset = afpFileOffset + recLen
        retImgDCwidth = biiWidth
        retImgDCheight = biiHeight
        retImgDCdpiX = biiDpiX
        retImgDCdpiY = biiDpiY
        retImgXpos = iocaXpos
        retImgYpos = iocaYpos
        retAreaXrot = iocaAreaXrot

        AFP2DC_DrawBII = True

    End Function


    ''' <summary>
    ''' Decodes an IOCA image (BIM) tile by tile and band by band onto a source-resolution DC. It
    ''' rotates that DC in 90-degree steps and scales it into a new DC at the object area size. The
    ''' caller receives that DC and must destroy it.
    ''' </summary>
    Public Function AFP2DC_DrawBIM(afpFileNumber As Long, ByRef afpFileOffset As Long, afpFileSize As Long, ByRef retImgDC As IntPtr,
                                  ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer,
                                  ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer,
                                  ByRef bimNumBytesRead As Integer, ByRef colorToMakeTransparent As Integer) As Boolean
        'Print image to DC
        bimNumBytesRead = 0
        retImgDC = IntPtr.Zero
        retImgDCwidth = 0
        retImgDCheight = 0

        Dim maxImagePixels As Integer
        ' Upper bound on pixel count handed to every resize call below, so scaled images stay
        ' within this many pixels.
        maxImagePixels = 47624000

        Dim fileOffset As Long
        Dim bimNumBytesRead1 As Integer
        fileOffset = afpFileOffset
        bimNumBytesRead1 = 0


        Dim bimXpos As Integer
        Dim bimYpos As Integer
        Dim bimXrot As Integer
        Dim bimYrot As Integer
        Dim bimWidth As Integer
        Dim bimHeight As Integer
        Dim bimOrOverlayRotation As Integer
        Dim bimDPXIy As Integer

        Dim iocaDerivedSrcWidth As Integer
        Dim iocaDerivedSrcHeight As Integer
        Dim iocaDerivedSrcDPXIx As Integer
        Dim iocaDerivedSrcDPXIy As Integer
        Dim bimForeColorB As Integer

        Dim biiWidth As Integer
        Dim biiHeight As Integer
        Dim dpxiX As Integer
        Dim dpxiY As Integer

        Dim ipdWidth As Integer
        Dim ipdHeight As Integer
        Dim ipdDPXIx As Integer
        Dim ipdDPXIy As Integer

        Dim twipsPerPixelX As Integer
        Dim twipsPerPixelY As Integer

        Dim bimColorType As String
        Dim bimColorByte As Byte
        Dim bimNumTiles As Integer
        Dim firstBandDataBytes() As Byte
        Dim bimImageCompression As Byte
        Dim firstTileBands As Integer

        Dim tileDPXIx As Integer
        Dim tileDPXIy As Integer
        Dim tileXpos As Integer
        Dim tileYpos As Integer
        Dim tileWidth As Integer
        Dim tileHeight As Integer
        Dim tileScanLen As Integer
        Dim tileNumBands As Integer

        Dim retDoProcessEmptyTiles2 As Boolean
        Dim retDoProcess As Boolean
        Dim tileDataByte As Byte
        Dim tileDataByte2 As Byte
        Dim lastRetDoProcess2 As Boolean

        Dim bimOrOverlayDefault As Integer
        Dim firstTileRow As Integer
        Dim lastTileRow As Integer
        Dim firstBand As Integer
        Dim lastBand As Integer
        Dim tileScanDataLen As Integer
        Dim tileBandDataBytes() As Byte
        Dim tileDataOffset As Integer

        Dim room4em As IntPtr
        Dim tilesHdc As IntPtr
        Dim bandSrcHdc As IntPtr
        Dim bandDestHdc As IntPtr
        Dim loopTileRowCnt As Integer
        Dim loopBand2 As Integer
        Dim rotatedHdc As IntPtr
        Dim roomW As Integer
        Dim roomH As Integer

        twipsPerPixelX = 0
        twipsPerPixelY = 0

        ' Display twips per pixel are passed on to the band drawer.
        Call modDC.Display_GetInfo(0, 0, twipsPerPixelX, twipsPerPixelY, 0)

        bimColorType = "K"
        bimColorByte = 32

        Call modAFP.AFPread_GetObjectInfo_BIM("", afpFileOffset, biiWidth, biiHeight, dpxiX, dpxiY, bimXpos, bimYpos, bimXrot, bimYrot, bimWidth, bimHeight,
                                              bimOrOverlayRotation, bimDPXIy, iocaDerivedSrcWidth, iocaDerivedSrcHeight, iocaDerivedSrcDPXIx, iocaDerivedSrcDPXIy,
                                              bimForeColorB, bimColorByte, bimNumTiles, bimNumBytesRead1, "", afpFileNumber, 0, False)
        ' Image size and resolution from the image segment, if present, take priority over the
        ' values derived from the BIM header.
        Call modAFP.AFPread_GetObjectInfo_ISP("", afpFileOffset, ipdWidth, ipdHeight, ipdDPXIx, ipdDPXIy, afpFileNumber)
        ReDim firstBandDataBytes(0)
        ' With no resolution from either source, the first tile is examined. For compression codes
        ' 131 and 13, the size and resolution are read from the first band's image data.
        If ipdDPXIx = 0 And dpxiX = 0 Then
            If bimNumTiles = 0 Then
                Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 0, 0, 0, 0, 0, firstTileBands, 0, bimImageCompression, False, False, 0, False, afpFileNumber)
            Else
                Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 1, 0, 0, 0, 0, firstTileBands, 0, bimImageCompression, False, False, 0, False, afpFileNumber)
            End If
            If bimImageCompression = 131 OrElse bimImageCompression = 13 Then
                Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, 1, 0, False, 0, 0, firstBandDataBytes, 0, False, False, False, afpFileNumber, 0, 0, True)
                Call modAFP.IOCA_GetImageSizeFromIPDimageData(firstBandDataBytes, ipdWidth, ipdHeight, ipdDPXIx, ipdDPXIy)
            End If
        End If

        ' Nonzero image-segment values override the derived source values. Object resolution falls
        ' back to the source resolution.
        If ipdWidth <> 0 Then iocaDerivedSrcWidth = ipdWidth
        If ipdHeight <> 0 Then iocaDerivedSrcHeight = ipdHeight
        If ipdDPXIx <> 0 Then iocaDerivedSrcDPXIx = ipdDPXIx
        If ipdDPXIy <> 0 Then iocaDerivedSrcDPXIy = ipdDPXIy
        If dpxiX = 0 Then dpxiX = iocaDerivedSrcDPXIx
        If dpxiY = 0 Then dpxiY = iocaDerivedSrcDPXIy

        ' avoid exceedingly-large images
        If dpxiX > iocaDerivedSrcDPXIx Or dpxiY > iocaDerivedSrcDPXIy Then
            biiWidth = CInt(biiWidth * (iocaDerivedSrcDPXIx / dpxiX))
            dpxiX = iocaDerivedSrcDPXIx

            biiHeight = CInt(biiHeight * (iocaDerivedSrcDPXIy / dpxiY))
            dpxiY = iocaDerivedSrcDPXIy
        End If
        ' Tiles keep the resolution set before the scale-to-resolution step.
        tileDPXIx = dpxiX
        tileDPXIy = dpxiY

        ' scale-to-resolution (upscale to output resolution)
        Call modDC.Image_ScaleSizeAndResolution(biiWidth, biiHeight, dpxiX, dpxiY, maxImagePixels, biiWidth, biiHeight, dpxiX, dpxiY, 0, 0, 0, 0)
        Call modDC.Image_ScaleSizeAndResolution(iocaDerivedSrcWidth, iocaDerivedSrcHeight, iocaDerivedSrcDPXIx, iocaDerivedSrcDPXIy, maxImagePixels, iocaDerivedSrcWidth, iocaDerivedSrcHeight, iocaDerivedSrcDPXIx, iocaDerivedSrcDPXIy, 0, 0, 0, 0)
        ' -1 means no transparent color unless a bilevel white-foreground band sets one below.
        colorToMakeTransparent = -1

        lastRetDoProcess2 = False
        bimOrOverlayDefault = 0
        firstTileRow = 0
        lastTileRow = 0
        ' Tiles are numbered from 1. An untiled image runs the loop once with index 0, and bands
        ' use the same scheme.
        If bimNumTiles > 0 Then
            firstTileRow = 1
            lastTileRow = bimNumTiles
        End If
        firstBand = 0
        lastBand = 0

        ReDim tileBandDataBytes(0)
        tileDataOffset = 0

        ' room4em receives the final image at object size. tilesHdc collects all tiles at source
        ' size.
        room4em = modDC.hDC_Create(biiWidth, biiHeight, 24, RGB(255, 255, 255), True)
        tilesHdc = modDC.hDC_Create(iocaDerivedSrcWidth, iocaDerivedSrcHeight, 24, RGB(255, 255, 255), True)
        For loopTileRowCnt = firstTileRow To lastTileRow
            Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, loopTileRowCnt,
                                             tileXpos, tileYpos, tileWidth, tileHeight, tileNumBands, tileScanLen, tileDataByte,
                                             retDoProcess, retDoProcessEmptyTiles2, tileDataByte2, lastRetDoProcess2, afpFileNumber)
            ' A tile with no stated size covers the whole source image. A scan length of 0 is
            ' treated as 1.
            If tileWidth = 0 Then tileWidth = iocaDerivedSrcWidth
            If tileHeight = 0 Then tileHeight = iocaDerivedSrcHeight
            If tileScanLen = 0 Then tileScanLen = 1

            ' Fresh DCs are made for each tile and destroyed at the end of that tile.
            bandSrcHdc = modDC.hDC_Create(tileWidth, tileHeight, 24, RGB(255, 255, 255), True)
            bandDestHdc = modDC.hDC_Create(tileWidth, tileHeight, 24, RGB(255, 255, 255), True)

            ' Loop Bands
            firstBand = 0
            lastBand = 0
            If tileNumBands > 0 Then
                firstBand = 1
                lastBand = tileNumBands
            End If
            For loopBand2 = firstBand To lastBand
                Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, loopTileRowCnt, loopBand2, False,
                                                            tileScanDataLen, tileDataOffset, tileBandDataBytes, 0, False, False,
                                                            False, afpFileNumber, 0, 0, True)

                Call modDC.Image_ScaleSizeAndResolution(tileWidth, tileHeight, tileDPXIx, tileDPXIy, maxImagePixels, tileWidth, tileHeight, tileDPXIx, tileDPXIy, 0, 0, 0, 0)

                ' Bilevel data with a white foreground uses mid-gray as the background and
                ' transparency key, the same rule as in the BII path.
                If tileScanLen = 1 And bimForeColorB = RGB(255, 255, 255) Then
                    colorToMakeTransparent = RGB(127, 127, 127)
                    Call modDC.hDC_Clear(bandDestHdc, colorToMakeTransparent)
                Else
                    Call modDC.hDC_Clear(bandDestHdc, RGB(255, 255, 255))
                End If

                ' With data type 4 and more than one band, bands 1 to 4 are drawn as cyan,
                ' magenta, yellow and black. Their AND combination below mixes them subtractively.
                If tileDataByte2 = 4 Then
                    If lastBand > firstBand Then
                        If loopBand2 = firstBand + 0 Then
                            bimColorType = "C"
                            bimForeColorB = RGB(0, 205, 255)
                        End If
                        If loopBand2 = firstBand + 1 Then
                            bimColorType = "M"
                            bimForeColorB = RGB(255, 40, 210)
                        End If
                        If loopBand2 = firstBand + 2 Then
                            bimColorType = "Y"
                            bimForeColorB = RGB(255, 255, 40)
                        End If
                        If loopBand2 = firstBand + 3 Then
                            bimColorType = "K"
                            bimForeColorB = 0
                        End If
                    End If
                End If


                ' Bands with no scan length of their own use the tile's scan length.
                If tileScanDataLen = 0 Then
                    tileScanDataLen = tileScanLen
                End If
                ' Decodes this band's bytes into bandDestHdc in the band's color.
                Call AFP2DC_DrawBIM_DrawBytes(bandDestHdc, tileWidth + bimOrOverlayDefault, tileHeight, tileScanDataLen, tileDataByte, retDoProcess, retDoProcessEmptyTiles2, tileDataOffset, tileBandDataBytes, bimForeColorB, twipsPerPixelX, twipsPerPixelY, bimColorType, tileDataByte2, lastRetDoProcess2)

                ' Transfer the tile band to the tile itself.
                Call modDC.hDC_CopySection_InTiles(bandDestHdc, bandSrcHdc, 0, 0, -1, -1, 0, 0, -1, -1, True, True, SRCAND, -1)


            Next loopBand2
            ' Pastes the finished tile into the source image at its tile position. SRCAND keeps
            ' the darker pixel where content overlaps.
            Call modDC.hDC_CopySection_InTiles(bandSrcHdc, tilesHdc, 0, 0, tileWidth - 1, tileHeight - 1, tileXpos, tileYpos, iocaDerivedSrcWidth, iocaDerivedSrcHeight, False, True, SRCAND, -1)
            Call modDC.hDC_Destroy(bandSrcHdc)
            Call modDC.hDC_Destroy(bandDestHdc)
        Next loopTileRowCnt


        ' transpose (rotate) in 90 degree units
        Call modDC.hDC_RotateOntoNewDC_MOD90(tilesHdc, iocaDerivedSrcWidth, iocaDerivedSrcHeight,
                                           bimOrOverlayRotation, rotatedHdc, roomW, roomH, 24)
        Call modDC.hDC_Destroy(tilesHdc)
        ' The rotated image is copied into a new white DC of the rotated size. tilesHdc then again
        ' holds the whole source image.
        tilesHdc = modDC.hDC_Create(roomW, roomH, 24, RGB(255, 255, 255), True)
        Call modDC.hDC_Clear(tilesHdc, RGB(255, 255, 255))
        Call modDC.hDC_CopySection_InTiles(rotatedHdc, tilesHdc, 0, 0, -1, -1, 0, 0, -1, -1, False, True, SRCAND, -1)
        Call modDC.hDC_Destroy(rotatedHdc)
        ' The next call works with the rotated dimensions, not the pre-rotation ones.
        iocaDerivedSrcWidth = roomW
        iocaDerivedSrcHeight = roomH
        ' Scales the source image into room4em at object size and resolution.
        Call AFP2DC_DrawBIM_DrawImageWithMIO(tilesHdc, room4em, iocaDerivedSrcWidth, iocaDerivedSrcHeight,
                             iocaDerivedSrcDPXIx, iocaDerivedSrcDPXIy,
                             biiWidth, biiHeight, dpxiX, dpxiY,
                             bimColorByte, bimWidth, bimHeight, -1)
        Call modDC.hDC_Destroy(tilesHdc)
        ' Ownership of room4em passes to the caller. Every other DC made here has already been
        ' destroyed.
        retImgDC = room4em
        retImgDCwidth = biiWidth
        retImgDCheight = biiHeight
        retImgDCdpiX = dpxiX
        retImgDCdpiY = dpxiY
        retImgXpos = bimXpos
        retImgYpos = bimYpos
        retAreaXrot = bimXrot

        bimNumBytesRead = bimNumBytesRead1
        AFP2DC_DrawBIM = True
        Exit Function


    End Function

    ''' <summary>
    ''' Draws the data object at afpFileOffset onto the page DC: an IOCA image (BIM), an IM image
    ''' (BII), graphics (BGR), a bar code (BBC) or an object container (BOC). Each is decoded onto
    ''' its own DC and pasted at its object area position, scaled from the page units to the DC
    ''' resolution. afpFileOffset moves past the object and retBytesRead gives its length. An
    ''' object included by an IOB passes the IOB's object name (not used in drawing) and rotation,
    ''' which turns the decoded object clockwise in steps of 90 degrees.
    ''' </summary>
    Public Sub AFP2DC_DoBIMorBIIorBGRorBBC(afpFileName As String, pageDC As IntPtr, afpFileNumber As Long, ByRef afpFileOffset As Long, afpFieldType As Integer, afpFileSize As Long, pgdDPIx As Integer, pgdDPIy As Integer, dcDPIx As Integer, dcDPIy As Integer, ByRef retBytesRead As Integer, Optional iobOffsetX As Integer = 0, Optional iobOffsetY As Integer = 0, Optional objName As String = "", Optional objRotation As Integer = 0)
        ' IM images (BII) go to a separate routine. objName and objRotation are not passed on for
        ' them.
        If afpFieldType = &HD3A87B Then
            AFP2DC_DoBII(afpFileName, pageDC, afpFileNumber, afpFileOffset, afpFieldType, afpFileSize, pgdDPIx, pgdDPIy, dcDPIx, dcDPIy, retBytesRead, iobOffsetX, iobOffsetY)
            Exit Sub
        End If

        Dim objDC As IntPtr = IntPtr.Zero
        Dim objMaskDC As IntPtr = IntPtr.Zero
        Dim objWidth As Integer, objHeight As Integer, objDPIx As Integer, objDPIy As Integer
        Dim objXpos As Integer, objYpos As Integer, objXrot As Integer
        ' -1 means the object is pasted with no transparent color.
        Dim transColor As Integer = -1
        ' Start offset kept for the fallback advance at the end.
        Dim objStartOffset As Long = afpFileOffset
        retBytesRead = 0

        Select Case afpFieldType
            Case &HD3A8FB 'BIM
                AFP2DC_DrawBIM_v3(afpFileNumber, afpFileOffset, afpFileSize, objDC, objWidth, objHeight, objDPIx, objDPIy, objXpos, objYpos, objXrot, retBytesRead, transColor, objMaskDC)
                ' The BIM mask DC is not used in drawing, so it is freed right away.
                Call modDC.hDC_Destroy(objMaskDC)
            Case &HD3A8BB 'BGR
                AFP2DC_DrawBGR_2(afpFileNumber, afpFileOffset, afpFileSize, objDC, objWidth, objHeight, objDPIx, objDPIy, objXpos, objYpos, objXrot, retBytesRead, transColor)
            Case &HD3A8EB 'BBC
                AFP2DC_DrawBBC(afpFileNumber, afpFileOffset, afpFileSize, objDC, objWidth, objHeight, objDPIx, objDPIy, objXpos, objYpos, objXrot, retBytesRead, False)
                ' Bar codes are pasted with white as the transparent color, so only the bars cover
                ' the page.
                transColor = RGB(255, 255, 255)
            Case &HD3A892 'BOC
                AFP2DC_DrawBOC(afpFileNumber, afpFileOffset, afpFileSize, 0, objDC, objWidth, objHeight, objDPIx, objDPIy, objXpos, objYpos, objXrot, retBytesRead)
        End Select

        If objDC <> IntPtr.Zero And objRotation Mod 360 <> 0 Then
            Dim rotatedDC As IntPtr
            ' objWidth and objHeight are passed as both input and output, so they hold the rotated
            ' size afterwards.
            Call modDC.hDC_RotateOntoNewDC_MOD90(objDC, objWidth, objHeight, objRotation, rotatedDC, objWidth, objHeight, 24)
            Call modDC.hDC_Destroy(objDC)
            objDC = rotatedDC
        End If
        If objDC <> IntPtr.Zero Then
            ' An object with no resolution is assumed to be in page units.
            If objDPIx < 1 Then objDPIx = pgdDPIx
            If objDPIy < 1 Then objDPIy = pgdDPIy
            ' Position converts page units to DC pixels, and the IOB offsets are added as pixels.
            ' Example: x 1440 at 1440 units per inch onto a 300 dpi DC gives 300.
            Dim targetPosH As Integer = CInt(objXpos * dcDPIx / pgdDPIx) + iobOffsetX
            Dim targetPosV As Integer = CInt(objYpos * dcDPIy / pgdDPIy) + iobOffsetY
            ' Size converts from the object's own resolution. Example: 600 pixels at 300 dpi onto
            ' a 600 dpi DC gives 1200.
            Dim targetWidth As Integer = CInt(objWidth * dcDPIx / objDPIx)
            Dim targetHeight As Integer = CInt(objHeight * dcDPIy / objDPIy)
            ' Transparency is requested only when a transparent color was set for this object
            ' type.
            Call modDC.hDC_CopySection_InTiles(objDC, pageDC, 0, 0, objWidth - 1, objHeight - 1, targetPosH, targetPosV, targetWidth, targetHeight, transColor <> -1, True, SRCAND, transColor)
            Call modDC.hDC_Destroy(objDC)
        End If

        ' The drawers move afpFileOffset past the object or report the bytes they read.
        If afpFileOffset <= objStartOffset Then afpFileOffset = objStartOffset + retBytesRead
    End Sub

#End Region


End Class
