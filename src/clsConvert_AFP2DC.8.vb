' Decodes and draws image data, object container data and barcode bars into GDI device contexts
' and page images. AFP2DC_DrawBIM_DrawBytes picks a decoder by encoding type and colour model. It
' either draws straight onto the destination DC, or renders into a temporary DC whose bitmap is
' optionally tinted for a colour separation and then drawn scaled. AFP2DC_DrawBOC walks structured
' fields from an open file number, collects the container data and decodes it to a bitmap. It
' returns a newly created DC that the caller must destroy. The barcode routines read rectangle
' lists through modAFP and fill them, and AFP2DC_DrawBBC runs its private worker twice so the
' second pass can use sizes measured by the first.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Class clsConvert_AFP2DC
    Implements IDisposable

#Region "IOB"
    ''' <summary>
    ''' Draws one decoded image at 0,0 on destDC and always returns True, even when the encoding is
    ''' unsupported and only a placeholder box is drawn. Colour model 0 draws directly onto destDC.
    ''' Other models go through a temporary DC and a Bitmap, so the separation tint can be applied
    ''' before the final scaled draw.
    ''' </summary>
    Function AFP2DC_DrawBIM_DrawBytes(ByVal destDC As IntPtr,
                                  ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitDepth As Integer,
                                  ByVal imgEncodingType As Integer, ByVal imgBottomToTop As Boolean, ByVal imgBitsRightToLeft As Boolean,
                                  imgData_Size As Integer,
                                  ByRef imgData_Bytes() As Byte, ByVal pixelColor_1bit As Integer,
                                  ByVal scrDPIx As Integer, ByVal scrDPIy As Integer,
                                  currColorComponent As String, imgColorModelCode As Byte, tileRIDIC As Boolean) As Boolean
        ' With tileRIDIC the width is padded up to a multiple of 8, e.g. 13 becomes 16 (13 Mod 8 =
        ' 5, 8 - 5 = 3). The padding is applied only in the compressed cases (130, 1, 128, 6), not
        ' to raw data.
        Dim tmpWidthAddition As Integer = 0
        If tileRIDIC = True Then
            If imgWidth Mod 8 <> 0 Then
                tmpWidthAddition = 8 - (imgWidth Mod 8)
            End If
        End If
        Dim imgData_String As String = ""
        If imgBottomToTop = True Then
            imgBottomToTop = imgBottomToTop
        End If
        ' Default palette is two zero entries; it is replaced for bit depths 0, 1 and 8 and stays
        ' as is for any other depth.
        Dim currColorPalette(1) As Integer
        Dim x As Integer
        Select Case imgBitDepth
            Case 0, 1
                ReDim currColorPalette(1)
                ' For 1-bit data index 0 is white paper and index 1 is the caller's ink colour,
                ' which the colour-model-0 decoders receive as currColorPalette(1).
                currColorPalette(0) = ColorTranslator.ToOle(Color.White)
                currColorPalette(1) = pixelColor_1bit
            Case 8
                ReDim currColorPalette(255)
                For x = 0 To 255
                    ' An 8-bit palette is a linear grey ramp, so index 128 maps to
                    ' RGB(128,128,128).
                    currColorPalette(x) = RGB(x, x, x)
                Next
            Case Else
        End Select
        '*******************************************************************
        Dim imgR As Bitmap = Nothing
        Dim imgSTR As MemoryStream = Nothing
        Dim dpiX As Integer = 0
        Dim dpiY As Integer = 0
        Dim bpp As Integer = 0
        modDC.Display_GetInfo(dpiX, dpiY, scrDPIx, scrDPIy, bpp)

        ' Any encoding not listed falls to Case Else, which only draws the unsupported-image box
        ' and leaves imgR Nothing, so no tint or scaled draw follows.
        Select Case imgEncodingType
            Case 3 'Raw pixel data (uncompressed)
                ' Raw data is drawn only for colour models 0 and 4; any other model draws nothing
                ' for this encoding.
                If imgColorModelCode = 0 Then
                    modDC.hDC_DrawImageBytes_Raster(destDC, imgData_Bytes, imgData_Size,
                                          imgWidth, imgHeight, imgBitDepth, 0, 0,
                                          0, currColorPalette, 8, ColorTranslator.ToOle(Color.White), True, False)
                ElseIf imgColorModelCode = 4 Then
                    'CMYK
                    If imgBitDepth = 1 Then
                        ' For CMYK 1-bit data the palette is inverted from the default: index 0 is
                        ' black and index 1 is white.
                        ReDim currColorPalette(1)
                        currColorPalette(0) = 0
                        currColorPalette(1) = RGB(255, 255, 255)
                    End If
                    ' The temporary DC is 24-bit and pre-filled with white so unpainted areas stay
                    ' white; it is destroyed right after its bitmap is copied into imgR.
                    Dim tmpDC As IntPtr = modDC.hDC_Create(imgWidth, imgHeight, 24, RGB(255, 255, 255), True)
                    modDC.hDC_DrawImageBytes_Raster(tmpDC, imgData_Bytes, imgData_Size,
                                          imgWidth, imgHeight, imgBitDepth, 0, 0,
                                          0, currColorPalette, 8, ColorTranslator.ToOle(Color.White), True, False)
                    Dim imgRh As IntPtr = modDC.hDC_GetHBitMap(tmpDC)
                    ' Image.FromHbitmap creates an independent GDI+ bitmap, which is why tmpDC can
                    ' be destroyed on the next line while imgR stays usable.
                    imgR = Image.FromHbitmap(imgRh)
                    modDC.hDC_Destroy(tmpDC)
                End If
            Case 130 ' Group 4 -------------------------------------------------
                ' Padding widens both the decoded rows and the later scaled draw, since imgWidth
                ' is reused by hDC_DrawImageObjectScaled at the end.
                imgWidth += tmpWidthAddition
                If (imgColorModelCode = 0) Then
                    ' Colour model 0 decodes straight onto destDC with palette entry 1 as the
                    ' pixel colour, so no bitmap is made and no tint is applied.
                    Call modDC.hDC_DrawImageBytes_Group4_NEW(destDC, imgData_Bytes, imgWidth, imgHeight, 0, 0,
                                                             0, False, True, currColorPalette(1), imgBitsRightToLeft)
                    imgColorModelCode = imgColorModelCode
                Else
                    If imgBitDepth = 1 Then
                        ' For non-zero colour models the 1-bit palette becomes index 0 white and
                        ' index 1 black, and entry 0 (white) is what the decoder receives as its
                        ' colour.
                        ReDim currColorPalette(1)
                        currColorPalette(0) = RGB(255, 255, 255)
                        currColorPalette(1) = RGB(0, 0, 0)
                    End If

                    ' The Group 4 string decoder takes the data as a string built from the first
                    ' imgData_Size bytes, unlike the model-0 byte decoder above.
                    imgData_String = ArrayB_GetString(imgData_Bytes, 0, imgData_Size)
                    Dim tmpDC As IntPtr = modDC.hDC_Create(imgWidth, imgHeight, 24, 0, True)
                    modDC.hDC_DrawImageDataS_Group4(tmpDC, imgData_String, imgWidth, imgHeight, 0, 0,
                                                    0, False, True, currColorPalette(0), imgBitsRightToLeft)

                    Dim imgRh As IntPtr = modDC.hDC_GetHBitMap(tmpDC)
                    imgR = Image.FromHbitmap(imgRh)
                    modDC.hDC_Destroy(tmpDC)
                End If
            Case 1 ' Tiled Group 4 or IBM-MMR-form -----------------------------
                ' The MMR decoder takes the string form of the data for both colour model
                ' branches, so the conversion happens before the branch.
                imgData_String = ArrayB_GetString(imgData_Bytes, 0, imgData_Size)
                imgWidth += tmpWidthAddition
                If (imgColorModelCode = 0) Then
                    Call modDC.hDC_DrawImageDataS_IBM_MMR(destDC, imgData_String, imgWidth, imgHeight, 0, 0,
                                                          0, False, True, currColorPalette(1), imgBitsRightToLeft)
                Else
                    If imgBitDepth = 1 Then
                        ReDim currColorPalette(1)
                        currColorPalette(0) = RGB(255, 255, 255)
                        currColorPalette(1) = RGB(0, 0, 0)
                    End If
                    Dim tmpDC As IntPtr = modDC.hDC_Create(imgWidth, imgHeight, 24, 0, True)
                    modDC.hDC_DrawImageDataS_IBM_MMR(tmpDC, imgData_String, imgWidth, imgHeight, 0, 0,
                                                     0, False, True, currColorPalette(0), imgBitsRightToLeft)
                    Dim imgRh As IntPtr = modDC.hDC_GetHBitMap(tmpDC)
                    imgR = Image.FromHbitmap(imgRh)
                    modDC.hDC_Destroy(tmpDC)
                End If
            Case 128 ' Group3 -------------------------------------------------
                imgData_String = ArrayB_GetString(imgData_Bytes, 0, imgData_Size)
                imgWidth += tmpWidthAddition
                If (imgColorModelCode = 0) Then
                    Call modDC.hDC_DrawImageDataS_Group3(destDC, imgData_String, imgWidth, imgHeight, 0, 0, 0,
                                                          False, currColorPalette(1), imgBitsRightToLeft)
                Else
                    If imgBitDepth = 1 Then
                        ReDim currColorPalette(1)
                        currColorPalette(0) = RGB(255, 255, 255)
                        currColorPalette(1) = RGB(0, 0, 0)
                    End If
                    ' Group 3 and run-length output go into a DC built from the palette at the
                    ' image's own bit depth, with palette entry 1 passed as its extra colour. The
                    ' compressed cases above use a plain 24-bit DC instead.
                    Dim tmpDC As IntPtr = modDC.hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, currColorPalette, currColorPalette(1))
                    modDC.hDC_DrawImageDataS_Group3(tmpDC, imgData_String, imgWidth, imgHeight, 0, 0, 0,
                                                    False, currColorPalette(0), imgBitsRightToLeft)
                    Dim imgRh As IntPtr = modDC.hDC_GetHBitMap(tmpDC)
                    imgR = Image.FromHbitmap(imgRh)
                    modDC.hDC_Destroy(tmpDC)
                End If
            Case 6 ' Run-length ------------------------------------------------
                imgData_String = ArrayB_GetString(imgData_Bytes, 0, imgData_Size)
                imgWidth += tmpWidthAddition
                If (imgColorModelCode = 0) Then
                    Call modDC.hDC_DrawImageDataS_RL4(destDC, imgData_String, imgWidth, imgHeight, 0, 0, 0,
                                                          False, currColorPalette(1), imgBitsRightToLeft)
                Else
                    If imgBitDepth = 1 Then
                        ReDim currColorPalette(1)
                        currColorPalette(0) = RGB(255, 255, 255)
                        currColorPalette(1) = RGB(0, 0, 0)
                    End If
                    Dim tmpDC As IntPtr = modDC.hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, currColorPalette, currColorPalette(1))
                    modDC.hDC_DrawImageDataS_RL4(tmpDC, imgData_String, imgWidth, imgHeight, 0, 0, 0,
                                                False, currColorPalette(0), imgBitsRightToLeft)
                    Dim imgRh As IntPtr = modDC.hDC_GetHBitMap(tmpDC)
                    imgR = Image.FromHbitmap(imgRh)
                    modDC.hDC_Destroy(tmpDC)
                End If
            ' The data is handed to the modTIF single-layer 8-bit grey LZW writer, which fills
            ' destFInal starting at destImgPos. Those bytes are then loaded as a bitmap through
            ' ArrayB_to_Image.
            Case 13
                'LZW
                Dim destFInal(0) As Byte
                Dim destImgPos As Integer = 0
                modTIF.TIFwrite_WriteImage_8bitGray_LZW_1Layer(destFInal, destImgPos, imgWidth, imgHeight, 0, 0,
                                                                       imgData_Bytes, imgData_Size)
                modDC.ArrayB_to_Image(destFInal, imgR, 0)
            ' Here the bytes are loaded directly as an image file. The drawn size then becomes the
            ' bitmap's own pixel size, replacing the passed width and height.
            Case 131
                modDC.ArrayB_to_Image(imgData_Bytes, imgR, 0)
                imgWidth = imgR.Width
                imgHeight = imgR.Height
                Dim destImage As Bitmap = imgR
                destImage = Nothing
            Case Else
                ' The placeholder box uses the passed width and height at 0,0 in orange.
                AFP2DC_DrawUnsupportedImageBox(destDC, 0, 0, imgWidth, imgHeight, RGB(255, 128, 0))
        End Select

        If IsNothing(imgR) = False Then
            ' The component letter is trimmed and upper-cased first, so " c" matches "C"; any
            ' other value leaves the bitmap untinted.
            currColorComponent = UCase(Trim(currColorComponent))
            If currColorComponent = "C" Then
                AFP2DC_DrawBIM_ApplyColorComponent(imgR, 0, 205, 255, 255)
            End If

            If currColorComponent = "M" Then
                AFP2DC_DrawBIM_ApplyColorComponent(imgR, 255, 40, 210, 255)
            End If

            If currColorComponent = "Y" Then
                AFP2DC_DrawBIM_ApplyColorComponent(imgR, 255, 255, 40, 255)
            End If

            If currColorComponent = "K" Then
                ' K is tinted only for colour model 4; with ink 0,0,0 the tint matrix keeps the
                ' RGB channels as they are.
                If imgColorModelCode = 4 Then
                    AFP2DC_DrawBIM_ApplyColorComponent(imgR, 0, 0, 0, 255)
                End If
            End If
            ' The bitmap is stretched to imgWidth by imgHeight, which for tiled data includes the
            ' padding added above, and is disposed right after drawing.
            modDC.hDC_DrawImageObjectScaled(destDC, imgR, 0, 0,
                                            imgWidth, imgHeight, False)
            imgR.Dispose()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Tints a separation image in place: each pixel's grey level goes from the ink colour (black
    ''' pixels) to white (white pixels), so a cyan plate drawn black on white shows as cyan ink.
    ''' The alpha of every pixel is scaled by inkAlpha / 255.
    ''' </summary>
    Private Sub AFP2DC_DrawBIM_ApplyColorComponent(ByVal imgR As Bitmap, ByVal inkRed As Integer, ByVal inkGreen As Integer, ByVal inkBlue As Integer, ByVal inkAlpha As Integer)
        ' out = in * (1 - ink) + ink, per channel, with all values in 0..1
        Dim tintMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() {
            New Single() {1.0F - inkRed / 255.0F, 0, 0, 0, 0},
            New Single() {0, 1.0F - inkGreen / 255.0F, 0, 0, 0},
            New Single() {0, 0, 1.0F - inkBlue / 255.0F, 0, 0},
            New Single() {0, 0, 0, inkAlpha / 255.0F, 0},
            New Single() {inkRed / 255.0F, inkGreen / 255.0F, inkBlue / 255.0F, 0, 1}})
        ' ImageAttributes carries the tint matrix into DrawImage; it is disposed with the other
        ' GDI+ objects at the end.
        Dim tintAttribs As New System.Drawing.Imaging.ImageAttributes
        tintAttribs.SetColorMatrix(tintMatrix)
        ' A copy is drawn rather than imgR itself, because the Graphics writes into imgR and must
        ' read the original pixels from a separate bitmap.
        Dim srcCopy As New Bitmap(imgR)
        Dim g As Graphics = Graphics.FromImage(imgR)
        ' SourceCopy replaces each destination pixel with the tinted source, alpha included,
        ' instead of blending it over the untinted original. Example for cyan ink 0,205,255: a
        ' black pixel becomes 0,205,255 and a white pixel stays 255,255,255.
        g.CompositingMode = CompositingMode.SourceCopy
        g.DrawImage(srcCopy, New Rectangle(0, 0, imgR.Width, imgR.Height), 0, 0, srcCopy.Width, srcCopy.Height, GraphicsUnit.Pixel, tintAttribs)
        g.Dispose()
        srcCopy.Dispose()
        tintAttribs.Dispose()
    End Sub
#End Region


    ''' <summary>
    ''' Reads structured fields from afpFileOffset until a terminating field or the end of the file.
    ''' It gathers the container data, decodes it by the rule string read from the BOC field, and
    ''' draws it into a new white 24-bit DC. Returns True only when that DC was created.
    ''' </summary>
    Public Function AFP2DC_DrawBOC(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long,
                                   ByVal iobInternalOffset As Long,
                                   ByRef retImgDC As IntPtr,
                                   ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer,
                                   ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer,
                                   ByRef retObjNumBytes As Integer) As Boolean
        ' Outputs are reset first, so a failed or undecodable object returns a zero DC and zero
        ' sizes.
        retImgDC = IntPtr.Zero
        retObjNumBytes = 0

        Dim afpFilePos_ThisPart As Long = afpFileOffset
        Dim tmpLname As Integer
        Dim tmpLdata As Integer
        Dim subBuff() As Byte
        Dim ocdPartBytes(0) As Byte
        Dim ocdDataBytes(0) As Byte
        Dim ocdPartLength As Integer
        Dim ocdDataLength As Integer = 0
        Dim ocdRuleString As String = ""
        Dim mcd_noOp As Byte = &H20
        Dim imageBmp As Bitmap = Nothing
        Dim tmpBOCvalue As Integer
        Dim tmpImgXpos As Integer, tmpImgYpos As Integer, tmpAreaXrot As Integer
        Dim tmpContentXpos As Integer, tmpContentYpos As Integer
        Dim destSizeX As Integer, destSizeY As Integer, destDpiX As Integer, destDpiY As Integer
        Dim tmpOBDunit As Integer
        Dim cddUnitX As Integer, cddUnitY As Integer, cddSizeX As Integer, cddSizeY As Integer
        ' Each pass reads one field header and then its data. afpFileOffset and retObjNumBytes
        ' advance by the data length after every field except the terminating one.
        Do Until afpFileOffset > afpFileSize
            Call modAFP.AFPfile_ReadField("", afpFileOffset, tmpLname, tmpLdata, afpFileNumber, False)
            ' Stops at a negative length or at data that would extend past afpFileSize + 1, so a
            ' truncated file ends the walk without reading out of range.
            If tmpLdata < 0 OrElse afpFileOffset + tmpLdata > afpFileSize + 1 Then
                Exit Do
            End If
            'Concatenate and get in total
            '-----------------------------------------------------
            Select Case tmpLname
                ' The BOC field supplies the rule string that later selects the decoder; if none
                ' is read it stays empty and nothing is decoded.
                Case &HD3A892
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    Call modAFP.AFP_GetBOCinfo_Bytes(subBuff, tmpLdata, "", "", "", "", tmpBOCvalue, ocdRuleString)
                Case &HD3A992
                    ' On this identifier the loop exits before the offset and byte count are
                    ' advanced, so afpFileOffset is left at this field's data.
                    Exit Do
                Case &HD3A692
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    ' The CDD field is consulted only when the caller passed -1, letting
                    ' AFP_GetCDDinfo_Bytes supply the internal offset; any other value given by
                    ' the caller is kept.
                    If iobInternalOffset = -1 Then
                        Call modAFP.AFP_GetCDDinfo_Bytes(subBuff, cddUnitX, cddUnitY, cddSizeX, cddSizeY, iobInternalOffset)
                        iobInternalOffset = iobInternalOffset
                    End If
                ' OCD fields are appended in file order, so data split across several fields is
                ' rebuilt into one buffer.
                Case &HD3EE92
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    Call modAFP.AFP_GetOCDinfo_Bytes(subBuff, tmpLdata, ocdPartBytes, ocdPartLength)
                    ' Clamps the reported part length to the bytes actually returned, so
                    ' Array.Copy cannot read past ocdPartBytes.
                    ocdPartLength = OCD_BoundPartLength(ocdPartBytes, ocdPartLength)
                    ' Example: with 10 bytes already held and a 5-byte part, the upper bound
                    ' becomes 14, giving 15 bytes with the new part copied to indexes 10 to 14.
                    ' The single starting element is dropped on the first append, because 0 - 1 +
                    ' n gives n bytes.
                    ReDim Preserve ocdDataBytes(ocdDataLength - 1 + ocdPartLength)
                    Array.Copy(ocdPartBytes, 0, ocdDataBytes, ocdDataLength, ocdPartLength)
                    ocdDataLength += ocdPartLength
                Case &HD3AB92
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    Call modAFP.AFP_GetMCDinfo_Bytes(subBuff, tmpLdata, mcd_noOp)
                Case &HD3AC6B
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    Call modAFP.AFP_GetOBPinfo_Bytes(subBuff, tmpImgXpos, tmpImgYpos, tmpAreaXrot, 0, tmpContentXpos, tmpContentYpos, 0, 0, 0)
                Case &HD3A66B
                    ReDim subBuff(0 To tmpLdata - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, subBuff)
                    Call modAFP.AFP_GetOBDinfo_Bytes(subBuff, tmpLdata, destSizeX, destSizeY, destDpiX, destDpiY, 0, tmpOBDunit)
                Case Else
            End Select
            ' retObjNumBytes totals only field data lengths, headers excluded.
            retObjNumBytes += tmpLdata
            afpFileOffset += tmpLdata
            '*************************************************************************
        Loop
        '*****************************************************************************
        If iobInternalOffset < 0 Then
            iobInternalOffset = 0
        End If
        ' Only the rule strings with a call below produce a bitmap. The cases with an empty body
        ' leave imageBmp Nothing, so the function returns False for them.
        Select Case ocdRuleString
            Case "06072B120004010105"
            Case "06072B12000401010B"
            Case "06072B12000401010C"
            Case "06072B12000401010D"
            Case "06072B12000401010E"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B120004010116"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B120004010117"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B120004010119"
            Case "06072B120004010122"
            Case "06072B12000401012D"
            Case "06072B120004010130"
            Case "06072B120004010131"
            Case "06072B120004010137"
            Case "06072B12000401013A"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B12000401013C"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B12000401013D"
                ' Only these two rule strings decode from iobInternalOffset inside the gathered
                ' buffer; every other decoder starts at 0.
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, iobInternalOffset)
            Case "06072B12000401013E"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, iobInternalOffset)
            Case "06072B12000401013F"
            Case "06072B120004010140"
            Case "06072B120004010142"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B120004010141"
                modDC.ArrayB_to_Image(ocdDataBytes, imageBmp, 0)
            Case "06072B120004010144"
            Case Else
        End Select
        ' The gathered buffer is shrunk after decoding, since imageBmp no longer needs it.
        ReDim ocdDataBytes(0)
        '*************************************************************************
        retImgXpos = 0
        retImgYpos = 0
        retAreaXrot = 0
        retImgDCwidth = 0
        retImgDCheight = 0
        retImgDCdpiX = 0
        retImgDCdpiY = 0
        If IsNothing(imageBmp) = False Then
            retImgDCwidth = imageBmp.Width
            retImgDCheight = imageBmp.Height

            retImgDCdpiX = imageBmp.HorizontalResolution
            retImgDCdpiY = imageBmp.VerticalResolution

            retImgXpos = tmpImgXpos
            retImgYpos = tmpImgYpos

            ' OBD sizes and resolutions override the bitmap's own when non-zero. Example: a
            ' 600x400 bitmap at 300 dpi with destSizeX 1200 and destSizeY 0 gives a 1200x400 DC,
            ' and the image is stretched to fit.
            If destSizeX = 0 Then
                destSizeX = imageBmp.Width
            Else
                retImgDCwidth = destSizeX
            End If
            If destSizeY = 0 Then
                destSizeY = imageBmp.Height
            Else
                retImgDCheight = destSizeY
            End If

            ' A missing OBD resolution falls back to the bitmap's resolution, which is a Single
            ' converted to Integer.
            If destDpiX = 0 Then destDpiX = imageBmp.HorizontalResolution
            If destDpiY = 0 Then destDpiY = imageBmp.VerticalResolution

            retImgDCwidth = destSizeX
            retImgDCheight = destSizeY
            retImgDCdpiX = destDpiX
            retImgDCdpiY = destDpiY

            retImgXpos = tmpImgXpos
            retImgYpos = tmpImgYpos
            retAreaXrot = tmpAreaXrot

            ' The caller owns the returned DC and must destroy it; the bitmap is disposed here
            ' once it has been drawn into the DC.
            retImgDC = modDC.hDC_Create(retImgDCwidth, retImgDCheight, 24, RGB(255, 255, 255), True)
            Dim graphView As Graphics = Graphics.FromHdc(retImgDC)
            graphView.DrawImage(imageBmp, 0, 0, retImgDCwidth, retImgDCheight)
            graphView.Dispose()
            imageBmp.Dispose()
        Else
        End If
        Return retImgDC <> IntPtr.Zero
    End Function

    ''' <summary>
    ''' Keeps a reported length within the bytes actually present. Examples: length 12 with 10 bytes
    ''' gives 10, -3 gives 0, and a Nothing array gives 0.
    ''' </summary>
    Private Shared Function OCD_BoundPartLength(ByVal partBytes() As Byte, ByVal partLength As Integer) As Integer
        Dim available As Integer = If(partBytes Is Nothing, 0, partBytes.Length)
        If partLength < 0 Then Return 0
        If partLength > available Then Return available
        Return partLength
    End Function

    ''' <summary>
    ''' Reads barcode rectangles starting at afpFileOffset, places, rotates and scales them, and
    ''' fills them in the barcode colour onto pageImage. It then advances afpFileOffset by the byte
    ''' count the reader reported, and always returns True.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_3(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileLength As Long,
                                      ByVal pageImage As Image,
                                      ByVal dcDPIx As Integer, ByVal dcDPIy As Integer,
                                      ByVal pgdDPIx As Integer, ByVal pgdDPIy As Integer,
                                      ByRef retBBCbytesRead As Long) As Boolean
        retBBCbytesRead = 0L
        Dim bbcBoxes As New List(Of RectangleF)
        Dim bbcDimX As Integer, _
            bbcDimY As Integer, _
            bbcColorRed As Integer, _
            bbcColorGreen As Integer, _
            bbcColorBlue As Integer, _
            bbcRotate As Integer, _
            bbcRefX As Integer, _
            bbcRefY As Integer, _
            bbcHRIpresent As Integer
        Dim txtCodeScheme As String = ""
        Dim txtMessage As String = ""
        ' The reader fills the rectangle list, the unit base bbcDimX/bbcDimY, the RGB colour, the
        ' reference point, the rotation and retBBCbytesRead; it takes afpFileOffset by value from
        ' this routine's point of view and does not move it here.
        modAFP.AFPread_BBC_GetRectangles(afpFileNumber, afpFileOffset, afpFileLength, retBBCbytesRead, bbcBoxes,
                                          bbcDimX, bbcDimY, bbcColorRed, bbcColorGreen, bbcColorBlue, bbcHRIpresent, bbcRefX, bbcRefY, bbcRotate,
                                          txtCodeScheme, txtMessage)
        '*************************************************************************************
        Dim bbcBoxes_rotRects As New List(Of RectangleF)
        Dim bbcBoxes_rotBox As New List(Of RectangleF)
        Dim bbcBoxes_rotBoxAbsolute As New List(Of RectangleF)
        Dim bbcBoxes_scaledBox As New List(Of RectangleF)
        ' Convert box rectangles from centamil to relative units --------------------------
        Dim x As Integer
        ' Units per inch are turned into device pixels. Example: dcDPIx 300 with bbcDimX 1440
        ' gives about 0.208, so a bar 144 units wide becomes 30 pixels.
        Dim bbcScaleX = dcDPIx / bbcDimX
        Dim bbcScaleY = dcDPIy / bbcDimY
        For x = 0 To bbcBoxes.Count - 1
            Dim tmpRotRect As New RectangleF
            ' Each box is first moved by the reference point, then rotated around that same point,
            ' then normalised so that negative widths or heights from the rotation become
            ' positive, and only then scaled.
            Call modDC.Rectangle_Offset(bbcBoxes(x), bbcRefX, bbcRefY, tmpRotRect)
            bbcBoxes_rotRects.Add(tmpRotRect)

            Dim tmpRRa As New RectangleF
            Call modDC.Rotation_RotateRectAroundPoint(tmpRotRect, bbcRotate, tmpRRa, bbcRefX, bbcRefY, True)
            Dim tmpRRb As New RectangleF
            Call modDC.Rectangle_ResolveNegativeSizes(tmpRRa, tmpRRb)
            tmpRRa = tmpRRb
            bbcBoxes_rotBox.Add(tmpRRa)

            Dim tmpSRr As New RectangleF
            Call modDC.Rectangle_Scale(tmpRRa, bbcScaleX, bbcScaleY, tmpSRr)
            bbcBoxes_scaledBox.Add(tmpSRr)
        Next
        ' From here bbcBoxes holds the scaled boxes, which are the ones filled onto the page.
        bbcBoxes = bbcBoxes_scaledBox

        Dim afpFileOffsetThisBox As Long = afpFileOffset

        Dim cRectsBounds_Min As New PointF
        Dim cRectsBounds_Max As New PointF
        Call modBarcodes.BarCode_Rectangles_GetBounds(bbcBoxes, cRectsBounds_Min, cRectsBounds_Max)

        Dim bbcRectsOriginalDimX As Double = bbcDimX
        Dim bbcRectsOriginalDimY As Double = bbcDimY
        'convert to relative units
        'codes relative width
        Dim bbcRectsWidth As Double = cRectsBounds_Max.X - cRectsBounds_Min.X
        Dim bbcRectsHeight As Double = cRectsBounds_Max.Y - cRectsBounds_Min.Y
        Dim bbcCornerOffsetX As Double = bbcRefX
        Dim bbcCornerOffsetY As Double = bbcRefY
        Dim bbcAngleRotation As Integer = bbcRotate
        'scale to page-settings
        Dim bbcOffsetX = CInt((bbcRectsWidth * pgdDPIx) / bbcRectsOriginalDimX)
        Dim bbcOffsetY = CInt((bbcRectsHeight * pgdDPIy) / bbcRectsOriginalDimY)

        Dim bbcOffsetXc = CInt(bbcCornerOffsetX + 0.0)
        Dim bbcOffsetYc = CInt(bbcCornerOffsetY + 0.0)

        Dim destGraphics As Graphics = Graphics.FromImage(pageImage)
        ' Anti-aliasing is off so bar edges stay on whole pixels instead of being blended into
        ' grey.
        destGraphics.SmoothingMode = SmoothingMode.None
        Dim currBrush As New SolidBrush(Color.FromArgb(255, bbcColorRed, bbcColorGreen, bbcColorBlue))
        For x = 0 To bbcBoxes.Count - 1
            destGraphics.FillRectangle(currBrush, bbcBoxes(x))
        Next
        currBrush.Dispose()
        destGraphics.Dispose()
        ' The offset is moved only after drawing, by the total bytes the reader consumed.
        afpFileOffset += retBBCbytesRead

        Return True
    End Function


    ''' <summary>
    ''' Runs the private barcode renderer twice: a measuring pass on a copy of the offset, then the
    ''' real pass that advances afpFileOffset and returns its result.
    ''' </summary>
    Function AFP2DC_DrawBBC(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long,
                            ByRef retImgDC As IntPtr,
                            ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer,
                            ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer,
                            ByRef retObjNumBytes As Integer,
                            ByVal drawDebugMarks As Boolean, Optional ByVal force1bit As Boolean = False,
                            Optional ByVal testDimensionsOnly As Boolean = False) As Boolean
        Dim tmpRetImgDCwidth1 As Integer
        Dim tmpRetImgDCheight1 As Integer
        ' The measuring pass works on a copy, so the caller's offset is not moved by it.
        Dim afpFilePos As Long = afpFileOffset
        ' The first pass gets zero sizes and True in the position where the second gets force1bit.
        ' The width and height it leaves in tmpRetImgDCwidth1 and tmpRetImgDCheight1 become inputs
        ' to the second pass.
        AFP2DC_DrawBBC_PRV(afpFileNumber, afpFilePos, afpFileSize, retImgDC, retImgDCwidth, retImgDCheight, retImgDCdpiX, retImgDCdpiY, retImgXpos, retImgYpos, retAreaXrot, retObjNumBytes, drawDebugMarks, 0, 0, tmpRetImgDCwidth1, tmpRetImgDCheight1, True, testDimensionsOnly)
        ' The DC from the measuring pass is destroyed before retImgDC is overwritten by the second
        ' pass.
        modDC.hDC_Destroy(retImgDC)
        ' The second pass gets the measured sizes where the first got zeros, and the caller's
        ' force1bit; its DC, outputs and offset are what the caller receives.
        Return AFP2DC_DrawBBC_PRV(afpFileNumber, afpFileOffset, afpFileSize, retImgDC, retImgDCwidth, retImgDCheight, retImgDCdpiX, retImgDCdpiY, retImgXpos, retImgYpos, retAreaXrot, retObjNumBytes, drawDebugMarks, tmpRetImgDCwidth1, tmpRetImgDCheight1, 0, 0, force1bit, testDimensionsOnly)
    End Function
End Class
