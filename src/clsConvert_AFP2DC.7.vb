Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing.drawing2d

Partial Friend Class clsConvert_AFP2DC
   Implements IDisposable

   ''' <summary>
   ''' Every hDC_CopySection_InTiles call here passes this raster operation. With AND, a white
   ''' source pixel (all bits set) leaves the destination unchanged and a darker one darkens it.
   ''' That is why each DC is created white: tiles, layers and rotated copies add up by overlaying
   ''' rather than replacing.
   ''' </summary>
   Private Const SRCAND As Int32 = &H8800C6 'SRCAND operation code (do a bitwise AND of the combination of pixel in the source color and the pixel in the destination color)


   ''' <summary>
   ''' Reads the image object at afpFileOffset and draws its tiles onto one white 24-bit DC at image
   ''' size. It rotates that DC if needed and maps it into a DC of object-area size and resolution,
   ''' doing the same for an optional transparency mask. The resulting handles, size, resolution,
   ''' position and byte count come back through the ByRef parameters. The only return value is
   ''' True. The returned DCs are not destroyed here.
   ''' </summary>
   Public Function AFP2DC_DrawBIM_v3(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, _
                                     ByRef retImgDC As IntPtr, ByRef retImgDCwidth As Int32, ByRef retImgDCheight As Int32, ByRef retImgDCdpiX As Int32, ByRef retImgDCdpiY As Int32, _
                                     ByRef retImgXpos As Int32, ByRef retImgYpos As Int32, ByRef retAreaXrot As Int32, ByRef bimNumBytesRead As Int32, ByRef colorToMakeTransparent As Int32, _
                                     ByRef retTransMaskDC As IntPtr) As Boolean

      ' Image outputs are cleared up front. retTransMaskDC is only assigned when a mask exists, so
      ' without one it keeps whatever the caller passed in.
      bimNumBytesRead = 0
      retImgDC = IntPtr.Zero
      retImgDCwidth = 0
      retImgDCheight = 0

      ' Pixel budget passed to both Image_ScaleSizeAndResolution calls below, which may reduce the
      ' area and image sizes and resolutions to fit it.
      Dim maxImagePixels As Int32 = 17624000

      Dim bimStartPos As Long = afpFileOffset
      Dim totalBytesread As Int32 = 0

      Dim startXPos As Int32
      Dim startYPos As Int32
      Dim areaXrot As Int32
      Dim areaYrot As Int32
      Dim contentXpos As Int32
      Dim contentYpos As Int32
      Dim imgAreaRot As Int32
      Dim mioConstrFract As Int32
      Dim imgSizeX As Int32
      Dim imgSizeY As Int32
      Dim imgResolX As Int32
      Dim imgResolY As Int32
      Dim transparentBG As Int32
      Dim areaXSize As Int32
      Dim areaYSize As Int32
      Dim arearesolX As Int32
      Dim arearesolY As Int32
      Dim ispSizeX As Int32
      Dim ispSizeY As Int32
      Dim ispResolX As Int32
      Dim ispResolY As Int32

      Dim res_HORIZONTAL_new As Int32 = 0
      Dim res_VERTICAL_new As Int32 = 0

      Dim numTiles As Int32
      Dim firstTileNumBands As Int32
      Dim firstTileCompression As Byte

      Dim layerStartXpos As Int32
      Dim layerStartYpos As Int32
      Dim layerSizeX As Int32
      Dim layerSizeY As Int32
      Dim layerBitsPerPixel As Int32
      Dim layerNumBands As Int32
      Dim layerFlag1 As Boolean
      Dim layerFlag2 As Boolean
      Dim layerCompression As Byte
      Dim layerColorSpace As Byte
      Dim bandBitsPerPixel As Int32

      Dim imgDC As IntPtr
      Dim imgDCbasicLayer As IntPtr
      Dim layerTmpDC As IntPtr

      Dim maskBitsPerPixel As Int32
      Dim maskBytesLen As Int32
      Dim maskFormatType As Byte
      Dim maskFlag1 As Boolean
      Dim maskFlag2 As Boolean
      Dim maskFlag3 As Boolean
      Dim maskDC As IntPtr
      Dim maskSizeX As Int32
      Dim maskSizeY As Int32

      Dim bandNum As Int32
      Dim rotatedDC As IntPtr
      Dim rotatedDCwidth As Int32
      Dim rotatedDCheight As Int32

      'screen resolution
      Call Display_GetInfo(0, 0, res_HORIZONTAL_new, res_VERTICAL_new, 0)

      Dim colorSpecification As String = "K"
      ' Mapping type 32 (scale to fit) stays in effect unless the object reader below supplies
      ' another mapping; it later selects the branch in AFP2DC_DrawBIM_DrawImageWithMIO.
      Dim mioType As Byte = 32    'default mapping: scale to fit

      Call modAFP.AFPread_GetObjectInfo_BIM("", afpFileOffset, areaXSize, areaYSize, arearesolX, arearesolY, startXPos, startYPos, areaXrot, areaYrot, contentXpos, contentYpos, _
                                            imgAreaRot, mioConstrFract, imgSizeX, imgSizeY, imgResolX, imgResolY, transparentBG, mioType, numTiles, totalBytesread, _
                                            "", afpFileNumber, 0, False)

      ' Non-zero sizes and resolutions from this image-segment read override the values the object
      ' read produced (see the assignments below).
      Call modAFP.AFPread_GetObjectInfo_ISP("", afpFileOffset, ispSizeX, ispSizeY, ispResolX, ispResolY, afpFileNumber)
      Dim retImgBytes(0) As Byte
      ' Fallback when neither the segment nor the area gave a resolution: inspect the first tile
      ' (index 0 for an untiled image, 1 otherwise). For flat or LZW data, size and resolution are
      ' parsed from the image bytes themselves; that data read always asks for tile 1.
      If ispResolX = 0 And arearesolX = 0 Then
         If numTiles = 0 Then
            Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 0, Nothing, Nothing, Nothing, Nothing, firstTileNumBands, Nothing, firstTileCompression, False, False, Nothing, False, afpFileNumber)
         Else
            Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 1, Nothing, Nothing, Nothing, Nothing, firstTileNumBands, Nothing, firstTileCompression, False, False, Nothing, False, afpFileNumber)
         End If
         If firstTileCompression = &H83 OrElse firstTileCompression = &HD Then   'flat or LZW compressed image data: read the size from the image data
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, 1, 0, False, Nothing, Nothing, retImgBytes, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)
            Call modAFP.IOCA_GetImageSizeFromIPDimageData(retImgBytes, ispSizeX, ispSizeY, ispResolX, ispResolY)
         End If
      End If

      'image-page-segment info:
      'picture XY size
      If ispSizeX <> 0 Then imgSizeX = ispSizeX
      ' The image size and resolution end up preferring segment values, then object values. The
      ' area resolution falls back to the image resolution when the file gave none.
      If ispSizeY <> 0 Then imgSizeY = ispSizeY
      'picture XY resolution
      If ispResolX <> 0 Then imgResolX = ispResolX
      If ispResolY <> 0 Then imgResolY = ispResolY
      'no area resolution given: use the image resolution
      If arearesolX = 0 Then arearesolX = imgResolX
      If arearesolY = 0 Then arearesolY = imgResolY

      'area resolution higher than the image resolution: scale the area down to the image resolution
      If arearesolX > imgResolX Or arearesolY > imgResolY Then
         ' Both axes are rescaled even if only one exceeds. Example: area 1000 px at 600 dpi with
         ' image resolution 300 gives CInt(1000 * 300 / 600) = 500 px at 300 dpi. If the Y area
         ' resolution was below the image's, areaYSize grows by the same formula.
         areaXSize = CInt(areaXSize * (imgResolX / arearesolX))
         arearesolX = imgResolX
         areaYSize = CInt(areaYSize * (imgResolY / arearesolY))
         arearesolY = imgResolY
      End If

      Dim initAreaResolX As Int32 = arearesolX
      Dim initAreaResolY As Int32 = arearesolY
      Call Image_ScaleSizeAndResolution(areaXSize, areaYSize, arearesolX, arearesolY, maxImagePixels, areaXSize, areaYSize, arearesolX, arearesolY, 0, 0, Nothing, Nothing)

      ' The unscaled values are kept because tile, layer and mask sizes in the file are in
      ' original pixels. They are the fallbacks when a tile or mask reports size 0, and the CMYK
      ' flat path compares against them.
      Dim origImgSizeX As Int32 = imgSizeX
      Dim origImgSizeY As Int32 = imgSizeY
      Dim origImgResolX As Int32 = imgResolX
      Dim origImgResolY As Int32 = imgResolY
      Call Image_ScaleSizeAndResolution(imgSizeX, imgSizeY, imgResolX, imgResolY, maxImagePixels, imgSizeX, imgSizeY, imgResolX, imgResolY, 0, 0, Nothing, Nothing)

      ' -1 means no transparent key color. Only the 1-bit branch in the tile loop sets a real
      ' color, which is later passed on as the key for the final mapping.
      colorToMakeTransparent = -1

      Dim layerFlag3 As Boolean = False
      Dim layerWidthAdjust As Int32 = 0
      ' With no tiles both bounds stay 0, so the loop below runs once with tile number 0 and
      ' treats the whole untiled image as a single tile.
      Dim firstTileNum As Int32 = 0
      Dim lastTileNum As Int32 = 0
      If numTiles > 0 Then
         firstTileNum = 1
         lastTileNum = numTiles
      End If

      Dim hasBands As Int32 = 0
      Dim numBands As Int32 = 0

      Dim tileBytes(0) As Byte
      Dim tileBytesLen As Int32 = 0

      'DRAW IMAGE
      Dim imgDstDC As IntPtr = hDC_Create(imgSizeX, imgSizeY, 24, RGB(255, 255, 255), True)    'we only draw unrotated images onto this DC

      Dim maskBytes(0) As Byte
      Dim maskResolX As Int32 = origImgResolX
      Dim maskResolY As Int32 = origImgResolY
      ' Tile 1, band 0 is read with the mask flag set. Any bytes returned are the transparency
      ' mask, held at the original image resolution rather than the scaled one.
      Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, 1, 0, True, maskBitsPerPixel, maskBytesLen, maskBytes, maskFormatType, maskFlag1, maskFlag2, maskFlag3, afpFileNumber, maskSizeX, maskSizeY, True)

      If maskBytesLen > 0 Then
         If maskSizeX = 0 Then maskSizeX = origImgSizeX
         If maskSizeY = 0 Then maskSizeY = origImgSizeY
         maskDC = hDC_Create(maskSizeX, maskSizeY, 24, RGB(255, 255, 255), True)   'create mask DC
         ' The mask is drawn at 1 bit per pixel with color 0 and specification "K" onto its own
         ' white DC. It stays separate from the image until the end, where it is rotated and
         ' mapped like the image.
         Call AFP2DC_DrawBIM_DrawBytes(maskDC, maskSizeX, maskSizeY, 1, maskFormatType, maskFlag1, maskFlag2, maskBytesLen, maskBytes, 0, res_HORIZONTAL_new, res_VERTICAL_new, "K", 0, maskFlag3)
      End If

      'LOOP thru all basic Tiles with layers
      '-------------------------------------
      For basicTileNum As Int32 = firstTileNum To lastTileNum
         ' Each tile reports its own position, size, band count, depth, compression and color
         ' space. Zero sizes fall back to the full original image, and a depth of 0 is treated as
         ' 1 bit.
         Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, basicTileNum, layerStartXpos, layerStartYpos, layerSizeX, layerSizeY, layerNumBands, layerBitsPerPixel, layerCompression, layerFlag1, layerFlag2, layerColorSpace, layerFlag3, afpFileNumber)
         If layerSizeX = 0 Then layerSizeX = origImgSizeX
         If layerSizeY = 0 Then layerSizeY = origImgSizeY
         If layerBitsPerPixel = 0 Then layerBitsPerPixel = 1

         ' The layer DC starts white so that the AND copies below transfer only the drawn pixels.
         imgDCbasicLayer = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)   'create layer DC

         hasBands = 0
         numBands = 0
         If layerNumBands > 0 Then
            hasBands = 1
            numBands = layerNumBands
         End If

         ' Four-band CMYK reads bands 1 to 4 as C, M, Y and K, in that order. Each read overwrites
         ' bandBitsPerPixel, so the K band's value is the one used in the fallback branch.
         If layerColorSpace = 4 And numBands = 4 Then 'CMYK, we have 4 layers
            Dim imgDCLayer(3) As IntPtr
            Dim imgBytesC(0) As Byte   'C
            Dim imgBytesM(0) As Byte   'M
            Dim imgBytesY(0) As Byte   'Y
            Dim imgBytesK(0) As Byte   'K
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 1, False, bandBitsPerPixel, Nothing, imgBytesC, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 2, False, bandBitsPerPixel, Nothing, imgBytesM, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 3, False, bandBitsPerPixel, Nothing, imgBytesY, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 4, False, bandBitsPerPixel, Nothing, imgBytesK, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)

            Dim imgBytesC_CMYK(0) As Byte

            If layerCompression = &HD Then 'if CMYK-LZW
               ' LZW bands are packed into an in-memory CMYK TIFF, decoded by ArrayB_to_Image, and
               ' drawn unscaled straight onto the layer DC without per-band DCs.
               Call TIFwrite_WriteImage_CMYK_LZW_4Layer(imgBytesC_CMYK, Nothing, layerSizeX, layerSizeY, 0, 0, imgBytesC, imgBytesC.Length, imgBytesM, imgBytesM.Length, imgBytesY, imgBytesY.Length, imgBytesK, imgBytesK.Length, False)
               Dim tmpTempImg As Bitmap = Nothing
               Call ArrayB_to_Image(imgBytesC_CMYK, tmpTempImg, 0)
               Call hDC_DrawImageObjectUnscaled(imgDCbasicLayer, tmpTempImg, 0, 0)
               tmpTempImg.Dispose()

            ElseIf layerCompression = &H83 Then 'if CMYK-FLAT
               Dim tmpTempImgC As Bitmap = Nothing
               Dim tmpTempImgM As Bitmap = Nothing
               Dim tmpTempImgY As Bitmap = Nothing
               Dim tmpTempImgK As Bitmap = Nothing
               Dim tmpTmpImg As Bitmap = Nothing
               Dim imgResolModifier As Double = 1.0
               ' Ratio of scaled to original image width, capped at 1. Example: original 8000 px
               ' scaled to 4000 px gives 0.5. Each band bitmap is then resized to
               ' imgSizeX×imgSizeY and its DC is made CInt(layerSize * 0.5).
               imgResolModifier = imgSizeX / origImgSizeX
               If imgResolModifier > 1.0 Then imgResolModifier = 1.0

               Call ArrayB_to_Image(imgBytesC, tmpTempImgC, 0)
               If imgResolModifier < 1.0 Then
                  tmpTmpImg = New Bitmap(tmpTempImgC, imgSizeX, imgSizeY)
                  tmpTempImgC.Dispose()
                  tmpTempImgC = tmpTmpImg
               End If
               tmpTempImgC.SetResolution(res_HORIZONTAL_new, res_VERTICAL_new)
               ' Replacing the band array with a one-byte array drops the decoded band data before
               ' the next band is processed.
               imgBytesC = New Byte(0) {}
               imgDCLayer(0) = hDC_Create(CInt(layerSizeX * imgResolModifier), CInt(layerSizeY * imgResolModifier), 24, RGB(255, 255, 255), False)
               Call hDC_DrawImageObjectUnscaled(imgDCLayer(0), tmpTempImgC, 0, 0) 'color cyan
               tmpTempImgC.Dispose()

               Call ArrayB_to_Image(imgBytesM, tmpTempImgM, 0)
               If imgResolModifier < 1.0 Then
                  tmpTmpImg = New Bitmap(tmpTempImgM, imgSizeX, imgSizeY)
                  tmpTempImgM.Dispose()
                  tmpTempImgM = tmpTmpImg
               End If
               tmpTempImgM.SetResolution(res_HORIZONTAL_new, res_VERTICAL_new)
               imgBytesM = New Byte(0) {}
               imgDCLayer(1) = hDC_Create(CInt(layerSizeX * imgResolModifier), CInt(layerSizeY * imgResolModifier), 24, RGB(255, 255, 255), False)
               Call hDC_DrawImageObjectUnscaled(imgDCLayer(1), tmpTempImgM, 0, 0) 'color magenta
               tmpTempImgM.Dispose()

               Call ArrayB_to_Image(imgBytesY, tmpTempImgY, 0)
               If imgResolModifier < 1.0 Then
                  tmpTmpImg = New Bitmap(tmpTempImgY, imgSizeX, imgSizeY)
                  tmpTempImgY.Dispose()
                  tmpTempImgY = tmpTmpImg
               End If
               tmpTempImgY.SetResolution(res_HORIZONTAL_new, res_VERTICAL_new)
               imgBytesY = New Byte(0) {}
               imgDCLayer(2) = hDC_Create(CInt(layerSizeX * imgResolModifier), CInt(layerSizeY * imgResolModifier), 24, RGB(255, 255, 255), False)
               Call hDC_DrawImageObjectUnscaled(imgDCLayer(2), tmpTempImgY, 0, 0) 'color yellow
               tmpTempImgY.Dispose()

               Call ArrayB_to_Image(imgBytesK, tmpTempImgK, 0)
               If imgResolModifier < 1.0 Then
                  tmpTmpImg = New Bitmap(tmpTempImgK, imgSizeX, imgSizeY)
                  tmpTempImgK.Dispose()
                  tmpTempImgK = tmpTmpImg
               End If
               tmpTempImgK.SetResolution(res_HORIZONTAL_new, res_VERTICAL_new)
               imgBytesK = New Byte(0) {}
               imgDCLayer(3) = hDC_Create(CInt(layerSizeX * imgResolModifier), CInt(layerSizeY * imgResolModifier), 24, RGB(255, 255, 255), False)
               Call hDC_DrawImageObjectUnscaled(imgDCLayer(3), tmpTempImgK, 0, 0) 'color black
               tmpTempImgK.Dispose()

               ' The white layer DC is destroyed before hDC_Combine4CMYK, which receives
               ' imgDCbasicLayer as the handle for the combined color layer that the placement
               ' copy below uses.
               Call hDC_Destroy(imgDCbasicLayer)

               ' The layer dimensions are reduced to match the band DCs, so the combine call and
               ' the later placement copy use the scaled size. Example: 8000 × 0.5 = 4000.
               layerSizeX = CInt(layerSizeX * imgResolModifier)
               layerSizeY = CInt(layerSizeY * imgResolModifier)

               'Create color layer by combining single layers
               Call hDC_Combine4CMYK(imgDCLayer(0), imgDCLayer(1), imgDCLayer(2), imgDCLayer(3), layerSizeX, layerSizeY, imgDCbasicLayer, False, AFP2DC_ColorContext_CMYK, AFP2DC_ColorContext_RGB)

               colorToMakeTransparent = -1
               If imgResolModifier < 1.0 Then
                  If Not IsNothing(tmpTmpImg) Then tmpTmpImg.Dispose()
               End If

            Else
               ' For other compressions, each band is drawn onto its own white DC with its ink
               ' color (cyan 0,255,255; magenta 255,0,255; yellow 255,255,0; black 0,0,0) and
               ' color letter, before the four are combined.
               imgDCLayer(0) = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)
               imgDCLayer(1) = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)
               imgDCLayer(2) = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)
               imgDCLayer(3) = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)

               Call AFP2DC_DrawBIM_DrawBytes(imgDCLayer(0), layerSizeX, layerSizeY, bandBitsPerPixel, layerCompression, layerFlag1, layerFlag2, imgBytesC.Length, imgBytesC, RGB(0, 255, 255), res_HORIZONTAL_new, res_VERTICAL_new, "C", layerColorSpace, layerFlag3)
               Call AFP2DC_DrawBIM_DrawBytes(imgDCLayer(1), layerSizeX, layerSizeY, bandBitsPerPixel, layerCompression, layerFlag1, layerFlag2, imgBytesM.Length, imgBytesM, RGB(255, 0, 255), res_HORIZONTAL_new, res_VERTICAL_new, "M", layerColorSpace, layerFlag3)
               Call AFP2DC_DrawBIM_DrawBytes(imgDCLayer(2), layerSizeX, layerSizeY, bandBitsPerPixel, layerCompression, layerFlag1, layerFlag2, imgBytesY.Length, imgBytesY, RGB(255, 255, 0), res_HORIZONTAL_new, res_VERTICAL_new, "Y", layerColorSpace, layerFlag3)
               Call AFP2DC_DrawBIM_DrawBytes(imgDCLayer(3), layerSizeX, layerSizeY, bandBitsPerPixel, layerCompression, layerFlag1, layerFlag2, imgBytesK.Length, imgBytesK, RGB(0, 0, 0), res_HORIZONTAL_new, res_VERTICAL_new, "K", layerColorSpace, layerFlag3)

               Call hDC_Destroy(imgDCbasicLayer)

               'Create color layer by combining single layers
               Call hDC_Combine4CMYK(imgDCLayer(0), imgDCLayer(1), imgDCLayer(2), imgDCLayer(3), layerSizeX, layerSizeY, imgDCbasicLayer, False, AFP2DC_ColorContext_CMYK, AFP2DC_ColorContext_RGB)

               'Dispose Surrogate Layer DC's
               Call hDC_Destroy(imgDCLayer(0)) 'dispose Cyan layer DC
               Call hDC_Destroy(imgDCLayer(1)) 'dispose Magenta layer DC
               Call hDC_Destroy(imgDCLayer(2)) 'dispose Yellow layer DC
               Call hDC_Destroy(imgDCLayer(3)) 'dispose Black layer DC

               'CMYK image is never made transparent
               colorToMakeTransparent = -1
               Call hDC_Clear(layerTmpDC, colorToMakeTransparent)
            End If

         ElseIf layerColorSpace = 4 And numBands <= 1 Then 'CMYK in a single layer
            Dim imgBytes(0) As Byte

            ' Band 0 requests the tile's whole data rather than a single band.
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 0, False, bandBitsPerPixel, Nothing, imgBytes, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)

            If layerCompression = &HD Then 'if CMYK-LZW
               Dim imgBytesC_CMYK(0) As Byte
               ' Single-layer CMYK LZW data is wrapped in a TIFF so it can be decoded as a bitmap.
               ' Flat data is handed to ArrayB_to_Image directly.
               Call TIFwrite_WriteImage_CMYK_LZW_1Layer(imgBytesC_CMYK, Nothing, layerSizeX, layerSizeY, 0, 0, imgBytes, imgBytes.Length)
               Dim tempImg As Bitmap = Nothing
               Call ArrayB_to_Image(imgBytesC_CMYK, tempImg, 0)
               Call hDC_DrawImageObjectUnscaled(imgDCbasicLayer, tempImg, 0, 0)
               tempImg.Dispose()

            ElseIf layerCompression = &H83 Then 'if CMYK-FLAT
               Dim tempImg As Bitmap = Nothing
               Call ArrayB_to_Image(imgBytes, tempImg, 0)
               Call hDC_DrawImageObjectUnscaled(imgDCbasicLayer, tempImg, 0, 0)
               tempImg.Dispose()

            End If

         ElseIf layerBitsPerPixel = 24 And layerCompression = 13 Then 'RGB-LZW
            Dim imgBytes(0) As Byte
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, 0, False, bandBitsPerPixel, Nothing, imgBytes, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)
            Dim imgBytesRGB(0) As Byte
            ' 24-bit tiles with compression 13 (the same value as &HD above) take this path: they
            ' are wrapped into an RGB TIFF, decoded, and drawn unscaled onto the layer.
            Call TIFwrite_WriteImage_24bitRGB_LZW_1Layer(imgBytesRGB, Nothing, layerSizeX, layerSizeY, 0, 0, imgBytes, imgBytes.Length, 1)
            Dim tempImg As Bitmap = Nothing
            Call ArrayB_to_Image(imgBytesRGB, tempImg, 0)
            Call hDC_DrawImageObjectUnscaled(imgDCbasicLayer, tempImg, 0, 0)
            tempImg.Dispose()

         Else 'not CMYK, only standard single layer color
            layerTmpDC = hDC_Create(layerSizeX, layerSizeY, 24, RGB(255, 255, 255), True)

            ' bandNum is never assigned and so stays 0, which requests the whole tile's data. The
            ' byte count also comes back in tileBytesLen.
            Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, basicTileNum, bandNum, False, bandBitsPerPixel, tileBytesLen, tileBytes, Nothing, False, False, False, afpFileNumber, Nothing, Nothing, True)

            If layerBitsPerPixel = 1 Then
               ' In 1-bit images the background is pre-filled with a key color that differs from
               ' transparentBG. It is gray when transparentBG is white and white otherwise, so
               ' unset pixels stay distinguishable from drawn ones. The same color later becomes
               ' the transparent color for the final mapping.
               If transparentBG = RGB(255, 255, 255) Then
                  colorToMakeTransparent = RGB(127, 127, 127)
                  Call hDC_Clear(layerTmpDC, colorToMakeTransparent)
               Else
                  colorToMakeTransparent = RGB(255, 255, 255)
                  Call hDC_Clear(layerTmpDC, colorToMakeTransparent)
               End If
               Call hDC_Clear(layerTmpDC, colorToMakeTransparent)
            Else
               Call hDC_Clear(layerTmpDC, RGB(255, 255, 255))
            End If

            ' When the band reports no depth, the tile's depth is used, which is at least 1 after
            ' the fallback above.
            If bandBitsPerPixel = 0 Then bandBitsPerPixel = layerBitsPerPixel
            ' Pixels are drawn in transparentBG as the color. layerWidthAdjust is 0, so the full
            ' layer width is used.
            Call AFP2DC_DrawBIM_DrawBytes(layerTmpDC, layerSizeX + layerWidthAdjust, layerSizeY, bandBitsPerPixel, layerCompression, layerFlag1, layerFlag2, tileBytesLen, tileBytes, transparentBG, res_HORIZONTAL_new, res_VERTICAL_new, colorSpecification, layerColorSpace, layerFlag3)
            ' The AND onto the white layer DC leaves exactly the tile's pixels, including any
            ' key-color background.
            Call hDC_CopySection_InTiles(layerTmpDC, imgDCbasicLayer, 0, 0, -1, -1, 0, 0, -1, -1, True, True, SRCAND, -1)

         End If 'color=CMYK?

         ' The layer is placed at its own start position inside the unrotated image DC.
         ' Overlapping tiles combine by AND, so the darker pixel wins.
         Call hDC_CopySection_InTiles(imgDCbasicLayer, imgDstDC, 0, 0, layerSizeX - 1, layerSizeY - 1, layerStartXpos, layerStartYpos, imgSizeX, imgSizeY, False, True, SRCAND, -1)

         'Dispose Layer's DC
         Call hDC_Destroy(imgDCbasicLayer)
         ' Both layer DCs are released every iteration, so each tile starts from fresh DCs.
         Call hDC_Destroy(layerTmpDC)

      Next 'next tile to render

      'ROTATION BY 0, 90, 180 or 270 degrees
      'All tiles are accumulated onto an unrotated DC. Then the unrotated DC is copied onto a rotated DC,
      'and the rotated image is copied onto the final DC.

      If imgAreaRot <> 0 Then
         ' Rotation happens once, after all tiles are accumulated. The width and height reported
         ' by the rotate call replace imgSizeX and imgSizeY, so the mapping below uses the rotated
         ' dimensions.
         Call hDC_RotateOntoNewDC_MOD90(imgDstDC, imgSizeX, imgSizeY, imgAreaRot, rotatedDC, rotatedDCwidth, rotatedDCheight, 24)
         Call hDC_Destroy(imgDstDC)
         imgDstDC = hDC_Create(rotatedDCwidth, rotatedDCheight, 24, RGB(255, 255, 255), True)
         Call hDC_Clear(imgDstDC, RGB(255, 255, 255))
         Call hDC_CopySection_InTiles(rotatedDC, imgDstDC, 0, 0, -1, -1, 0, 0, -1, -1, False, True, SRCAND, -1)
         Call hDC_Destroy(rotatedDC)
         imgSizeX = rotatedDCwidth
         imgSizeY = rotatedDCheight

         'Create the DC that receives the rotated image in area size and resolution
         imgDC = hDC_Create(areaXSize, areaYSize, 24, RGB(255, 255, 255), True)

         ' On the rotated path the key color is not passed (-1), so this mapping applies no
         ' transparency to the image.
         Call AFP2DC_DrawBIM_DrawImageWithMIO(imgDstDC, imgDC, imgSizeX, imgSizeY, imgResolX, imgResolY, areaXSize, areaYSize, arearesolX, arearesolY, mioType, contentXpos, contentYpos, -1)

         Call hDC_Destroy(imgDstDC)

         'mask
         If maskDC <> IntPtr.Zero Then
            ' The mask is rotated by the same angle as the image but at 1 bit depth, and then
            ' copied onto a fresh white 24-bit DC by AND.
            Call hDC_RotateOntoNewDC_MOD90(maskDC, maskSizeX, maskSizeY, imgAreaRot, rotatedDC, rotatedDCwidth, rotatedDCheight, 1)
            Call hDC_Destroy(maskDC)
            maskDC = hDC_Create(rotatedDCwidth, rotatedDCheight, 24, RGB(255, 255, 255), True)
            Call hDC_Clear(maskDC, RGB(255, 255, 255))
            Call hDC_CopySection_InTiles(rotatedDC, maskDC, 0, 0, -1, -1, 0, 0, -1, -1, False, True, SRCAND, -1)
            Call hDC_Destroy(rotatedDC)
            maskSizeX = rotatedDCwidth
            maskSizeY = rotatedDCheight

            ' The mask is mapped into a DC of the same area size with the same mapping type and
            ' content offset as the image, so both line up. Its source resolution is the original
            ' image resolution.
            retTransMaskDC = hDC_Create(areaXSize, areaYSize, 24, RGB(255, 255, 255), True)
            Call AFP2DC_DrawBIM_DrawImageWithMIO(maskDC, retTransMaskDC, maskSizeX, maskSizeY, maskResolX, maskResolY, areaXSize, areaYSize, arearesolX, arearesolY, mioType, contentXpos, contentYpos, -1) 'Draw mask with MIO

            Call hDC_Destroy(maskDC)

         End If

      Else
         ' Pass-through when size and X resolution already match the area. imgDstDC itself becomes
         ' the result and is not destroyed, and the mask DC is handed over the same way.
         If imgSizeX = areaXSize And imgSizeY = areaYSize And imgResolX = arearesolX Then
            imgDC = imgDstDC 'If the image size and resolution are the same, then simply pass on the already drawn combination of all tiles
            If maskDC <> IntPtr.Zero Then retTransMaskDC = maskDC 'If mask image is present then return that too

         Else

            'Create the DC that receives the image in area size and resolution
            imgDC = hDC_Create(areaXSize, areaYSize, 24, colorToMakeTransparent, True)

            ' The destination was created in the key color, so any area not covered by the image
            ' carries the transparent color. The same color is passed to the copy.
            Call AFP2DC_DrawBIM_DrawImageWithMIO(imgDstDC, imgDC, imgSizeX, imgSizeY, imgResolX, imgResolY, areaXSize, areaYSize, arearesolX, arearesolY, mioType, contentXpos, contentYpos, colorToMakeTransparent)
            Call hDC_Destroy(imgDstDC)

            If maskDC <> IntPtr.Zero Then
               retTransMaskDC = hDC_Create(areaXSize, areaYSize, 24, RGB(255, 255, 255), True)
               ' The mask is mapped with no key color and is destroyed after copying. Only the
               ' mapped copy is returned.
               Call AFP2DC_DrawBIM_DrawImageWithMIO(maskDC, retTransMaskDC, maskSizeX, maskSizeY, maskResolX, maskResolY, areaXSize, areaYSize, arearesolX, arearesolY, mioType, contentXpos, contentYpos, -1)
               Call hDC_Destroy(maskDC)
            End If
         End If
      End If


      'return value(s)
      retImgDC = imgDC
      ' The returned size and resolution are those of the object area, after the pixel-budget
      ' scaling, not those of the image.
      retImgDCwidth = areaXSize
      retImgDCheight = areaYSize
      retImgDCdpiX = arearesolX
      retImgDCdpiY = arearesolY
      retImgXpos = startXPos
      retImgYpos = startYPos
      retAreaXrot = areaXrot

      ' The byte count comes only from the object read at the start; the tile, band and mask reads
      ' do not add to it.
      bimNumBytesRead = totalBytesread

      Return True

   End Function

   ''' <summary>
   ''' Copies srcDC into inpDstDC according to the mapping type, always with an AND copy and the
   ''' optional key color. By default the source pixels are scaled by the destination-to-source DPI
   ''' ratio and placed at the content offset. inpDstDC is ByRef because scale-to-fit replaces it
   ''' with a possibly larger DC.
   ''' </summary>
   Public Sub AFP2DC_DrawBIM_DrawImageWithMIO(ByVal srcDC As IntPtr, ByRef inpDstDC As IntPtr, ByVal srcDCwidth As Int32, ByVal srcDCheight As Int32, ByVal srcDPIx As Int32, ByVal srcDPIy As Int32, ByVal dstDCwidth As Int32, ByVal dstDCheight As Int32, _
                                              ByVal dstDPIx As Int32, ByVal dstDPIy As Int32, ByVal mioMappingType As Int32, ByVal contentPosX As Int32, ByVal contentPosY As Int32, _
                                              Optional ByVal transColor As Int32 = -1)
      Dim dstScaleX As Double = dstDPIx / srcDPIx
      Dim dstScaleY As Double = dstDPIy / srcDPIy
      ' Example: a 500 px source at 300 dpi into a 600 dpi destination gives a scale of 2.0 and a
      ' drawn width of 1000 px.
      Dim dstDCwidth2 As Int32 = CInt(srcDCwidth * dstScaleX)
      Dim dstDCheight2 As Int32 = CInt(srcDCheight * dstScaleY)
      Dim dstWinStartX As Int32 = contentPosX
      Dim dstWinStartY As Int32 = contentPosY

      ' These width×DPI to height×DPI ratios for source and destination are compared in
      ' scale-to-fit to choose which axis limits the zoom.
      Dim srcScaleX As Double = CDbl(srcDCwidth * srcDPIx) / CDbl(srcDCheight * srcDPIy)
      Dim dstScaleX2 As Double = CDbl(dstDCwidth * dstDPIx) / CDbl(dstDCheight * dstDPIy)
      Dim zoomFactor As Double = 1 'zoom times actual size

      'Picture scale on printer output is determined from the 'Area Size to Presentation Space' parameter value.
      Select Case mioMappingType
         ' Mapping types 0, 16 and 65 share the same behavior: a DPI-scaled copy at the content
         ' offset with no centering.
         Case 0
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

         Case 16
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

         Case 32 'Scale to Fit
            'aspect ratio of the image is kept (same scale factor is applied to both image width and height)
            If dstScaleX2 <= srcScaleX Then
               ' The DPI factors cancel, so the zoom is a pixel ratio. Example: destination
               ' 1000×800 and source 500×500 at equal DPI give ratios 1.25 and 1.0. The else
               ' branch then picks 800 / 500 = 1.6, producing 800×800.
               zoomFactor = CDbl(dstDCwidth * dstDPIx) / CDbl(srcDCwidth * dstDPIx)
            Else
               zoomFactor = CDbl(dstDCheight * dstDPIy) / CDbl(srcDCheight * dstDPIy)
            End If
            'scale
            dstDCwidth2 = CInt(srcDCwidth * zoomFactor)
            dstDCheight2 = CInt(srcDCheight * zoomFactor)
            'orientation
            dstWinStartX = CInt(dstWinStartX + dstDCwidth / 2 - dstDCwidth2 / 2)
            dstWinStartY = CInt(dstWinStartY + dstDCheight / 2 - dstDCheight2 / 2)
            'make DC bigger
            Dim hBmp As IntPtr = hDC_GetHBitMap(inpDstDC)
            Dim hBitMap As IntPtr = hBmp
            Dim theBitDepth As Int32
            Call hDIB_GetInfo(hBitMap, 0, 0, 0, 0, theBitDepth)
            Dim newDstDCwidth As Int32 = Math.Max(dstDCwidth, dstWinStartX + dstDCwidth2)
            Dim newDstDCheight As Int32 = Math.Max(dstDCheight, dstWinStartY + dstDCheight2)
            Call hDC_Destroy(inpDstDC)
            inpDstDC = hDC_Create(newDstDCwidth, newDstDCheight, theBitDepth, transColor, True)
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

         Case 48 'Center without Scale
            ' Integer division is used, and the content offset is ignored here. Example:
            ' destination 1000, drawn 1200 gives 500 - 600 = -100, so the image overhangs both
            ' sides equally.
            dstWinStartX = dstDCwidth \ 2 - dstDCwidth2 \ 2
            dstWinStartY = dstDCheight \ 2 - dstDCheight2 \ 2
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

         Case 65
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

         ' Visual Basic cases do not fall through, so type 66 draws nothing and the destination
         ' keeps its initial fill.
         Case 66
         Case 80
            ' The positive-size check keeps the For steps non-zero. A zero step would make the
            ' loops never advance.
            If dstDCwidth2 > 0 AndAlso dstDCheight2 > 0 Then
               ' Tiles repeat from the content offset to the destination edge. Example: height
               ' 1000 and tile 300 starting at 0 give rows at 0, 300, 600 and 900, and the last
               ' row is clipped.
               For tmpY As Int32 = dstWinStartY To (dstDCheight - 1) Step dstDCheight2 'Draw rows
                  For tmpX As Int32 = dstWinStartX To (dstDCwidth - 1) Step dstDCwidth2 'Draw columns in row
                     Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, tmpX, tmpY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)
                  Next
               Next
            End If

         ' The drawn size is forced to the full destination size, so the source is stretched to
         ' fill it from the content offset, with its aspect ratio not preserved.
         Case 96
            dstDCwidth2 = dstDCwidth
            dstDCheight2 = dstDCheight
            Call hDC_CopySection_InTiles(srcDC, inpDstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, dstWinStartX, dstWinStartY, dstDCwidth2, dstDCheight2, False, True, SRCAND, transColor)

      End Select

   End Sub

End Class
