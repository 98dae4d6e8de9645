Imports System.Drawing
Imports System.Drawing.Drawing2D
Partial Module modDC


#Region "Internal (private) constants and variables"

    'GDI handle caching

#End Region

#Region "Private HDC (handle to draw context) caching"

#End Region

#Region "Miscellaneous HDC Commands"

    Public Function hDC_GetDIBpointer(ByVal hDC As IntPtr) As IntPtr
        'retrieve object handles currently selected into hDC
        Dim tmpBMP As IntPtr = GetCurrentObject(hDC, OBJ_BITMAP)
        Dim retVal As IntPtr
        Dim tmpInfo1 As Integer = 0
        Dim tmpInfo2 As Integer = 0
        Dim tmpInfo3 As Integer = 0
        Dim tmpInfo4 As Integer = 0
        Dim tmpInfo5 As Integer = 0
        retVal = hDIB_GetInfo(tmpBMP, tmpInfo1, tmpInfo2, tmpInfo3, tmpInfo4, tmpInfo5)
        ' A bitmap that hDIB_GetInfo recognises wins; the cache is searched only when it returns
        ' zero, and zero comes back if hDC is found in neither.
        If retVal <> IntPtr.Zero Then Return retVal
        ' Unlike hDC_GetOpenHandles, this scan does not lock hDC_LoadedHandles.
        For lNdx As Integer = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(lNdx).hdc = hDC Then
                'get info for specified dib (hDC) and return its pointer
                Dim hDIB As IntPtr = hDC_LoadedHandles(lNdx).currBMP
                Dim dibInfo1 As Integer = 0
                Dim dibInfo2 As Integer = 0
                Dim dibInfo3 As Integer = 0
                Dim dibInfo4 As Integer = 0
                Dim dibInfo5 As Integer = 0
                Dim dibPtr As IntPtr = hDIB_GetInfo(hDIB, dibInfo1, dibInfo2, dibInfo3, dibInfo4, dibInfo5)
                Return hDC_LoadedHandles(lNdx).currPtr
            End If
        Next lNdx
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Halves both resolutions together until the pixel count fits, so the aspect ratio is kept.
    ''' Example: 2000 x 3000 at 300 dpi with a limit of 2,000,000 is 6,000,000 pixels; one halving
    ''' gives 150 dpi and 1000 x 1500. Input DPIs must be nonzero and outMaxPixels not negative, or
    ''' the loop never exits.
    ''' </summary>
    Public Sub Image_ScaleSizeAndResolution(ByVal inpWidth As Double, inpHeight As Double, inpDPIx As Double, inpDPIy As Double, ByVal outMaxPixels As Integer, ByRef outWidth As Double, ByRef outHeight As Double, ByRef outDPIx As Double, ByRef outDPIy As Double, Optional ByVal inpPosX As Double = 0, Optional ByVal inpPosY As Double = 0, Optional ByRef outPosX As Double = 0, Optional ByRef outPosY As Double = 0)

        'make sure output variables are initialized (to input values)
        outDPIx = inpDPIx
        outDPIy = inpDPIy
        outWidth = inpWidth
        outHeight = inpHeight

        Dim tmpNewDPIx As Double = outDPIx
        Dim tmpNewDPIy As Double = outDPIy

        Do
            Dim tmpNewPixelTotal As Double
            tmpNewPixelTotal = (inpWidth * tmpNewDPIx / inpDPIx) * (inpHeight * tmpNewDPIy / inpDPIy)
            If tmpNewPixelTotal <= outMaxPixels Then
                Exit Do
            Else
                'must decrease resolution
                tmpNewDPIx /= 2
                tmpNewDPIy /= 2
                'continue the loop until below max (automatically resolved)
            End If
        Loop
        'return new resolution and size
        outDPIx = Math_RoundDecimalUp(tmpNewDPIx)
        ' Sizes are worked out from the rounded-up DPI, so they can run slightly over the limit:
        ' 300 dpi halved three times is 37.5, rounded to 38, and a width of 2000 becomes 254
        ' rather than 250.
        outDPIy = Math_RoundDecimalUp(tmpNewDPIy)
        outWidth = Math_RoundDecimalUp(inpWidth * (outDPIx / inpDPIx))
        outHeight = Math_RoundDecimalUp(inpHeight * (outDPIy / inpDPIy))
        outPosX = Math_RoundDecimalUp(inpPosX * (outDPIx / inpDPIx))
        outPosY = Math_RoundDecimalUp(inpPosY * (outDPIy / inpDPIy))
    End Sub

    ''' <summary>
    ''' Same steps as the Double overload; "/" gives floating-point division, so Integer inputs
    ''' don't truncate the ratios.
    ''' </summary>
    Public Sub Image_ScaleSizeAndResolution(ByVal inpWidth As Integer, inpHeight As Integer, inpDPIx As Integer, inpDPIy As Integer, ByVal outMaxPixels As Integer, ByRef outWidth As Integer, ByRef outHeight As Integer, ByRef outDPIx As Integer, ByRef outDPIy As Integer, Optional ByVal inpPosX As Integer = 0, Optional ByVal inpPosY As Integer = 0, Optional ByRef outPosX As Integer = 0, Optional ByRef outPosY As Integer = 0)

        'make sure output variables are initialized (to input values)
        outDPIx = inpDPIx
        outDPIy = inpDPIy
        outWidth = inpWidth
        outHeight = inpHeight

        Dim tmpNewDPIx As Double = outDPIx
        Dim tmpNewDPIy As Double = outDPIy

        Do
            Dim tmpNewPixelTotal As Double
            tmpNewPixelTotal = (inpWidth * tmpNewDPIx / inpDPIx) * (inpHeight * tmpNewDPIy / inpDPIy)
            If tmpNewPixelTotal <= outMaxPixels Then
                Exit Do
            Else
                'must decrease resolution
                tmpNewDPIx /= 2
                tmpNewDPIy /= 2
                'continue the loop until below max (automatically resolved)
            End If
        Loop
        'return new resolution and size
        outDPIx = Math_RoundDecimalUp(tmpNewDPIx)
        outDPIy = Math_RoundDecimalUp(tmpNewDPIy)
        outWidth = Math_RoundDecimalUp(inpWidth * (outDPIx / inpDPIx))
        outHeight = Math_RoundDecimalUp(inpHeight * (outDPIy / inpDPIy))
        outPosX = Math_RoundDecimalUp(inpPosX * (outDPIx / inpDPIx))
        outPosY = Math_RoundDecimalUp(inpPosY * (outDPIy / inpDPIy))
    End Sub

    ''' <summary>
    ''' The Integer conversion rounds to nearest even, and 1 is added only when that went below the
    ''' input, so the result is the ceiling: 2.5 gives 2 then 3, 2.7 gives 3, -2.7 gives -3 then -2.
    ''' </summary>
    Private Function Math_RoundDecimalUp(ByVal inpDecVal As Double) As Integer
        Dim tmpVal As Integer = inpDecVal
        If inpDecVal > tmpVal Then tmpVal += 1
        Return tmpVal
    End Function

    Public Sub hDC_GetOpenHandles(ByRef retArray() As IntPtr, ByRef retCount As Integer)
        'retrieve array of used handles (allocated and not "free")

        retCount = 0
        SyncLock hDC_LoadedHandles
            For lNdx As Integer = 0 To hDC_MaxHandles
                If hDC_LoadedHandles(lNdx).hdc <> IntPtr.Zero Then
                    ' retArray grows by one entry per handle found and is left untouched when none
                    ' are found, so callers must go by retCount, not its length.
                    ReDim Preserve retArray(retCount)
                    retArray(retCount) = hDC_LoadedHandles(lNdx).hdc
                    retCount += 1
                End If
            Next lNdx
        End SyncLock
    End Sub

    Public Function hDC_Destroy(ByRef theDC As IntPtr) As Boolean
        If theDC = IntPtr.Zero Then Return True
        Dim bAns As Boolean = False

        '*get the object handles for the hdc
        Dim theBMP As IntPtr, thePen As IntPtr, theImg As IntPtr, theFont As IntPtr, thePtr As IntPtr, thePal As IntPtr

        ' The object handles must be read before DeleteDC, since the DC can't be queried
        ' afterwards.
        Call hDC_GetObjectHandles(theDC, theBMP, thePen, theImg, theFont, thePtr, thePal)

        'destroy the various objects
        Call DeleteDC(theDC)

        ' The objects are deleted only after their DC, so none is still selected into it when it
        ' is deleted.
        Call hPal_Destroy(thePal)
        Call hPen_Destroy(thePen)
        Call hFont_Destroy(theFont)
        Call hDIB_Destroy(theBMP)

        ' Clears the caller's handle, so a second call takes the early return for a zero handle
        ' and does nothing.
        theDC = IntPtr.Zero
        Return True
    End Function

    Public Sub hDC_SetPixel(ByVal imageDC As IntPtr, ByVal pxlX As Integer, ByVal pxlY As Integer, ByVal pxlColor As Integer)
        SetPixelV(imageDC, pxlX, pxlY, pxlColor)
    End Sub

    Public Function ImageFile_GetFileProps(ByVal imgFileName As String, ByRef imgFileModDate As String, ByRef imgFileModTime As String, ByRef imgFileAttribs As String) As Boolean

        If Not ImageFile_FileExists(imgFileName) Then
            imgFileModDate = ""
            imgFileModTime = ""
            imgFileAttribs = ""
            Return False
        End If

        'Retrieve all of the file information:
        ' Date/Time
        ' Attributes

        Dim tmpString As String

        'Get the modification date and break it up into components
        tmpString = FileDateTime(imgFileName)
        ' Splits the text of FileDateTime at the first space. At exactly midnight the text has no
        ' time part, so the time comes back empty.
        Dim tmpInt As Integer = InStr(tmpString, " ")
        Dim tmpDate As String
        Dim tmpTime As String
        If tmpInt > 0 Then
            tmpDate = Left(tmpString, tmpInt - 1)
            tmpTime = Mid(tmpString, tmpInt + 1)
        Else
            tmpDate = tmpString
            tmpTime = ""
        End If
        tmpInt = GetAttr(imgFileName)
        tmpString = ""
        ' The letters always come in the order A, R, S, H, D; a read-only archived file gives
        ' "AR".
        If (tmpInt And FileAttribute.Archive) = FileAttribute.Archive Then tmpString &= "A"
        If (tmpInt And FileAttribute.ReadOnly) = FileAttribute.ReadOnly Then tmpString &= "R"
        If (tmpInt And FileAttribute.System) = FileAttribute.System Then tmpString &= "S"
        If (tmpInt And FileAttribute.Hidden) = FileAttribute.Hidden Then tmpString &= "H"
        If (tmpInt And FileAttribute.Directory) = FileAttribute.Directory Then tmpString &= "D"

        imgFileModDate = tmpDate
        imgFileModTime = tmpTime
        imgFileAttribs = tmpString
        Return True
    End Function

    Private Function ImageFile_FileExists(ByVal imageFileName As String) As Boolean

        Dim tmpFileName As String = ""

        On Error Resume Next
        If Trim(imageFileName) = "" Then Exit Function
        ' The attribute mask lets hidden, system and read-only files be found; a blank name
        ' returns False through the early exit, and an error leaves the name empty, which also
        ' gives False.
        tmpFileName = Dir$(imageFileName, vbReadOnly Or vbHidden Or vbSystem Or vbArchive)
        On Error GoTo 0

        Return Len(tmpFileName) > 0
    End Function

    Public Function Coordinate_Translate(ByVal inpVal As Integer, ByVal inpMin As Integer, ByVal inpMax As Integer, ByVal outMin As Integer, ByVal outMax As Integer, Optional ByVal addOffset As Integer = 0) As Integer

        Dim iOffset As Integer = 0

        'Description:
        '   Re-calibrates a value based on a subrange within a range.

        'reset to zero
        iOffset = inpMin * -1
        ' Shifts the input range so inpMin is 0; inpVal then holds its distance from the original
        ' minimum.
        inpMin += iOffset
        inpMax += iOffset
        inpVal += iOffset

        Dim outVal As Double = 0
        Dim remainderPct As Double = 0

        If inpMin > inpMax Then
            'calculate percentage of total
            inpMin -= 1
            remainderPct = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            ' inpMax is taken as exclusive: the last value, inpMax - 1, maps to outMax. Example:
            ' 50 in 0 to 101 gives 50 / 100 = 0.5, and an output range of 0 to 200 gives 100. A
            ' span of 1 makes the divisor zero.
            inpMax -= 1
            remainderPct = inpVal / (inpMax - inpMin)
        End If

        Dim actDiff As Double = 0   'actual amount of difference between the min and max (this will be temporarily added to zero, multiplied by a percentage, then back to the lowest value


        Dim tmpMax As Double = 0

        'compensate for inverted ranges
        If outMin > outMax Then
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff
            tmpMax = outMin + tmpMax
        Else
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff + outMin
        End If

        outVal = tmpMax
        outVal += addOffset

        ' The Double result is rounded to nearest even on return, so 2.5 becomes 2.
        Return outVal
    End Function

    Public Function Coordinate_Translate(ByVal inpVal As Double, ByVal inpMin As Double, ByVal inpMax As Double, ByVal outMin As Integer, ByVal outMax As Integer, Optional ByVal addOffset As Integer = 0) As Integer

        Dim iOffset As Double = 0

        'Description:
        '   Re-calibrates a value based on a subrange within a range.

        'reset to zero
        iOffset = inpMin * -1
        inpMin += iOffset
        inpMax += iOffset
        inpVal += iOffset

        Dim outVal As Double = 0
        Dim remainderPct As Double = 0

        If inpMin > inpMax Then
            'calculate percentage of total
            inpMin -= 1
            remainderPct = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            inpMax -= 1
            remainderPct = inpVal / (inpMax - inpMin)
        End If

        Dim actDiff As Double = 0   'actual amount of difference between the min and max (this will be temporarily added to zero, multiplied by a percentage, then back to the lowest value


        Dim tmpMax As Double = 0

        'compensate for inverted ranges
        If outMin > outMax Then
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff
            tmpMax = outMin + tmpMax
        Else
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff + outMin
        End If

        outVal = tmpMax
        outVal += addOffset

        Return outVal
    End Function

    Public Function Coordinate_Translate(ByVal inpVal As Double, ByVal inpMin As Double, ByVal inpMax As Double, ByVal outMin As Double, ByVal outMax As Double, Optional ByVal addOffset As Integer = 0) As Double

        Dim iOffset As Double = 0

        'Description:
        '   Re-calibrates a value based on a subrange within a range.

        'reset to zero
        iOffset = inpMin * -1
        inpMin += iOffset
        inpMax += iOffset
        inpVal += iOffset

        Dim outVal As Double = 0
        Dim remainderPct As Double = 0

        If inpMin > inpMax Then
            'calculate percentage of total
            inpMin -= 1
            remainderPct = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            inpMax -= 1
            remainderPct = inpVal / (inpMax - inpMin)
        End If

        Dim actDiff As Double = 0   'actual amount of difference between the min and max (this will be temporarily added to zero, multiplied by a percentage, then back to the lowest value


        Dim tmpMax As Double = 0

        'compensate for inverted ranges
        If outMin > outMax Then
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff
            tmpMax = outMin + tmpMax
        Else
            actDiff = remainderPct * (outMax - outMin)
            tmpMax = actDiff + outMin
        End If

        outVal = tmpMax
        outVal += addOffset

        Return outVal
    End Function

    Public Function hDC_DrawImageDataS_Raster(ByVal imageDC As IntPtr, ByRef rasterData As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer, ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        Return hDC_DrawImageDataS_Raster_IMGBYTES(imageDC, rasterData, rasterWidth, rasterHeight, rasterBitDepth, dcXoffset, dcYoffset, rasterRotation, ColorTable, PadRowTo_Bits, rasterTransparentColor, resumeFromPreviousXY, onlyDraw1bits)
    End Function


    Public Function hDC_DrawImageDataS_Raster_IMGBYTES(ByVal imageDC As IntPtr, ByRef rasterData As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer, ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        ' rasterData holds one character per image byte.
        Dim rasterBytes(Len(rasterData) - 1) As Byte
        For i As Integer = 0 To rasterBytes.Length - 1
            rasterBytes(i) = CByte(Asc(rasterData.Chars(i)) And &HFF)
        Next
        Return hDC_DrawImageBytes_Raster(imageDC, rasterBytes, rasterBytes.Length, rasterWidth, rasterHeight, rasterBitDepth, dcXoffset, dcYoffset, rasterRotation, ColorTable, PadRowTo_Bits, rasterTransparentColor, resumeFromPreviousXY, onlyDraw1bits)
    End Function

    Public Function hDC_DrawImageDataS_Raster_BitString(ByVal imageDC As IntPtr, ByRef rasterBits As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer, ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        ' rasterBits holds one "0" or "1" character per pixel, rasterWidth to a row; each row is
        ' packed from bit 7 of a new byte.
        Dim numBits As Integer = Len(rasterBits)
        Dim rowBytes As Integer = (rasterWidth + 7) \ 8
        Dim rasterBytes(rowBytes * ((numBits + rasterWidth - 1) \ rasterWidth) - 1) As Byte
        Dim bytePos As Integer
        For i As Integer = 0 To numBits - 1
            bytePos = (i \ rasterWidth) * rowBytes + (i Mod rasterWidth) \ 8
            If rasterBits.Chars(i) = "1"c Then rasterBytes(bytePos) = rasterBytes(bytePos) Or CByte(128 >> ((i Mod rasterWidth) Mod 8))
        Next
        Return hDC_DrawImageBytes_Raster(imageDC, rasterBytes, rasterBytes.Length, rasterWidth, rasterHeight, rasterBitDepth, dcXoffset, dcYoffset, rasterRotation, ColorTable, PadRowTo_Bits, rasterTransparentColor, resumeFromPreviousXY, onlyDraw1bits)
    End Function

    ''' <summary>
    ''' Draws uncompressed raster data, rows top-down and pixels left to right, first pixel in the
    ''' high bits. Depths up to 8 index ColorTable (COLORREF values); 24 is three bytes R, G, B.
    ''' Each row is padded to a multiple of PadRowTo_Bits bits (0: to a byte). The raster is
    ''' turned clockwise by rasterRotation (0, 90, 180, 270) onto the DC at the offsets. Pixels of
    ''' rasterTransparentColor, and with onlyDraw1bits the pixels of value 0, are not drawn. With
    ''' resumeFromPreviousXY, data that follows on an unfinished raster on the same DC goes on
    ''' where the previous call stopped, at its offsets.
    ''' </summary>
    Public Function hDC_DrawImageBytes_Raster(ByVal imageDC As IntPtr, ByRef rasterBytes() As Byte, ByVal rasterNumBytes As Integer, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer, ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        If rasterWidth < 1 OrElse rasterHeight < 1 Then Return False
        If rasterBitDepth < 1 Then rasterBitDepth = 1
        If rasterNumBytes > rasterBytes.Length Then rasterNumBytes = rasterBytes.Length
        If PadRowTo_Bits < 1 Then PadRowTo_Bits = 8

        Dim currX As Integer = 0
        Dim currY As Integer = 0
        If resumeFromPreviousXY AndAlso imageDC = hdcDraw_PrevDC AndAlso hdcDraw_PrevImgY < rasterHeight Then
            currX = hdcDraw_PrevImgX
            currY = hdcDraw_PrevImgY
            dcXoffset = hdcDraw_PrevCrX
            dcYoffset = hdcDraw_PrevCrY
        End If

        Dim totalBits As Long = CLng(rasterNumBytes) * 8
        Dim bitPos As Long = 0
        Dim rowStartBit As Long = 0
        Dim pxlValue As Integer
        Dim pxlColor As Integer
        Dim pxlDraw As Boolean
        Dim runStart As Integer = -1
        Dim runColor As Integer = 0
        Dim b As Integer

        Do While currY < rasterHeight
            If bitPos + rasterBitDepth > totalBits Then Exit Do
            ' read one pixel, high bits first
            If rasterBitDepth = 24 Then
                b = CInt(bitPos \ 8)
                pxlValue = RGB(rasterBytes(b), rasterBytes(b + 1), rasterBytes(b + 2))
                pxlColor = pxlValue
            Else
                pxlValue = 0
                For i As Integer = 0 To rasterBitDepth - 1
                    b = CInt((bitPos + i) \ 8)
                    pxlValue = (pxlValue << 1) Or ((rasterBytes(b) >> (7 - CInt((bitPos + i) Mod 8))) And 1)
                Next
                If pxlValue <= UBound(ColorTable) Then pxlColor = ColorTable(pxlValue) Else pxlColor = ColorTable(UBound(ColorTable))
            End If
            bitPos += rasterBitDepth
            pxlDraw = (pxlColor <> rasterTransparentColor) AndAlso Not (onlyDraw1bits AndAlso pxlValue = 0)

            ' pixels of one colour in a row are drawn as one line
            If runStart >= 0 AndAlso (Not pxlDraw OrElse pxlColor <> runColor) Then
                hDC_DrawImageBytes_Raster_DrawRun(imageDC, runStart, currX - 1, currY, rasterWidth, rasterHeight, dcXoffset, dcYoffset, rasterRotation, runColor)
                runStart = -1
            End If
            If pxlDraw AndAlso runStart < 0 Then
                runStart = currX
                runColor = pxlColor
            End If

            currX += 1
            If currX >= rasterWidth Then
                If runStart >= 0 Then hDC_DrawImageBytes_Raster_DrawRun(imageDC, runStart, currX - 1, currY, rasterWidth, rasterHeight, dcXoffset, dcYoffset, rasterRotation, runColor)
                runStart = -1
                currX = 0
                currY += 1
                If (bitPos - rowStartBit) Mod PadRowTo_Bits <> 0 Then bitPos += PadRowTo_Bits - (bitPos - rowStartBit) Mod PadRowTo_Bits
                rowStartBit = bitPos
            End If
        Loop
        If runStart >= 0 Then hDC_DrawImageBytes_Raster_DrawRun(imageDC, runStart, currX - 1, currY, rasterWidth, rasterHeight, dcXoffset, dcYoffset, rasterRotation, runColor)

        hdcDraw_PrevDC = imageDC
        hdcDraw_PrevImgX = currX
        hdcDraw_PrevImgY = currY
        hdcDraw_PrevCrX = dcXoffset
        hdcDraw_PrevCrY = dcYoffset
        Return True
    End Function

    ''' <summary>
    ''' Draws pixels x1 to x2 of raster row y, turned clockwise by rasterRotation.
    ''' </summary>
    Private Sub hDC_DrawImageBytes_Raster_DrawRun(ByVal imageDC As IntPtr, ByVal x1 As Integer, ByVal x2 As Integer, ByVal y As Integer, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByVal runColor As Integer)
        Select Case rasterRotation
            Case 90
                hDC_DrawLine(imageDC, dcXoffset + rasterHeight - 1 - y, dcYoffset + x1, dcXoffset + rasterHeight - 1 - y, dcYoffset + x2, 1, runColor)
            Case 180
                hDC_DrawLine(imageDC, dcXoffset + rasterWidth - 1 - x2, dcYoffset + rasterHeight - 1 - y, dcXoffset + rasterWidth - 1 - x1, dcYoffset + rasterHeight - 1 - y, 1, runColor)
            Case 270
                hDC_DrawLine(imageDC, dcXoffset + y, dcYoffset + rasterWidth - 1 - x2, dcXoffset + y, dcYoffset + rasterWidth - 1 - x1, 1, runColor)
            Case Else
                hDC_DrawLine(imageDC, dcXoffset + x1, dcYoffset + y, dcXoffset + x2, dcYoffset + y, 1, runColor)
        End Select
    End Sub

    Public Function hDC_Flip(ByVal imageDC As IntPtr, Optional ByVal FlipVertical As Boolean = False) As Boolean

        Dim retVal As Integer

        Dim tmpWidth As Integer, tmpHeight As Integer
        hDC_GetDimensions(imageDC, tmpWidth, tmpHeight)
        ' A negative destination extent with the origin at the far edge mirrors the image in
        ' place; the result reports whether StretchBlt succeeded.
        If Not FlipVertical Then
            'Flip horizontally
            retVal = StretchBlt(imageDC, tmpWidth, 0, -tmpWidth, tmpHeight, imageDC, 0, 0, tmpWidth, tmpHeight, SRCCOPY)
        Else
            'Flip Vertically
            retVal = StretchBlt(imageDC, 0, tmpHeight, tmpWidth, -tmpHeight, imageDC, 0, 0, tmpWidth, tmpHeight, SRCCOPY)
        End If
        Return retVal <> 0
    End Function

    Public Function hDC_Invert(ByVal imgDC As IntPtr) As Boolean
        Dim retVal As Integer

        Dim tmpWidth As Integer, tmpHeight As Integer
        Call hDC_GetDimensions(imgDC, tmpWidth, tmpHeight)

        ' With the same DC as source and destination, NOTSRCERASE computes NOT (S OR S) = NOT S,
        ' which inverts every pixel.
        retVal = BitBlt(imgDC, 0, 0, tmpWidth, tmpHeight, imgDC, 0, 0, NOTSRCERASE)

        Return retVal <> 0
    End Function

    Public Sub Graphics_GetDimensions(ByVal imgDC As Drawing.Graphics, ByRef imgWidth As Double, ByRef imgHeight As Double)
        imgWidth = imgDC.VisibleClipBounds.Width
        imgHeight = imgDC.VisibleClipBounds.Height
    End Sub
    Public Sub Image_GetDimensions(ByVal imgDC As Drawing.Image, ByRef imgWidth As Integer, ByRef imgHeight As Integer)
        imgWidth = imgDC.Width
        imgHeight = imgDC.Height
    End Sub

    ''' <summary>
    ''' The size is that of the DC's clip box, not necessarily of its bitmap. RECT right and bottom
    ''' are exclusive, so a box from (0,0) to (640,480) gives 640 x 480.
    ''' </summary>
    Public Sub hDC_GetDimensions(ByVal imgDC As IntPtr, ByRef imgWidth As Integer, ByRef imgHeight As Integer)

        Dim tmpTotalUDTBytes() As Byte

        ReDim tmpTotalUDTBytes(0)

        UDT_InitRECT(tmpTotalUDTBytes)
        GetClipBox_NoUDT(imgDC, tmpTotalUDTBytes)

        Dim left As Integer, right As Integer, top As Integer, bottom As Integer
        UDT_GetRECT_Info(tmpTotalUDTBytes, left, top, right, bottom)

        imgWidth = right - left
        imgHeight = bottom - top

    End Sub

    Private Sub UDT_GetRECT_Info(ByRef udtBytes() As Byte, ByRef udtLeft As Integer, ByRef udtTop As Integer, ByRef udtRight As Integer, ByRef udtBottom As Integer)
        ' Reads four little-endian Int32 fields in Win32 RECT order left, top, right, bottom;
        ' udtBytes needs at least 16 bytes.
        udtLeft = System.BitConverter.ToInt32(udtBytes, 0)
        udtTop = System.BitConverter.ToInt32(udtBytes, 4)
        udtRight = System.BitConverter.ToInt32(udtBytes, 8)
        udtBottom = System.BitConverter.ToInt32(udtBytes, 12)
    End Sub

    Private Sub UDT_GetSIZE_Info(ByRef udtBytes() As Byte, ByRef udtX As Integer, ByRef udtY As Integer)
        udtX = System.BitConverter.ToInt32(udtBytes, 0)
        udtY = System.BitConverter.ToInt32(udtBytes, 4)
    End Sub

    Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes() As Byte, ByRef udtX As Integer, ByRef udtY As Integer)
        udtX = System.BitConverter.ToInt32(udtBytes, 0)
        udtY = System.BitConverter.ToInt32(udtBytes, 4)
    End Sub

    ''' <summary>
    ''' Rounds bits up to whole bytes, then pads to a multiple of imgPadto_Bytes, which must not be
    ''' zero. Example: 13 pixels at 1 bit is 1.625 bytes, so 2, padded to 4; 3 pixels at 24 bits is
    ''' 9 bytes, padded to 12.
    ''' </summary>
    Private Function Image_GetBytesPerScanLine(ByVal imgWidth As Integer, ByVal imgBitsPerPixel As Integer, ByVal imgPadto_Bytes As Integer) As Integer

        Dim tmpTotalBytes As Double

        tmpTotalBytes = (imgWidth * imgBitsPerPixel) / 8

        Dim tmpByteWidth As Integer
        tmpByteWidth = CInt(Fix(tmpTotalBytes))
        If tmpTotalBytes > tmpByteWidth Then tmpByteWidth += 1

        Dim tmpPadBytes As Integer

        If tmpByteWidth Mod imgPadto_Bytes <> 0 Then
            tmpPadBytes = imgPadto_Bytes - (tmpByteWidth Mod imgPadto_Bytes)
        Else
            tmpPadBytes = 0
        End If

        tmpByteWidth = tmpPadBytes + tmpByteWidth

        Return tmpByteWidth
    End Function

    ''' <summary>
    ''' Each field is rounded to nearest even on its own, so the right edge can drift: X 1 and Width
    ''' 1 scaled by 1.5 give 2 and 2, ending at 4 instead of 3.
    ''' </summary>
    Public Sub Rectangle_Scale(ByVal inpRect As Drawing.Rectangle, ByVal scaleX As Double, ByVal scaleY As Double, ByRef retRect As Drawing.Rectangle)

        Dim tmpX As Integer = inpRect.X * scaleX
        Dim tmpY As Integer = inpRect.Y * scaleY
        Dim tmpWidth As Integer = inpRect.Width * scaleX
        Dim tmpHeight As Integer = inpRect.Height * scaleY
        retRect = New Drawing.Rectangle(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    ''' <summary>
    ''' Moves the origin to the other corner so the same area is covered with positive sizes: X 10,
    ''' Width -4 gives X 6, Width 4.
    ''' </summary>
    Public Sub Rectangle_ResolveNegativeSizes(ByVal inpRect As Drawing.RectangleF, ByRef retRect As Drawing.RectangleF)

        Dim inpX As Single = inpRect.X, inpY As Single = inpRect.Y
        Dim inpWidth As Single = inpRect.Width, inpHeight As Single = inpRect.Height

        If inpWidth < 0 Then
            inpX += inpWidth
            inpWidth = Math.Abs(inpWidth)
        End If
        If inpHeight < 0 Then
            inpY += inpHeight
            inpHeight = Math.Abs(inpHeight)
        End If
        retRect = New Drawing.RectangleF(inpX, inpY, inpWidth, inpHeight)
    End Sub

    Public Sub Rectangle_ResolveNegativeSizes(ByVal inpRect As Drawing.Rectangle, ByRef retRect As Drawing.Rectangle)

        Dim inpX As Integer = inpRect.X, inpY As Integer = inpRect.Y
        Dim inpWidth As Integer = inpRect.Width, inpHeight As Integer = inpRect.Height

        If inpWidth < 0 Then
            inpX += inpWidth
            inpWidth = Math.Abs(inpWidth)
        End If
        If inpHeight < 0 Then
            inpY += inpHeight
            inpHeight = Math.Abs(inpHeight)
        End If
        retRect = New Drawing.Rectangle(inpX, inpY, inpWidth, inpHeight)
    End Sub

    Public Sub Rectangle_Scale(ByVal inpRect As Drawing.RectangleF, ByVal scaleX As Double, ByVal scaleY As Double, ByRef retRect As Drawing.Rectangle)

        Dim tmpX As Integer = inpRect.X * scaleX
        Dim tmpY As Integer = inpRect.Y * scaleY
        Dim tmpWidth As Integer = inpRect.Width * scaleX
        Dim tmpHeight As Integer = inpRect.Height * scaleY
        retRect = New Drawing.Rectangle(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    Public Sub Rectangle_Scale(ByVal inpRect As Drawing.Rectangle, ByVal scaleX As Double, ByVal scaleY As Double, ByRef retRect As Drawing.RectangleF)

        Dim tmpX As Single = CSng(inpRect.X * scaleX)
        Dim tmpY As Single = CSng(inpRect.Y * scaleY)
        Dim tmpWidth As Single = CSng(inpRect.Width * scaleX)
        Dim tmpHeight As Single = CSng(inpRect.Height * scaleY)
        retRect = New Drawing.RectangleF(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    ''' <summary>
    ''' Scales about (Xoffset, Yoffset), which stays fixed: X 110 with offset 100 and scale 2 gives
    ''' 120.
    ''' </summary>
    Public Sub Rectangle_Scale_PreserveOffset(ByVal inpRect As Drawing.RectangleF, ByVal scaleX As Double, ByVal scaleY As Double, ByVal Xoffset As Double, ByVal Yoffset As Double, ByRef retRect As Drawing.RectangleF)

        Dim tmpX As Single = CSng(((inpRect.X - Xoffset) * scaleX) + Xoffset)
        Dim tmpY As Single = CSng(((inpRect.Y - Yoffset) * scaleY) + Yoffset)
        Dim tmpWidth As Single = CSng(inpRect.Width * scaleX)
        Dim tmpHeight As Single = CSng(inpRect.Height * scaleY)
        retRect = New Drawing.RectangleF(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    Public Sub Rectangle_Scale(ByVal inpRect As Drawing.RectangleF, ByVal scaleX As Double, ByVal scaleY As Double, ByRef retRect As Drawing.RectangleF)

        Dim tmpX As Single = CSng(inpRect.X * scaleX)
        Dim tmpY As Single = CSng(inpRect.Y * scaleY)
        Dim tmpWidth As Single = CSng(inpRect.Width * scaleX)
        Dim tmpHeight As Single = CSng(inpRect.Height * scaleY)
        retRect = New Drawing.RectangleF(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    ''' <summary>
    ''' Only Y is mirrored and Height isn't subtracted, so Y 10, Height 5 against 100 gives Y 90,
    ''' and the result spans 90 to 95.
    ''' </summary>
    Public Sub Rectangle_InvertY(ByVal inpRect As Drawing.RectangleF, ByVal YtoSubtractFrom As Double, ByRef retRect As Drawing.RectangleF)

        Dim tmpX As Single = CSng(inpRect.X)
        Dim tmpY As Single = CSng(YtoSubtractFrom - inpRect.Y)
        Dim tmpWidth As Single = CSng(inpRect.Width)
        Dim tmpHeight As Single = CSng(inpRect.Height)
        retRect = New Drawing.RectangleF(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    Public Sub Rectangle_Offset(ByVal inpRect As Drawing.RectangleF, ByVal offsetX As Double, ByVal offsetY As Double, ByRef retRect As Drawing.RectangleF)

        Dim tmpX As Single = CSng(inpRect.X + offsetX)
        Dim tmpY As Single = CSng(inpRect.Y + offsetY)
        Dim tmpWidth As Single = CSng(inpRect.Width)
        Dim tmpHeight As Single = CSng(inpRect.Height)
        retRect = New Drawing.RectangleF(tmpX, tmpY, tmpWidth, tmpHeight)

    End Sub

    Public Function Rotation_GetDistBetweenPoints(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim tmpX As Double = Math.Pow((x2 - x1), 2)
        Dim tmpY As Double = Math.Pow((y2 - y1), 2)
        Dim tmpResult As Double = Math.Sqrt(tmpX + tmpY)
        Return tmpResult
    End Function

    Public Function Rotation_GetDistBetweenPoints(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Double
        Dim tmpX As Double = Math.Pow((x2 - x1), 2)
        Dim tmpY As Double = Math.Pow((y2 - y1), 2)
        Dim tmpResult As Double = Math.Sqrt(tmpX + tmpY)
        Return tmpResult
    End Function

    Private Sub Rotation_RotatePoint(ByVal aPoint_X As Integer, ByVal aPoint_Y As Integer, ByVal RotateAngle As Double, ByRef newPoint_X As Integer, ByRef newPoint_Y As Integer, Optional ByVal originPoint_X As Integer = 0, Optional ByVal originPoint_Y As Integer = 0, Optional ByVal PositiveIsClockWise As Boolean = False)
        'Return the X and Y coordinates of a point on a circle.

        'The point returned is a distance from the origin (default 0,0), defined by the RotateAngle.

        Dim tmpRadians As Double = Convert_Deg2Rad(RotateAngle)
        If PositiveIsClockWise Then tmpRadians = -tmpRadians
        ' Flips Y so the rotation works on upward-positive axes, then flips back. On screen a
        ' positive angle turns counterclockwise by default: (10, 0) at 90 degrees becomes (0, -10), and CInt
        ' removes the tiny cosine residue.
        aPoint_Y = -aPoint_Y
        newPoint_X = CInt(aPoint_X * Math.Cos(tmpRadians) - aPoint_Y * Math.Sin(tmpRadians))
        newPoint_Y = CInt(aPoint_Y * Math.Cos(tmpRadians) + aPoint_X * Math.Sin(tmpRadians))

        ' The origin is added after Y is flipped back, so originPoint_Y is in the same screen
        ' coordinates as the result.
        newPoint_X += originPoint_X
        newPoint_Y = -newPoint_Y
        newPoint_Y += originPoint_Y

    End Sub

    ''' <summary>
    ''' Rotates the point (pointX, pointY) around (centerX, centerY) and returns it in retX, retY.
    ''' In y-down device coordinates a positive angle turns clockwise when PositiveIsClockWise is
    ''' True and counterclockwise when it is False: (10, 0) around (0, 0) by 90 gives (0, 10) and
    ''' (0, -10) respectively.
    ''' </summary>
    Public Sub Rotation_RotatePointAroundPoint(ByVal pointX As Double, ByVal pointY As Double, ByVal RotateAngle As Single, ByRef retX As Double, ByRef retY As Double, ByVal centerX As Double, ByVal centerY As Double, ByVal PositiveIsClockWise As Boolean)
        Dim tmpRadians As Double = Convert_Deg2Rad(RotateAngle)
        If Not PositiveIsClockWise Then tmpRadians = -tmpRadians
        Dim dX As Double = pointX - centerX
        Dim dY As Double = pointY - centerY
        retX = centerX + dX * Math.Cos(tmpRadians) - dY * Math.Sin(tmpRadians)
        retY = centerY + dX * Math.Sin(tmpRadians) + dY * Math.Cos(tmpRadians)
    End Sub

    ''' <summary>
    ''' Rotates the rectangle's two corners (X, Y) and (X + Width, Y + Height) around the centre.
    ''' The result keeps the rotated first corner as its origin, so its width or height can come
    ''' out negative (Rectangle_ResolveNegativeSizes puts that right).
    ''' </summary>
    Public Sub Rotation_RotateRectAroundPoint(ByVal srcRect As RectangleF, ByVal RotateAngle As Single, ByRef retRect As RectangleF, ByVal centerX As Double, ByVal centerY As Double, ByVal PositiveIsClockWise As Boolean)
        Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double
        Rotation_RotatePointAroundPoint(srcRect.X, srcRect.Y, RotateAngle, x1, y1, centerX, centerY, PositiveIsClockWise)
        Rotation_RotatePointAroundPoint(srcRect.X + srcRect.Width, srcRect.Y + srcRect.Height, RotateAngle, x2, y2, centerX, centerY, PositiveIsClockWise)
        retRect = New RectangleF(CSng(x1), CSng(y1), CSng(x2 - x1), CSng(y2 - y1))
    End Sub

    Public Function Rotation_GetRotateFlip_FromDegreesClockwise(ByVal inpRotate As Integer) As RotateFlipType

        ' Adding 360 once only covers -359 to -1; Mod keeps the sign, so -450 stays -90 and, like
        ' any angle that isn't a multiple of 90, gives no rotation.
        If inpRotate < 0 Then inpRotate += 360
        inpRotate = inpRotate Mod 360

        Select Case inpRotate
            Case 0
                Return RotateFlipType.RotateNoneFlipNone
            Case 90
                Return RotateFlipType.Rotate90FlipNone
            Case 180
                Return RotateFlipType.Rotate180FlipNone
            Case 270
                Return RotateFlipType.Rotate270FlipNone
        End Select

        Return RotateFlipType.RotateNoneFlipNone

    End Function

    ''' <summary>
    ''' The prefix classes give ranges that follow on from each other: each base is the previous
    ''' base plus what its field can hold, 1 + 8 = 9, 9 + 64 = 73, 73 + 512 = 585, 585 + 4096 =
    ''' 4681. For example "0101" gives 1 + 5 = 6 with length 4.
    ''' </summary>
    Private Function RL4_GetRunLength(ByVal binString As String, ByVal currPos As Integer, ByRef currRunLength As Integer, ByRef currRunLengthLength As Integer) As Boolean

        'Retrieve the associated run length for the bin string starting at the 
        'CurrPos aspect of the string. Binary values are restricted to the range
        'of the big string provided.

        'Returned values include the run length value and total length of the binary value.

        Dim retVal As Boolean = False

        'Colorstate: 11111110 (  Run Length = 0   Length = 8  )
        If Mid(binString, currPos, 8) = "11111110" Then
            currRunLength = 0
            currRunLengthLength = 8
            retVal = True
        End If
        'Colorstate: 0    (  Run Length = 1   Length = 4  )
        If Mid(binString, currPos, 1) = "0" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 1, 3)) + 1
            currRunLengthLength = 4
            retVal = True
        End If
        'Colorstate: 10    (  Run Length = 9   Length = 8  )
        If Mid(binString, currPos, 2) = "10" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 2, 6)) + 9
            currRunLengthLength = 8
            retVal = True
        End If
        'Colorstate: 110    (  Run Length = 73   Length = 12  )
        If Mid(binString, currPos, 3) = "110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 3, 9)) + 73
            currRunLengthLength = 12
            retVal = True
        End If
        'Colorstate: 1110    (  Run Length = 585   Length = 16  )
        If Mid(binString, currPos, 4) = "1110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 4, 12)) + 585
            currRunLengthLength = 16
            retVal = True
        End If
        'Colorstate: 11110    (  Run Length = 4681   Length = 20  )
        If Mid(binString, currPos, 5) = "11110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 5, 15)) + 4681
            currRunLengthLength = 20
            retVal = True
        End If
        'Colorstate: 11111111    (  Run Length = -1   Length = 8  )
        If Mid(binString, currPos, 8) = "11111111" Then
            currRunLength = -1
            currRunLengthLength = 8
            retVal = True
        End If
        'Colorstate: 111111111111    (  Run Length = -1   Length = 12  )
        If Mid(binString, currPos, 12) = "111111111111" Then
            ' The checks are not exclusive, so a later match overwrites an earlier one; twelve
            ' ones therefore win over eight ones.
            currRunLength = -1
            currRunLengthLength = 12
            retVal = True
        End If

        ' A prefix cut short by the end of binString fails its comparison, so too few bits near
        ' the end can give False.
        Return retVal

    End Function

    ''' <summary>
    ''' Decodes CCITT Group 4 (T.6) data held one character per byte and draws its black runs in
    ''' pxlColor (with BlackIsZERO, its white runs). The parameters are those of
    ''' hDC_DrawImageBytes_Group4_NEW.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Group4(ByVal imageDC As IntPtr, ByRef imgData As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0, Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False, Optional ByVal StartNewImage As Boolean = True, Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean
        Dim bitStr As New System.Text.StringBuilder(Len(imgData) * 8)
        For i As Integer = 1 To Len(imgData)
            bitStr.Append(Convert_Dec2Bin(Asc(Mid(imgData, i, 1)) And &HFF, reverseBits))
        Next
        Return hDC_DrawImageBits_Group4(imageDC, bitStr.ToString, imgWidth, imgHeight, dcXoffset, dcYoffset, BlackIsZERO, StartNewImage, pxlColor)
    End Function

    ''' <summary>
    ''' IBM MMR (IOCA compression 1) codes its scan lines with the two-dimensional T.6 modes and
    ''' is decoded as Group 4.
    ''' </summary>
    Public Function hDC_DrawImageDataS_IBM_MMR(ByVal imageDC As IntPtr, ByRef imgData As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0, Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False, Optional ByVal StartNewImage As Boolean = True, Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean
        Return hDC_DrawImageDataS_Group4(imageDC, imgData, imgWidth, imgHeight, dcXoffset, dcYoffset, rasterRotation, BlackIsZERO, StartNewImage, pxlColor, reverseBits)
    End Function

    ''' <summary>
    ''' Decodes CCITT Group 4 (T.6) image bytes onto imageDC at the offsets, each black run as one
    ''' line in pxlColor; white runs leave the DC as it is (BlackIsZERO swaps the two). reverseBits
    ''' reads each byte from its low bit (fill order 2). StartNewImage False goes on with the image
    ''' that the previous call left unfinished on the same DC: the next row, its reference line, and
    ''' the bits of a row that was cut off.
    ''' </summary>
    Public Function hDC_DrawImageBytes_Group4_NEW(ByVal imageDC As IntPtr, ByRef imgBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0, Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False, Optional ByVal StartNewImage As Boolean = True, Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean
        Dim bitStr As New System.Text.StringBuilder(imgBytes.Length * 8)
        For i As Integer = 0 To imgBytes.Length - 1
            bitStr.Append(Convert_Dec2Bin(imgBytes(i), reverseBits))
        Next
        Return hDC_DrawImageBits_Group4(imageDC, bitStr.ToString, imgWidth, imgHeight, dcXoffset, dcYoffset, BlackIsZERO, StartNewImage, pxlColor)
    End Function

    Private Function hDC_DrawImageBits_Group4(ByVal imageDC As IntPtr, ByVal bitStr As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal BlackIsZERO As Boolean, ByVal StartNewImage As Boolean, ByVal pxlColor As Integer) As Boolean
        ' Changing elements: refChanges of the line above, currChanges of the line being decoded.
        ' Even entries start a black run, odd entries start a white one.
        Dim refChanges As New List(Of Integer)
        Dim currChanges As New List(Of Integer)
        Dim destinationY As Integer = 0
        If Not StartNewImage AndAlso imageDC = hdcDraw_PrevDC AndAlso hdcDraw_PrevImgY < imgHeight Then
            bitStr = hdcDraw_PrevBuffer & bitStr
            refChanges.AddRange(hdcDraw_PrevPrevRunPos)
            destinationY = hdcDraw_PrevImgY
        End If

        Dim bitLen As Integer = Len(bitStr)
        Dim rowX As Integer = 1
        Dim rowStartX As Integer = 1
        Dim a0 As Integer = -1
        Dim isBlack As Boolean = False
        Dim b1 As Integer, b2 As Integer
        Dim runLen As Integer, runLenLen As Integer
        Dim run2Len As Integer, run2LenLen As Integer
        Dim vShift As Integer
        Dim codeLen As Integer
        Dim i As Integer
        Dim endOfData As Boolean = False

        Do While destinationY < imgHeight And Not endOfData
            ' b1: first change on the reference line right of a0 into the opposite colour; b2 the
            ' change after it
            b1 = imgWidth : b2 = imgWidth
            For i = 0 To refChanges.Count - 1
                If refChanges(i) > a0 AndAlso ((i Mod 2 = 0) <> isBlack) Then
                    b1 = refChanges(i)
                    If i + 1 < refChanges.Count Then b2 = refChanges(i + 1)
                    Exit For
                End If
            Next

            vShift = 99
            If Mid(bitStr, rowX, 1) = "1" Then
                vShift = 0 : codeLen = 1
            ElseIf Mid(bitStr, rowX, 3) = "011" Then
                vShift = 1 : codeLen = 3
            ElseIf Mid(bitStr, rowX, 3) = "010" Then
                vShift = -1 : codeLen = 3
            ElseIf Mid(bitStr, rowX, 3) = "001" Then
                ' horizontal mode: two runs, the first in the colour of a0
                If CCITT_GetHuffmanRunLength(bitStr, rowX + 3, isBlack, runLen, runLenLen) AndAlso CCITT_GetHuffmanRunLength(bitStr, rowX + 3 + runLenLen, Not isBlack, run2Len, run2LenLen) Then
                    rowX += 3 + runLenLen + run2LenLen
                    If a0 < 0 Then a0 = 0
                    currChanges.Add(a0 + runLen)
                    currChanges.Add(a0 + runLen + run2Len)
                    a0 = a0 + runLen + run2Len
                Else
                    endOfData = True
                End If
                codeLen = 0
            ElseIf Mid(bitStr, rowX, 4) = "0001" Then
                ' pass mode: a0 moves under b2, the colour stays
                rowX += 4
                a0 = b2
                codeLen = 0
            ElseIf Mid(bitStr, rowX, 6) = "000011" Then
                vShift = 2 : codeLen = 6
            ElseIf Mid(bitStr, rowX, 6) = "000010" Then
                vShift = -2 : codeLen = 6
            ElseIf Mid(bitStr, rowX, 7) = "0000011" Then
                vShift = 3 : codeLen = 7
            ElseIf Mid(bitStr, rowX, 7) = "0000010" Then
                vShift = -3 : codeLen = 7
            Else
                ' end of facsimile block, fill bits or data cut short
                endOfData = True
                codeLen = 0
            End If

            If vShift <> 99 Then
                ' vertical mode: a1 lies vShift pixels right of b1, and the colour changes there
                rowX += codeLen
                a0 = b1 + vShift
                If a0 < 0 Then a0 = 0
                currChanges.Add(a0)
                isBlack = Not isBlack
            End If

            If Not endOfData AndAlso a0 >= imgWidth Then
                ' the row is complete: draw its runs of the drawn colour
                For i = If(BlackIsZERO, -1, 0) To currChanges.Count - 1 Step 2
                    Dim runFrom As Integer = If(i < 0, 0, currChanges(i))
                    Dim runTo As Integer = If(i + 1 < currChanges.Count, currChanges(i + 1), imgWidth)
                    If runTo > imgWidth Then runTo = imgWidth
                    If runTo > runFrom Then hDC_DrawLine(imageDC, dcXoffset + runFrom, dcYoffset + destinationY, dcXoffset + runTo - 1, dcYoffset + destinationY, 1, pxlColor)
                Next
                refChanges = currChanges
                currChanges = New List(Of Integer)
                a0 = -1
                isBlack = False
                destinationY += 1
                rowStartX = rowX
            End If
        Loop

        ' keep what the next block needs to finish an unfinished image
        hdcDraw_PrevDC = imageDC
        hdcDraw_PrevImgY = destinationY
        hdcDraw_PrevPrevRunPos = refChanges.ToArray
        hdcDraw_PrevBuffer = If(rowStartX <= bitLen, Mid(bitStr, rowStartX), "")
        Return True
    End Function

    ''' <summary>
    ''' Decodes RL4 run-length data (IOCA compression 6), held one character per byte: each scan
    ''' line is a series of run lengths, white first and then alternating, in the prefix classes
    ''' of RL4_GetRunLength; an end-of-line code or a full line starts the next one. Black runs are
    ''' drawn in pxlColor (with BlackIsZERO, the white ones).
    ''' </summary>
    Public Function hDC_DrawImageDataS_RL4(ByVal imageDC As IntPtr, ByRef imgData As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0, Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False, Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean
        Dim bitStr As New System.Text.StringBuilder(Len(imgData) * 8)
        For i As Integer = 1 To Len(imgData)
            bitStr.Append(Convert_Dec2Bin(Asc(Mid(imgData, i, 1)) And &HFF, reverseBits))
        Next
        Dim rowAdd As String = bitStr.ToString
        Dim rowX As Integer = 1
        Dim destinationX As Integer = 0
        Dim destinationY As Integer = 0
        Dim fillBlack As Boolean = False
        Dim runLen As Integer = 0
        Dim runLenLen As Integer = 0

        Do While destinationY < imgHeight
            If Not RL4_GetRunLength(rowAdd, rowX, runLen, runLenLen) Then Exit Do
            rowX += runLenLen
            If runLen = -1 Then
                ' end of line; a line already ended by its width has moved on
                If destinationX > 0 Then
                    destinationX = 0
                    destinationY += 1
                    fillBlack = False
                End If
            Else
                If runLen > 0 AndAlso fillBlack <> BlackIsZERO Then
                    Call hDC_DrawLine(imageDC, dcXoffset + destinationX, dcYoffset + destinationY, dcXoffset + Math.Min(destinationX + runLen, imgWidth) - 1, dcYoffset + destinationY, 1, pxlColor)
                End If
                destinationX += runLen
                fillBlack = Not fillBlack
                If destinationX >= imgWidth Then
                    destinationX = 0
                    destinationY += 1
                    fillBlack = False
                End If
            End If
        Loop

        Return True
    End Function

    Public Function hDC_DrawImageDataS_Group3(ByVal imageDC As IntPtr, ByRef imgData As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0, Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False, Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean

        'PARAMETERS:
        'ImageDC - the image descriptor to draw on. Valid ByVal values include a picturebox (CCITT), an ax window (CALS),
        '  a  pure bitmap (VMBP), and a window that requires pixel level manipulation.
        'ImgData - The raster data (bytes).
        'ImgWidth - Actual pixel width of the image. Must be (I)ncluded or (D)erived from an image format.
        'ImgHeight - Actual pixel height of the image. Must be (I)ncluded or (D)erived from an image format.
        'DcXoffset - Offset from drawing origin (horizontal). Optional.
        'DcYoffset - Offset from drawing origin (vertical). Optional.
        'RasterRotation - The number of degrees (clockwise) for the image data to be rotated. Optional.
        'BlackIsZero - specifies the color of a pixel whose value is zero. False(default) = white. True = Black. Optional.

        Dim tmpDestY As Integer

        Dim bytesRead As Integer = 1
        Dim bytesInData As Integer = Len(imgData)
        Dim destinationX As Integer = 0
        Dim destinationY As Integer = 0
        Dim rowX As Integer = 1
        Dim rowLen As Integer = 0
        Dim rowAdd As String = ""
        Dim fillBlack As Boolean = False
        Dim runLen As Integer = 0
        Dim runLenLen As Integer = 0
        Dim iCounter As Integer
        Do

            'make sure we have enough bits
            If rowLen - rowX < FW_THIN Then
                ' Ends only when every input byte has been appended and the read position has
                ' passed the last bit.
                If bytesRead > bytesInData And rowX > rowLen Then Exit Do
                'get remainder of bits
                rowAdd = Mid(rowAdd, rowX)
                rowLen = Len(rowAdd)
                rowX = 1
                'Add bits
                For iCounter = 0 To 1000
                    If bytesRead <= bytesInData Then
                        ' Each byte adds exactly 8 characters of "0"/"1" text, because
                        ' Convert_Dec2Bin pads 0 to 255 to a full byte; this keeps rowLen in step
                        ' with Len(rowAdd).
                        rowAdd = rowAdd & Convert_Dec2Bin(Asc(Mid(imgData, bytesRead, 1)), reverseBits)
                        rowLen += 8
                        bytesRead += 1
                        tmpDestY += 1
                        If tmpDestY > 15 Then tmpDestY = 0
                    Else
                        Exit For
                    End If
                Next iCounter
                If Len(rowAdd) = 0 Then Exit Do
            End If

            'the following sub calculates runLen and runLenLen
            Call CCITT_GetHuffmanRunLength(rowAdd, rowX, fillBlack, runLen, runLenLen)
            rowX += runLenLen
            ' An unmatched code (runLen -1) skips the bits just read and then falls through to the
            ' row advance below, so it ends the current row.
            If runLen = -1 Then
                'error (table not found); continue with next bit
            Else
                'draw line WHITE OR BLACK based on fillBlack
                If fillBlack Then  'end of first white line run
                    ' Only black runs are drawn; white runs just move destinationX over the
                    ' existing background. The end point is inclusive, so a run of 5 at x 10
                    ' covers pixels 10 to 14.
                    Call hDC_DrawLine(imageDC, dcXoffset + destinationX, dcYoffset + destinationY, dcXoffset + destinationX + runLen - 1, dcYoffset + destinationY, 1, pxlColor)
                End If
                destinationX += runLen
                fillBlack = Not fillBlack
                If destinationX >= imgWidth Then
                    ' When the row is full and the next 11 bits are all zero, the row advance is
                    ' put off so the following code is read first; any other bits end the row
                    ' here.
                    If Mid(rowAdd, rowX, 11) = "00000000000" Then
                        'keep reading this rowAdd
                        GoTo nextLine
                    Else
                        'done with this row
                    End If
                Else
                    'Get next line of chars for next row/line if space is breached
                    GoTo nextLine
                End If
            End If
            destinationX = 0
            destinationY += 1
            ' Drawing stops after imgHeight rows even if input bits remain.
            If destinationY >= imgHeight Then Exit Do 'finished with all scan lines
            'reset columns
            fillBlack = False
            runLen = 0
nextLine:
        Loop

        Return True

    End Function


    ''' <summary>
    ''' The rightmost character is bit 0 and anything other than "1" counts as 0, so "0101" is 5 and
    ''' an empty string is 0.
    ''' </summary>
    Private Function Convert_Bin2Dec(ByVal inpBin As String) As Integer

        Dim charPos As Integer = Len(inpBin)
        Dim retVal As Integer = 0
        Dim powerCount As Integer = 0

        For lNdx As Integer = charPos To 1 Step -1
            If Mid(inpBin, lNdx, 1) = "1" Then
                retVal += CInt(2 ^ powerCount)
            End If
            powerCount += 1
        Next lNdx

        Return retVal

    End Function

    Private Function Convert_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String

        Dim retBin As String = New String("0"c, 32)
        Dim retLen As Byte
        Dim tmpMod As Integer, tmpDiv As Integer

        ' Least significant bit first, padded with trailing zeros: 5 gives "10100000".
        If ReverseBits Then
            '*get bits from the leftmost to rightmost
            tmpDiv = 1
            retLen = 1
            Do
                If (lDec And tmpDiv) = tmpDiv Then
                    lDec -= tmpDiv
                    '*set place to 1
                    Mid(retBin, retLen, 1) = "1"
                End If

                If lDec = 0 Then Exit Do

                retLen += 1
                tmpDiv = tmpDiv * 2
            Loop
            '*pad length to nearest byte
            tmpMod = retLen Mod 8
            If tmpMod <> 0 Then
                tmpMod = retLen + (8 - tmpMod)
                Return Left(retBin, tmpMod)
            Else
                Return Left(retBin, retLen)
            End If
        Else
            '*get bits from rightmost to the leftmost
            tmpDiv = 1
            retLen = 1
            Do
                If (lDec And tmpDiv) = tmpDiv Then
                    lDec -= tmpDiv
                    '*set place to 1
                    Mid(retBin, 33 - retLen, 1) = "1"
                End If

                If lDec = 0 Then Exit Do

                retLen += 1
                tmpDiv = tmpDiv * 2
            Loop
            '*pad length to nearest byte
            tmpMod = retLen Mod 8
            If tmpMod <> 0 Then
                tmpMod = retLen + (8 - tmpMod)
                Return Right(retBin, tmpMod)
            Else
                Return Right(retBin, retLen)
            End If
        End If

    End Function

#End Region

#Region "Color functions"

    ''' <summary>
    ''' CInt rounds Y to nearest even before it is used for all three channels.
    ''' </summary>
    Public Function Color_RGB_2_Long_Gray(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer) As Integer
        Dim Y As Double
        Dim Cb As Double = 0
        Dim Cr As Double = 0

        Call Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, Y, Cb, Cr)
        Return RGB(CInt(Y), CInt(Y), CInt(Y))
    End Function
    Public Sub Color_Long_2_RGB(ByVal aColor As Integer, ByRef redValue As Integer, ByRef greenValue As Integer, ByRef blueValue As Integer)

        Dim tmpBytes(3) As Byte

        ' The low byte is red, as in a Win32 COLORREF: &H336699 gives red &H99, green &H66, blue
        ' &H33, and the top byte is ignored.
        tmpBytes = System.BitConverter.GetBytes(aColor)
        redValue = tmpBytes(0)
        greenValue = tmpBytes(1)
        blueValue = tmpBytes(2)
    End Sub
    Public Sub Color_Long_2_RGB_Byte(ByVal aColor As Integer, ByRef redValue As Byte, ByRef greenValue As Byte, ByRef blueValue As Byte)

        Dim tmpBytes(3) As Byte

        tmpBytes = System.BitConverter.GetBytes(aColor)
        redValue = tmpBytes(0)
        greenValue = tmpBytes(1)
        blueValue = tmpBytes(2)
    End Sub

    Public Sub Color_RGB_2_CMYK100(ByVal inpR As Integer, ByVal inpG As Integer, ByVal inpB As Integer, ByRef retC As Double, ByRef retM As Double, ByRef retY As Double, ByRef retK As Double)

        retC = 1 - inpR / 255
        retM = 1 - inpG / 255
        retY = 1 - inpB / 255

        retK = 1

        If retC < retK Then retK = retC
        If retM < retK Then retK = retM
        If retY < retK Then retK = retY

        ' Pure black gives K 1, and this branch avoids dividing by 1 - K = 0.
        If retK >= 1 Then
            retC = 0
            retM = 0
            retY = 0
        Else
            ' Example: (255, 128, 0) gives K 0 and C 0, M 50, Y 100. C, M and Y are whole
            ' percentages but K is not rounded: a mid grey of 128 gives K of about 49.8.
            retC = CInt(((retC - retK) / (1 - retK)) * 100)
            retM = CInt(((retM - retK) / (1 - retK)) * 100)
            retY = CInt(((retY - retK) / (1 - retK)) * 100)
        End If

        retK = retK * 100

        ' The clamps cover components outside 0 to 255.
        If retC > 100 Then retC = 100
        If retM > 100 Then retM = 100
        If retY > 100 Then retY = 100
        If retK > 100 Then retK = 100
        If retC < 0 Then retC = 0
        If retM < 0 Then retM = 0
        If retY < 0 Then retY = 0
        If retK < 0 Then retK = 0

    End Sub

    Public Function Color_RGB_2_Luminance(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer) As Double
        ' The weights sum to 1, so inputs of 0 to 255 give 0 to 255; the values are weighted as
        ' given, without gamma linearisation.
        Return 0.2126 * Rvalue + 0.7152 * Gvalue + 0.0722 * Bvalue
    End Function

#End Region

End Module
