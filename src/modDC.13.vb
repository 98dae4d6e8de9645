' Reads and writes pixels held in raw byte arrays of 1, 8, 16, 24 or 32 bits per pixel, where each
' call passes the array with its bit depth and absolute row stride instead of a Bitmap.
' ImageBytes_SetPixel and ImageBytes_GetPixel are the shared primitives: the bit-pattern drawers
' and the crop-rectangle search go through them, while ImageBytes_DrawHLine writes the same byte
' layout directly. Colors are packed integers whose low-order bytes become the pixel bytes, most
' significant first, so a value written at 8, 16 or 24 bits reads back unchanged. Image_PutBytes
' copies a finished array into a locked Bitmap, and the ArrayB routines repack arrays between
' 24-bit, 8-bit and 1-bit layouts. The remaining routines wrap icon extraction, fit-to-box sizing,
' JPEG and TIFF encoder setup and monitor DPI queries.
Option Compare Binary
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Security.Permissions
Imports System.IO

Partial Module modDC

    ''' <summary>
    ''' Draws a 1-bit source pattern, bit 7 of each byte first, into imageBytes, repeating every set
    ''' bit at steps of inpWidth columns and inpHeight rows across a tileFillWidth by tileFillHeight
    ''' area; only set bits are drawn, in pixelColorINT1. Only the first inpBytesLen source bytes
    ''' are read. posY is ByRef and comes back as the row after the last source row walked, so a
    ''' caller can continue drawing below the pattern.
    ''' </summary>
    Public Sub ImageBytes_DrawBits_ByteArray_Tiled(ByRef imageBytes() As Byte, posX As Integer, ByRef posY As Integer, imgBPP As Integer, imgStrideABS As Integer,
                               pixelColorINT0 As Integer, pixelColorINT1 As Integer, inpBytes() As Byte, inpBytesLen As Integer, inpWidth As Integer, inpHeight As Integer,
                               Optional drawZeroBits As Boolean = False, Optional rowsPaddedTo8bits As Boolean = False, Optional tileFillWidth As Integer = 0, Optional tileFillHeight As Integer = 0)

        ' bitMULTs ends up as 1, 2, 4 … 128, each entry double the one before, so entry x is the
        ' mask for bit x.
        Dim bitMULTs(7) As Byte
        Dim bitMULTsLen As Integer = 7
        Dim valFORLOOP As Integer

        bitMULTs(0) = 1
        For valFORLOOP = 1 To bitMULTsLen
            bitMULTs(valFORLOOP) = bitMULTs(valFORLOOP - 1) + bitMULTs(valFORLOOP - 1)
        Next

        ' A tile size below 1 means a single copy of the source, e.g. tileFillWidth 0 with
        ' inpWidth 8 gives 8.
        If tileFillWidth < 1 Then tileFillWidth = inpWidth
        If tileFillHeight < 1 Then tileFillHeight = inpHeight

        Dim sngPixStride As Double = imgBPP / 8.0
        ' Width in pixels comes from the stride, so it includes row padding: a 300-byte stride at
        ' 24 bpp gives 100.
        Dim img_Width As Integer = imgStrideABS / sngPixStride
        ' Trims the fill to the row: posX 90 with tileFillWidth 20 on a 100-pixel row becomes 100
        ' - 90 - 1 = 9, covering columns 90 to 98.
        If posX + tileFillWidth > img_Width - 1 Then tileFillWidth = img_Width - posX - 1

        Dim intNumRows As Integer = imageBytes.Length \ imgStrideABS
        ' Rows are length over stride; the fill is trimmed the same way when it would run past the
        ' last row.
        If posY + tileFillHeight > intNumRows Then tileFillHeight = intNumRows - posY - 1

        Dim x, inpByteIndex, bitPosX, byteVal, byteVal1(), newVal, x1 As Integer
        Dim posSTARTx, posSTARTy, offsetX As Integer
        posSTARTx = posX
        posSTARTy = posY

        Dim inpByteP As Integer
        Dim inpRowLenBYTES As Integer = inpWidth
        ' posSTARTx and posSTARTy track where the current source bit lands in the first tile copy;
        ' the inner loops offset from there.
        For inpByteIndex = 0 To inpBytesLen - 1
            inpByteP = inpBytes(inpByteIndex)

            For x = 7 To 0 Step -1
                byteVal = inpByteP And bitMULTs(x)
                ' A bit is drawn only when the byte holds that mask; clear bits leave the image
                ' untouched.
                If (inpByteP And bitMULTs(x)) = bitMULTs(x) Then
                    ' y and x1 step by whole source sizes, so each set bit is stamped once per
                    ' tile copy: inpWidth 8 and tileFillWidth 20 give x1 = 0, 8 and 16.
                    For y = 0 To tileFillHeight - 1 Step inpHeight
                        For x1 = 0 To tileFillWidth - 1 Step inpWidth
                            ' These two checks drop copies that would spill past the fill area, so
                            ' the last tile is cut off, e.g. the copy at x1 = 16 keeps only its
                            ' first 4 columns when the fill is 20 wide.
                            If posSTARTx + x1 < posX + tileFillWidth Then
                                If posSTARTy + y < posY + tileFillHeight Then
                                    ImageBytes_SetPixel(imageBytes, posSTARTx + x1, posSTARTy + y, imgBPP, imgStrideABS, pixelColorINT1)
                                End If
                            End If
                        Next
                    Next
                End If
                ' After every bit, the target column advances; reaching inpWidth columns wraps to
                ' posX on the next row.
                posSTARTx += 1
                If posSTARTx >= inpWidth + posX Then
                    posSTARTx = posX
                    posSTARTy += 1
                    ' With rowsPaddedTo8bits the rest of the current byte is skipped, so every
                    ' source row starts on a fresh byte: inpWidth 5 uses bits 7 to 3 and discards
                    ' bits 2 to 0.
                    If rowsPaddedTo8bits = True Then Exit For
                End If
            Next
        Next
        ' Hands the row after the pattern back through the ByRef posY.
        posY = posSTARTy
    End Sub
    ''' <summary>
    ''' Draws 1-bit source bytes as pixels, bit 7 first, with source rows inpWidth bits long and
    ''' packed end to end across byte boundaries: inpWidth 12 takes one byte plus the top four bits
    ''' of the next for the first row. The step after each pixel and the jump at each row end come
    ''' from Rotation_GetDrawingSpecs_CCW, so the same bits can be laid out rotated.
    ''' </summary>
    Public Sub ImageBytes_DrawBits_ByteArray(ByRef imageBytes() As Byte, posX As Integer, posY As Integer, imgBPP As Integer, imgStrideABS As Integer,
                               pixelColorINT0 As Integer, pixelColorINT1 As Integer, inpBytes() As Byte, inpWidth As Integer,
                               Optional drawZeroBits As Boolean = False, Optional rotateSourceBy As Integer = 0)

        ' A zero stride would divide by zero when the width and row count are derived below; a
        ' width under 1 has no rows to walk.
        If imgStrideABS = 0 Then Exit Sub
        If inpWidth < 1 Then Exit Sub

        Dim x, inpByteIndex, bitPosX As Integer
        Dim posSTARTx, posSTARTy, offsetX As Integer
        posSTARTx = posX
        posSTARTy = posY

        ' Integer division gives pixels per row, e.g. a 300-byte stride at 24 bpp gives 300 \ 3 =
        ' 100.
        Dim img_Width As Integer = imgStrideABS \ (imgBPP \ 8)
        Dim intNumRows As Integer = imageBytes.Length \ imgStrideABS

        Dim perLineOptX As Integer
        Dim perLineOptY As Integer
        Dim perPointOptX As Integer
        Dim perPointOptY As Integer
        Dim perLineEndReset_X As Integer
        Dim perLineEndReset_Y As Integer
        ' Fills the six ByRef step values used below: the per-pixel X and Y steps and the extra X
        ' and Y move applied after each source row.
        Call Rotation_GetDrawingSpecs_CCW(rotateSourceBy, inpWidth, intNumRows, perLineOptX, perLineOptY, perPointOptX, perPointOptY, perLineEndReset_X, perLineEndReset_Y)
        Dim inpXPOS As Integer = 0

        Dim inpRowLen As Integer = inpWidth
        For inpByteIndex = 0 To inpBytes.Length - 1

            For x = 7 To 0 Step -1
                ' Math.Pow(2, x) is the mask for bit x; the byte equals the mask only where that
                ' bit is set.
                If (inpBytes(inpByteIndex) And Math.Pow(2, x)) = CInt(Math.Pow(2, x)) Then
                    ' Only the right edge is checked here; ImageBytes_SetPixel itself ignores
                    ' negative coordinates and offsets past the end of the array.
                    If posX < img_Width Then ImageBytes_SetPixel(imageBytes, posX, posY, 24, imgStrideABS, pixelColorINT1)
                Else
                    If drawZeroBits = True AndAlso posX < img_Width Then ImageBytes_SetPixel(imageBytes, posX, posY, 24, imgStrideABS, pixelColorINT0)
                End If

                ' posX and posY move by the rotation steps after every bit, drawn or not, so clear
                ' bits still take up a position.
                posX += perPointOptX
                posY += perPointOptY

                inpXPOS += 1
                ' inpXPOS counts bits within the current source row; at inpWidth the row-end move
                ' is applied and the count restarts.
                If inpXPOS >= inpRowLen Then
                    posX += perLineEndReset_X
                    posY += perLineEndReset_Y
                    inpXPOS = 0
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Expands the 8 bits of one byte into 8 pixels of imgBPP in a local one-row buffer, set bits
    ''' in pixelColorINT1 and clear bits in pixelColorINT0.
    ''' </summary>
    Private Sub ImageBytes_DrawBits_ConvertBitsToBytes(imgBPP As Integer, pixelColorINT0 As Integer, pixelColorINT1 As Integer, inpByte8pixels As Byte)
        Dim bytesPerPix As Integer = imgBPP \ 8
        Dim pixLenX As Integer = bytesPerPix * 8
        Dim retRowLen As Integer = pixLenX
        If retRowLen Mod 4 <> 0 Then retRowLen += 4 - pixLenX Mod 4
        Dim retRowArr(retRowLen) As Byte

        For valBYTE = 7 To 0 Step -1
            If (inpByte8pixels And Math.Pow(2, valBYTE)) = CInt(Math.Pow(2, valBYTE)) Then
                ' Column 7 - valBYTE puts bit 7 at column 0, so the byte reads left to right.
                ImageBytes_SetPixel(retRowArr, 7 - valBYTE, 0, imgBPP, pixLenX * 2, pixelColorINT1)
            Else
                ImageBytes_SetPixel(retRowArr, 7 - valBYTE, 0, imgBPP, pixLenX * 2, pixelColorINT0)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws the 8 bits of one byte as a run of pixels, bit 7 first, repeated numTimesToDraw times
    ''' end to end; the run direction follows drawingRotationCCW.
    ''' </summary>
    Public Sub ImageBytes_DrawBits(ByRef imageBytes() As Byte, posX As Integer, posY As Integer, imgBPP As Integer, imgStrideABS As Integer,
                               pixelColorINT0 As Integer, pixelColorINT1 As Integer, inpByte8pixels As Byte,
                               Optional numTimesToDraw As Integer = 1, Optional drawZeroBits As Boolean = False,
                               Optional drawingRotationCCW As Integer = 0)

        If imgStrideABS = 0 Then Exit Sub

        Dim x, y As Integer

        Dim shiftX As Integer = 1
        Dim shiftY As Integer = 0
        ' Angles other than 0, 90, 180 and 270 keep the left-to-right default.
        Select Case drawingRotationCCW
            Case 0 : shiftX = 1 : shiftY = 0
            ' At 90 the run climbs (Y decreasing) and at 270 it descends; 180 runs right to left.
            Case 90 : shiftX = 0 : shiftY = -1
            Case 180 : shiftX = -1 : shiftY = 0
            Case 270 : shiftX = 0 : shiftY = 1
        End Select

        ' Each repeat starts where the previous one ended, so 2 copies at 0 degrees cover 16
        ' pixels from posX.
        For y = 1 To numTimesToDraw
            For x = 7 To 0 Step -1
                If (inpByte8pixels And Math.Pow(2, x)) = CInt(Math.Pow(2, x)) Then
                    ImageBytes_SetPixel(imageBytes, posX, posY, 24, imgStrideABS, pixelColorINT1)
                Else
                    If drawZeroBits = True Then ImageBytes_SetPixel(imageBytes, posX, posY, 24, imgStrideABS, pixelColorINT0)
                End If
                posX += shiftX
                posY += shiftY
            Next
        Next
    End Sub
    ''' <summary>
    ''' Finds the smallest rectangle holding every pixel that differs from backColorINT, returned
    ''' through retRect. Rows are scanned from the top, then from the bottom, then columns from the
    ''' left and from the right, each later scan limited to the rows already found. With an image of
    ''' only background no bound is set and the result is 0, 0, 1, 1, with its width raised to 8
    ''' when makeMod8 is on.
    ''' </summary>
    Public Sub ImageBytes_GetCropRect(ByRef imageBytes() As Byte, imgBPP As Integer, imgStrideABS As Integer, backColorINT As Integer, ByRef retRect As System.Drawing.Rectangle, makeMod8 As Boolean)

        ' imgPixelHeight is the row count (length over stride) and imgPixelWidth the pixels per
        ' row. For example, a 100-byte stride at 1 bpp gives 800 pixels.
        Dim imgPixelHeight As Integer = imageBytes.Length \ imgStrideABS
        Dim sngPixStride As Double = imgBPP / 8.0
        Dim imgPixelWidth As Integer = imgStrideABS / sngPixStride

        Dim x, y, bytePos, bitPos As Integer
        Dim pointX, pointY As Integer
        Dim allBlank As Boolean
        Dim retColor As Integer
        Dim retX1, retX2, retY1, retY2, retW, retH As Integer

        For y = 0 To imgPixelHeight - 1
            allBlank = True
            For x = 0 To imgPixelWidth - 1
                ImageBytes_GetPixel(imageBytes, x, y, imgBPP, imgStrideABS, retColor)
                If retColor <> backColorINT Then
                    allBlank = False : Exit For
                End If
            Next
            If allBlank = False Then retY1 = y : Exit For
        Next

        ' The bottom scan stops at retY1 because the rows above it are already known to be blank.
        For y = imgPixelHeight - 1 To retY1 Step -1
            allBlank = True
            For x = 0 To imgPixelWidth - 1
                ImageBytes_GetPixel(imageBytes, x, y, imgBPP, imgStrideABS, retColor)
                If retColor <> backColorINT Then
                    allBlank = False : Exit For
                End If
            Next
            If allBlank = False Then retY2 = y : Exit For
        Next

        ' Column scans only look between retY1 and retY2, so they skip rows already known to be
        ' blank.
        For x = 0 To imgPixelWidth - 1
            allBlank = True
            For y = retY1 To retY2
                ImageBytes_GetPixel(imageBytes, x, y, imgBPP, imgStrideABS, retColor)
                If retColor <> backColorINT Then
                    allBlank = False : Exit For
                End If
            Next
            If allBlank = False Then retX1 = x : Exit For
        Next

        For x = imgPixelWidth - 1 To retX1 Step -1
            allBlank = True
            For y = retY1 To retY2
                ImageBytes_GetPixel(imageBytes, x, y, imgBPP, imgStrideABS, retColor)
                If retColor <> backColorINT Then
                    allBlank = False : Exit For
                End If
            Next
            If allBlank = False Then retX2 = x : Exit For
        Next
        retW = retX2 - retX1 + 1

        ' Rounds the width up to a multiple of 8, e.g. 13 becomes 16, so the rectangle can reach
        ' past retX2.
        If makeMod8 = True AndAlso retW Mod 8 <> 0 Then retW += 8 - retW Mod 8

        retRect = New Drawing.Rectangle(retX1, retY1, retW, retY2 - retY1 + 1)
    End Sub
    ''' <summary>
    ''' Fills lineLength pixels to the right of posX on row posY with one color, writing bytes
    ''' directly instead of calling ImageBytes_SetPixel per pixel. A negative length draws leftward
    ''' by moving the start: posX 50 with -10 becomes posX 40 with 10. Rows outside the image draw
    ''' nothing.
    ''' </summary>
    Public Sub ImageBytes_DrawHLine(ByRef imageBytes() As Byte, posX As Integer, posY As Integer, imgBPP As Integer, imgStrideABS As Integer,
                               pixelColorINT As Integer, lineLength As Integer)

        If imgStrideABS = 0 Then Exit Sub
        If lineLength < 0 Then posX += lineLength : lineLength *= -1

        Dim x As Integer
        Dim img_Height As Integer = imageBytes.Length \ imgStrideABS
        If posY < 0 Then Exit Sub
        If posY > img_Height - 1 Then Exit Sub

        ' A start left of the image shortens the line: posX -5 with length 20 becomes posX 0 with
        ' length 15.
        If posX < 0 Then lineLength += posX : posX = 0
        Dim sngPixStride As Double = imgBPP / 8.0
        Dim img_Width As Integer = imgStrideABS / sngPixStride


        ' Trims at the right: posX 95 with length 10 on a 100-pixel row becomes 100 - 95 - 1 = 4.
        If posX + lineLength - 1 > img_Width - 1 Then lineLength = img_Width - posX - 1

        Dim offsetB As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        ' Stops when the first pixel would not fit wholly inside the array.
        If offsetB > imageBytes.Length - imgBPP \ 8 Then Exit Sub

        Dim offsetBIncr As Double = imgBPP / 8.0
        Dim pixelColorBytes As Byte() = New Byte(3) {}
        ' Reversing the BitConverter bytes, on a little-endian machine, puts the top byte first;
        ' each depth then uses the trailing bytes, so &H00112233 at 24 bpp writes 11, 22, 33 in
        ' that order.
        pixelColorBytes = BitConverter.GetBytes(pixelColorINT)
        Array.Reverse(pixelColorBytes)

        ' At 1 bpp the offset is a fractional byte index: the whole part picks the byte and the
        ' fraction, through ImageBytes_1bit_GetBitPosFromDecimal, picks the bit. Color 1 sets the
        ' bit; any other value clears it.
        If imgBPP = 1 Then
            Dim offsetINT, byteINT, byte1, bit1 As Integer
            Dim byteX As Byte
            For x = 0 To lineLength - 1
                ' Assigning a Double to an Integer rounds to nearest, so when it rounds up the
                ' next line steps back one: 12.75 gives 13, then 12.
                offsetINT = offsetB
                If offsetINT > offsetB Then offsetINT -= 1
                byteX = imageBytes(offsetINT)
                bit1 = ImageBytes_1bit_GetBitPosFromDecimal(offsetB - offsetINT)
                If pixelColorINT = 1 Then
                    imageBytes(offsetINT) = byteX Or DIB_TwoPowers(bit1)
                Else
                    imageBytes(offsetINT) = byteX And (255 Xor DIB_TwoPowers(bit1))
                End If
                offsetB += offsetBIncr
            Next
        Else

            ' Longer lines go through ArrayB_PatternFill; each case first shifts the pixel's
            ' trailing bytes to the front so the pattern's first 1 to 4 bytes are one pixel, and
            ' the fill ends at offsetB plus lineLength pixels.
            If lineLength > 20 Then   '  this is wildly fast

                Select Case imgBPP
                    Case 8
                        pixelColorBytes(0) = pixelColorBytes(3)
                        ArrayB_PatternFill(imageBytes, offsetB + offsetBIncr * lineLength, offsetB, pixelColorBytes, 1)
                    Case 16
                        pixelColorBytes(0) = pixelColorBytes(2)
                        pixelColorBytes(1) = pixelColorBytes(3)
                        ArrayB_PatternFill(imageBytes, offsetB + offsetBIncr * lineLength, offsetB, pixelColorBytes, 2)
                    Case 24
                        pixelColorBytes(0) = pixelColorBytes(1)
                        pixelColorBytes(1) = pixelColorBytes(2)
                        pixelColorBytes(2) = pixelColorBytes(3)
                        ArrayB_PatternFill(imageBytes, offsetB + offsetBIncr * lineLength, offsetB, pixelColorBytes, 3)
                    Case 32
                        ArrayB_PatternFill(imageBytes, offsetB + offsetBIncr * lineLength, offsetB, pixelColorBytes, 4)
                End Select

            Else  ' this is fast

                ' Short lines copy one pixel at a time from the same trailing bytes.
                Select Case imgBPP
                    Case 8
                        For x = 0 To lineLength - 1
                            imageBytes(offsetB) = pixelColorBytes(3)
                            offsetB += offsetBIncr
                        Next
                    Case 16
                        For x = 0 To lineLength - 1
                            Array.Copy(pixelColorBytes, 2, imageBytes, CInt(offsetB), 2)
                            offsetB += offsetBIncr
                        Next
                    Case 24
                        For x = 0 To lineLength - 1
                            Array.Copy(pixelColorBytes, 1, imageBytes, CInt(offsetB), 3)
                            offsetB += offsetBIncr
                        Next
                    Case 32
                        For x = 0 To lineLength - 1
                            Array.Copy(pixelColorBytes, 0, imageBytes, CInt(offsetB), 4)
                            offsetB += offsetBIncr
                        Next
                End Select

            End If

        End If
    End Sub
    ''' <summary>
    ''' Writes one pixel at posX, posY in the byte layout shared with ImageBytes_DrawHLine. A zero
    ''' stride, negative coordinates or an offset past the last whole pixel leave the array
    ''' unchanged, as does a bit depth other than 1, 8, 16, 24 or 32. At 1 bpp a color of 1 sets the
    ''' bit and anything else clears it.
    ''' </summary>
    Public Sub ImageBytes_SetPixel(ByRef imageBytes() As Byte, posX As Integer, posY As Integer, imgBPP As Integer, imgStrideABS As Integer, pixelColorINT As Integer)
        'colorValue = &H23343434 (4 bytes, page 35, byte0 = 35, byte1 = 52, byte2 = 52, byte3 = 52)
        'RGB(52,52,52)
        If imgStrideABS = 0 Then Exit Sub
        If posX < 0 OrElse posY < 0 Then Exit Sub

        Dim offsetB As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        ' For example, a 300-byte array at 24 bpp accepts offsets up to 297, so the 3-byte write
        ' always fits.
        If offsetB > imageBytes.Length - imgBPP \ 8 Then Exit Sub

        If imgBPP = 1 Then
            Dim offsetINT, byteINT, byte1, bit1 As Integer
            Dim byteX As Byte
            ' Same round-then-step-back floor as in ImageBytes_DrawHLine, since Integer assignment
            ' rounds to nearest.
            offsetINT = offsetB
            If offsetINT > offsetB Then
                offsetINT -= 1
            End If

            byteX = imageBytes(offsetINT)
            bit1 = ImageBytes_1bit_GetBitPosFromDecimal(offsetB - offsetINT)
            If pixelColorINT = 1 Then
                imageBytes(offsetINT) = byteX Or DIB_TwoPowers(bit1)
            Else
                imageBytes(offsetINT) = byteX And (255 Xor DIB_TwoPowers(bit1))
            End If
        Else
            Dim pixelColorBytes As Byte() = New Byte(3) {}
            pixelColorBytes = BitConverter.GetBytes(pixelColorINT)
            Array.Reverse(pixelColorBytes)
            Select Case imgBPP
                Case 8
                    imageBytes(CInt(offsetB)) = pixelColorBytes(3)
                Case 16
                    Array.Copy(pixelColorBytes, 2, imageBytes, CInt(offsetB), 2)
                Case 24
                    Array.Copy(pixelColorBytes, 1, imageBytes, CInt(offsetB), 3)
                Case 32
                    Array.Copy(pixelColorBytes, 0, imageBytes, CInt(offsetB), 4)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Multiplies two colors channel by channel, each byte scaled to 0..1, so white leaves a
    ''' channel unchanged and black zeroes it: 128 times 255 gives 128 and 128 times 128 gives
    ''' 64.25, stored as 64. All four bytes, including the top one, are blended. At 1 bpp the
    ''' product of two 0 or 1 values acts as a logical AND.
    ''' </summary>
    Public Function ImageBytes_BlendColors_Multiply(ByVal color1 As Integer, ByVal color2 As Integer, ByVal imgBPP As Integer) As Integer
        Dim byteColor1() As Byte
        Dim byteColor2() As Byte
        Dim byteColor() As Byte
        Dim intColor As Integer
        If imgBPP = 1 Then Return color1 * color2

        byteColor1 = New Byte(3) {}
        byteColor2 = New Byte(3) {}
        byteColor1 = BitConverter.GetBytes(color1)
        byteColor2 = BitConverter.GetBytes(color2)
        byteColor = New Byte(3) {}
        ' Assigning the Double result to intColor rounds it to the nearest whole value before it
        ' is stored as a byte.
        intColor = byteColor1(0) / 255 * (byteColor2(0) / 255) * 255
        byteColor(0) = intColor
        intColor = byteColor1(1) / 255 * (byteColor2(1) / 255) * 255
        byteColor(1) = intColor
        intColor = byteColor1(2) / 255 * (byteColor2(2) / 255) * 255
        byteColor(2) = intColor
        intColor = byteColor1(3) / 255 * (byteColor2(3) / 255) * 255
        byteColor(3) = intColor
        intColor = BitConverter.ToInt32(byteColor, 0)
        Return intColor
    End Function
    ''' <summary>
    ''' Reads one pixel into retPixelColorINT: 0 or 1 at 1 bpp, the raw byte at 8 bpp, and at 16 and
    ''' 24 bpp the bytes with the first as the most significant, matching the order
    ''' ImageBytes_SetPixel writes. Negative coordinates or an offset past the last whole pixel
    ''' return without touching retPixelColorINT, so the caller's previous value remains.
    ''' </summary>
    Public Sub ImageBytes_GetPixel(ByRef imageBytes() As Byte, posX As Integer, posY As Integer, imgBPP As Integer, imgStrideABS As Integer, ByRef retPixelColorINT As Integer)

        If posX < 0 OrElse posY < 0 Then Exit Sub

        Dim offsetB As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        If offsetB > imageBytes.Length - imgBPP \ 8 Then Exit Sub

        Dim offsetINT, byteINT, byte1, bit1 As Integer
        Dim byteX As Byte

        If imgBPP = 1 Then
            offsetINT = offsetB
            If offsetINT > offsetB Then offsetINT -= 1
            byteX = imageBytes(offsetINT)
            bit1 = ImageBytes_1bit_GetBitPosFromDecimal(offsetB - offsetINT)
            Dim bitON As Boolean = INT32_GetBitAsBOOL(byteX, bit1)
            If bitON = True Then
                retPixelColorINT = 1
            Else
                retPixelColorINT = 0
            End If
        Else
            If imgBPP = 8 Then
                retPixelColorINT = CInt(imageBytes(CInt(offsetB)))
            ElseIf imgBPP = 16 Then
                ' The first byte is the high byte: bytes 12 and 34 read back as 12 * 256 + 34 =
                ' 3106.
                retPixelColorINT = CInt(imageBytes(CInt(offsetB) + 0)) * 256 + CInt(imageBytes(CInt(offsetB) + 1))
            ElseIf imgBPP = 24 Then
                retPixelColorINT = CInt(imageBytes(CInt(offsetB) + 0)) * 256 * 256 + CInt(imageBytes(CInt(offsetB) + 1)) * 256 + CInt(imageBytes(CInt(offsetB) + 2))
            ElseIf imgBPP = 32 Then
                retPixelColorINT = BitConverter.ToInt32(imageBytes, CInt(offsetB))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies newBytes into the bitmap's pixel memory through LockBits in the bitmap's own pixel
    ''' format, so newBytes must already be in that format and row stride. For a bottom-up bitmap
    ''' (negative stride) rows are copied one at a time with the pointer stepping backwards, so
    ''' newBytes is read top row first in both cases. For a top-down bitmap the whole array is
    ''' copied in one call, so it must fit in the locked buffer.
    ''' </summary>
    Public Sub Image_PutBytes(objBMP As Bitmap, ByRef newBytes() As Byte)

        Dim originalPIXBitsPerPixel As System.Drawing.Imaging.PixelFormat = objBMP.PixelFormat
        If originalPIXBitsPerPixel = Imaging.PixelFormat.Format32bppRgb Then originalPIXBitsPerPixel = Imaging.PixelFormat.Format24bppRgb

        Dim bmData As Drawing.Imaging.BitmapData = Nothing
        bmData = objBMP.LockBits(New Rectangle(0, 0, objBMP.Width, objBMP.Height), ImageLockMode.ReadWrite, objBMP.PixelFormat)

        Dim scan0 As IntPtr = bmData.Scan0
        Dim widthPIXELS As Integer = objBMP.Width
        If widthPIXELS Mod 32 <> 0 Then widthPIXELS += 32 - objBMP.Width Mod 32
        Dim stride As Integer = bmData.Stride
        Dim strideABS As Integer = Math.Abs(stride)
        If stride < 0 Then
            Dim intSRC As Integer = 0
            Dim y As Integer
            Dim vScan0 As IntPtr = scan0
            For y = 0 To objBMP.Height - 1
                Marshal.Copy(newBytes, intSRC, vScan0, strideABS)
                vScan0 = IntPtr_Add(vScan0, stride)
                intSRC += strideABS
            Next
        Else
            Marshal.Copy(newBytes, 0, scan0, newBytes.Length)
        End If

        ' UnlockBits writes the copied bytes back into the bitmap; until then the changes are not
        ' part of it.
        objBMP.UnlockBits(bmData)
    End Sub
    ''' <summary>
    ''' DestroyIcon from user32 releases an icon handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Private Function IconHandle_Destroy(hIcon As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Gets the icon from ExtractAssociatedIcon for FilePath, wraps its handle in an Icon and draws
    ''' it scaled onto a new retWidth by retHeight bitmap, which the caller owns. The temporary
    ''' bitmap and Icon are disposed before the handle is released, since both were built from it.
    ''' </summary>
    Public Function Icon_GetImageFromFile(aHandle As IntPtr, FilePath As String, retWidth As Integer, retHeight As Integer, Optional ByRef iconIndex As Short = 0) As System.Drawing.Bitmap
        'PNG image source size: OK
        Dim retIcon As Icon
        Dim retBMP As Bitmap
        Dim retBMP1 As Bitmap
        Dim sb As StringBuilder

        sb = New StringBuilder(FilePath)

        Dim res As IntPtr = ExtractAssociatedIcon(aHandle, FilePath, iconIndex)
        retIcon = Drawing.Icon.FromHandle(res)

        retBMP = retIcon.ToBitmap
        retBMP1 = New Bitmap(retWidth, retHeight)
        Dim g As Graphics = Graphics.FromImage(retBMP1)
        g.DrawImage(retBMP, 0, 0, retWidth, retHeight)
        g.Dispose()

        retBMP.Dispose()
        retIcon.Dispose()
        ' Icon.FromHandle does not take ownership of the handle, so disposing the Icon leaves it
        ' open and it is destroyed here.
        IconHandle_Destroy(res)
        Return retBMP1
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is missing or extraction throws; otherwise the associated icon
    ''' resized to retWidth by retHeight through the Bitmap scaling constructor.
    ''' </summary>
    Public Function Icon_GetImageFromFile_OLD(FilePath As String, retWidth As Integer, retHeight As Integer) As System.Drawing.Bitmap
        'PNG image source size: OK
        If File.Exists(FilePath) = False Then
            Return Nothing
        End If
        Dim retIcon As Icon
        Dim retBMP As Bitmap

        Try
            retIcon = Drawing.Icon.ExtractAssociatedIcon(FilePath)
        Catch exc As Exception
            Return Nothing
        End Try
        Dim tmpBMP As Bitmap = retIcon.ToBitmap
        retBMP = New Bitmap(tmpBMP, retWidth, retHeight)
        tmpBMP.Dispose()
        Icon_GetImageFromFile_OLD = retBMP
        retIcon.Dispose()
        retBMP = Nothing

    End Function
    ''' <summary>
    ''' Fits an image into a maxWidth by maxHeight box keeping its aspect ratio, first taking the
    ''' full width and then shrinking to the height if needed. 400 by 300 in 200 by 200 gives 200 by
    ''' 150; 300 by 600 gives height 400, so it becomes 200 high and 100 wide. Smaller images are
    ''' scaled up too: 50 by 50 in 200 by 200 gives 200 by 200.
    ''' </summary>
    Public Sub DC_GetImageDisplaySize(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef dispWidth As Integer, ByRef dispHeight As Integer, ByVal maxWidth As Integer, ByVal maxHeight As Integer)
        Dim retW As Integer
        Dim retH As Integer
        Dim sngImgAspectRatio As Double = (imgWidth) / CDbl(imgHeight)

        retW = maxWidth
        retH = maxHeight

        retW = maxWidth
        retH = retW / sngImgAspectRatio
        If imgWidth > maxWidth Then
            retW = maxWidth
            retH = retW / sngImgAspectRatio
        End If

        If retH > maxHeight Then
            retH = maxHeight
            retW = retH * sngImgAspectRatio
        End If

        dispWidth = retW
        dispHeight = retH
    End Sub
    ''' <summary>
    ''' Picks the first installed encoder with the JPEG MIME type and one Quality parameter set from
    ''' qualityPct. It returns True every time; retCodecInfo stays Nothing when no JPEG encoder is
    ''' found.
    ''' </summary>
    Public Function Image_GetJpegCodec(qualityPct As Integer, ByRef retEncoderParams As EncoderParameters, ByRef retCodecInfo As ImageCodecInfo) As Boolean
        Dim arrCodecInfo As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        Dim ii As Integer
        Dim codecFND As ImageCodecInfo = Nothing
        Dim retEncoderParams1 As EncoderParameters = New EncoderParameters()

        For ii = 0 To arrCodecInfo.Length - 1
            If arrCodecInfo(ii).MimeType = "image/jpeg" Then
                codecFND = arrCodecInfo(ii)
                Exit For
            End If
        Next

        retEncoderParams1.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(qualityPct))
        retEncoderParams = retEncoderParams1
        retCodecInfo = codecFND
        Return True
    End Function
    Public Function Image_GetTIFFCodec(colorDepth As Integer, ByRef retEncoderParams As EncoderParameters, ByRef retCodecInfo As ImageCodecInfo,
                                       Optional multiFrame As Boolean = False) As Boolean
        ' The count must equal the slots filled below: ColorDepth and Compression make 2, and
        ' multiFrame adds two SaveFlag entries for 4.
        Dim paramCount As Integer = 1
        paramCount += 1
        If multiFrame = True Then paramCount += 2

        Dim arrCodecInfo As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        Dim ii As Integer
        Dim codecFND As ImageCodecInfo = Nothing
        Dim retEncoderParams1 As EncoderParameters = New EncoderParameters(paramCount)

        For ii = 0 To arrCodecInfo.Length - 1
            If arrCodecInfo(ii).MimeType = "image/tiff" Then
                codecFND = arrCodecInfo(ii)
                Exit For
            End If
        Next

        Dim pi As Integer = 0
        retEncoderParams1.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, CLng(colorDepth))
        pi += 1

        ' 1-bit images get CCITT4 compression; every other depth gets LZW.
        If colorDepth = 1 Then
            retEncoderParams1.Param(pi) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
            pi += 1
        Else
            retEncoderParams1.Param(pi) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionLZW))
            pi += 1
        End If

        ' The two SaveFlag entries mark a multi-frame save with pages as the frame dimension.
        If multiFrame = True Then
            retEncoderParams1.Param(pi) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.MultiFrame))
            pi += 1
            retEncoderParams1.Param(pi) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
            pi += 1
        End If

        retEncoderParams = retEncoderParams1
        retCodecInfo = codecFND
        Return True
    End Function
    ''' <summary>
    ''' Returns the monitor handle that MonitorFromPoint gives for a screen point, suitable for
    ''' Display_GetDPI.
    ''' </summary>
    Public Function Display_GetMonitorFromPoint(pt As System.Drawing.Point) As IntPtr
        Return MonitorFromPoint(pt, 0)
    End Function
    ''' <summary>
    ''' Fills retDPIx and retDPIy through GetDpiForMonitor for the given monitor handle.
    ''' </summary>
    Public Sub Display_GetDPI(hMonitor As IntPtr, ByRef retDPIx As UInt32, ByRef retDPIy As UInt32)
        GetDpiForMonitor(hMonitor, 2, retDPIx, retDPIy)
    End Sub
    ''' <summary>
    ''' Keeps the first byte of every 3-byte pixel, treating the array as rows with no padding; a
    ''' 30-byte array becomes 10 bytes.
    ''' </summary>
    Public Sub ArrayB_BGRtoG(ByRef mainArray() As Byte)
        Dim newArrLen As Integer = mainArray.Length \ 3
        Dim newArr(newArrLen - 1) As Byte
        Dim i As Integer
        Dim newI As Integer = 0
        Dim valK As Byte = 0
        For i = 0 To mainArray.Length - 1 Step 3
            newArr(newI) = mainArray(i)
            newI += 1
        Next
        mainArray = newArr
    End Sub
    ''' <summary>
    ''' Same reduction for an image with padded rows: any bytes beyond width times height times 3
    ''' are spread evenly over the rows as per-row padding. Width 10 and height 4 need 30 bytes per
    ''' row; a 128-byte array leaves 8 extra, 2 per row, so each row advances 32 bytes.
    ''' </summary>
    Public Sub ArrayB_BGRtoG(ByRef mainArray() As Byte, imgWidth As Integer, imgHeight As Integer)
        Dim newArrLen As Integer = imgWidth * imgHeight
        Dim newArr(newArrLen - 1) As Byte
        Dim i1 As Integer
        Dim newI As Integer = 0
        Dim i2 As Integer
        Dim valK As Byte = 0
        Dim stepsPerPixel As Integer = 3
        Dim stepsPerRow As Integer = imgWidth * stepsPerPixel
        If mainArray.Length > newArrLen * stepsPerPixel Then
            Dim difBytes As Integer = mainArray.Length - newArrLen * stepsPerPixel
            Dim bytesPerRow As Integer = difBytes \ imgHeight
            stepsPerRow += bytesPerRow
        End If
        Dim iFROM As Integer = 0
        Dim i As Integer = 0
        For i1 = 0 To imgHeight - 1
            i = 0
            For i2 = 0 To imgWidth - 1
                ' iFROM is the start of the current source row and i the offset of the pixel
                ' within it, so row padding is skipped.
                newArr(newI) = mainArray(iFROM + i)
                newI += 1
                i += stepsPerPixel
            Next
            iFROM += stepsPerRow
        Next

        mainArray = newArr
    End Sub
    ''' <summary>
    ''' Repeats each 8-bit value three times, giving a gray 24-bit pixel with equal channels; 10
    ''' bytes become 30 with no row padding added.
    ''' </summary>
    Public Sub ArrayB_8bit_to24bit(ByRef mainArray() As Byte, ByRef ret24bitBytes() As Byte)
        Dim newLen As Integer = mainArray.Length * 3
        ret24bitBytes = New Byte(newLen - 1) {}
        Dim newIndex As Integer = 0
        Dim i As Integer
        For i = 0 To mainArray.Length - 1
            ret24bitBytes(newIndex) = mainArray(i) : newIndex += 1
            ret24bitBytes(newIndex) = mainArray(i) : newIndex += 1
            ret24bitBytes(newIndex) = mainArray(i) : newIndex += 1
        Next
    End Sub
    Public Sub ArrayB_1bitTo24bit(ByRef mainArray() As Byte, imgWidth As Integer, imgHeight As Integer, Optional startRowsOnInt32Boundaries As Boolean = True)
        Dim maxPixels As Integer = imgWidth * imgHeight
        Dim arrLenBits As Double = maxPixels * 24
        Dim newArrLen As Integer = maxPixels * 24
        If arrLenBits > newArrLen Then newArrLen += 1

        Dim bytesPerRow As Double = imgWidth * 8
        Dim npPerRow As Integer = imgWidth * 8
        If bytesPerRow > npPerRow Then npPerRow += 1

        Dim actualImgWidth As Integer = imgWidth
        If imgWidth Mod 4 <> 0 Then actualImgWidth += 4 - imgWidth Mod 4

        If startRowsOnInt32Boundaries = True Then newArrLen = actualImgWidth * imgHeight

        Dim retBytes(newArrLen - 1) As Byte

        Dim x As Integer
        Dim y As Integer
        Dim byteIndex As Integer = 0
        Dim bitIndex As Integer = 7
        Dim totpix As Integer = 0
        Dim pixNum1 As Integer
        Dim pixBIT1 As Boolean
        Dim mainArrayVal As Byte

        For y = 0 To imgHeight - 1
            pixNum1 = imgWidth * y
            totpix = actualImgWidth * y
            If pixNum1 Mod 8 = 0 Then
                bitIndex = 7
                byteIndex = pixNum1 \ 8
            Else
                bitIndex = 8 - pixNum1 Mod 8
                byteIndex = (pixNum1 - pixNum1 Mod 8) \ 8
            End If

            For x = 0 To imgWidth - 1
                mainArrayVal = mainArray(byteIndex) And Math.Pow(2, bitIndex)
                pixBIT1 = CBool(mainArrayVal)

                bitIndex -= 1
                If bitIndex < 0 Then
                    bitIndex = 7 : byteIndex += 1
                End If

                totpix += 3
            Next
        Next
    End Sub
    ''' <summary>
    ''' Turns a 24-bit array into 1-bit by testing the first byte of each pixel against bwCutoff,
    ''' strictly greater giving a set bit, and packs 8 pixels per byte from bit 7 down. Source rows
    ''' are read end to end with no padding, and each row starts a new output byte. mainArray is
    ''' replaced by the packed result.
    ''' </summary>
    Public Sub ArrayB_24bitTo1bit(ByRef mainArray() As Byte, imgWidth As Integer, imgHeight As Integer, Optional bwCutoff As Integer = 127, Optional startRowsOnByteBoundaries As Boolean = True)
        Dim maxPixels_dub As Double = mainArray.Length / 24
        ' 1 bit per 3 source bytes is 1 output byte per 24 source bytes, rounded up: 300 bytes
        ' hold 100 pixels and need 13 bytes.
        Dim newArrLen As Integer = mainArray.Length \ 24
        If maxPixels_dub > newArrLen Then newArrLen += 1

        ' Bytes per output row, rounded up: width 10 needs 2.
        Dim bytesPerRow As Double = imgWidth / 8
        Dim npPerRow As Integer = imgWidth \ 8
        If bytesPerRow > npPerRow Then npPerRow += 1

        If startRowsOnByteBoundaries = True Then newArrLen = npPerRow * imgHeight

        Dim retBytes(newArrLen - 1) As Byte
        Dim bitIndex As Integer = 7
        Dim pixIndex As Integer = 0
        Dim x As Integer
        Dim valK As Byte = 0

        For x = 0 To mainArray.Length - 1 Step 3
            If mainArray(x) > bwCutoff Then
                retBytes(pixIndex) = retBytes(pixIndex) Or Math.Pow(2, bitIndex)
            End If
            bitIndex -= 1
            If bitIndex < 0 Then
                bitIndex = 7
                pixIndex += 1
            ElseIf x > 0 AndAlso (x + 3) \ 3 Mod imgWidth = 0 Then
                bitIndex = 7
                pixIndex += 1
            End If
        Next

        ' Keeps bytes up to the last one written to.
        If bitIndex = 7 Then ReDim Preserve retBytes(pixIndex - 1) Else ReDim Preserve retBytes(pixIndex)

        ' Replaces the caller's array, since mainArray is ByRef.
        mainArray = retBytes
    End Sub
End Module
