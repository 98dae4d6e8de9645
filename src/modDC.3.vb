Imports System.Drawing.Imaging
Imports System.IO

Partial Module modDC


    ''' <summary>
    ''' Renders the bitmap selected in imageDC into pBox at the given zoom and scroll position, with
    ''' an optional grid and rotation. pBox may be enlarged while the frame is built, but it is
    ''' always set back to its original size at the end, and the function always returns True.
    ''' </summary>
    Public Function hDC_2_PicBox(ByVal imageDC As IntPtr,
           ByRef pBox As PictureBox,
           Optional ByVal zoomPct As Double = 100,
           Optional ByVal imageDPIx As Integer = Nothing,      ' defaults to DPI setting of the current display
           Optional ByVal imageDPIy As Integer = Nothing,      '   if either parameter is missing, the display DPI is used for both X and Y
           Optional ByVal ScrollPctH As Double = 0,
           Optional ByVal ScrollPctV As Double = 0,
           Optional ByVal gridLinesPerInch As Integer = Nothing,     ' causes pixel grid to be drawn over the view
           Optional ByVal imgRotate As Integer = Nothing) As Boolean '    90, 180, 270 degree rotation

        ' 3/10/11  line copy oriented display sequence based on Pct scroll settings

        Dim imgWidth As Integer, imgHeight As Integer
        hDC_GetDimensions(imageDC, imgWidth, imgHeight)
        Dim displayAreaWidth As Integer = pBox.Width
        Dim displayAreaHeight As Integer = pBox.Height

        Dim DPIx As Integer = Nothing, DPIy As Integer = Nothing
        Dim displayWidth As Integer = Nothing, displayHeight As Integer = Nothing
        Dim colorTableEntryCount As Integer = 0
        Display_GetInfo(displayWidth, displayHeight, DPIx, DPIy, colorTableEntryCount)

        ' Nothing is 0 for Integer. If either DPI is 0, both axes take the display DPI, so a DPI
        ' given for only one axis is ignored.
        If imageDPIx = Nothing Or imageDPIy = Nothing Then
            imageDPIx = DPIx
            imageDPIy = DPIy
        End If

        ' get the dimensions of the image
        Dim tWidth As Integer = Nothing
        Dim tHeight As Integer = Nothing
        hDC_GetDimensions(imageDC, tWidth, tHeight)

        ' Fit to width. For example, a display area 800 wide, an image 2400 wide, a display DPI of
        ' 96 and an image DPI of 300 give 800/2400*100/0.32 ≈ 104.2%. The scale is then 0.32*1.042
        ' ≈ 0.333, and 2400 source pixels fill 800 display pixels.
        If zoomPct < 1.0 Then             ' If zoom =0, size the image to fit the viewing area
            zoomPct = (displayAreaWidth / imgWidth) * 100 / (DPIx / imageDPIx)
        End If

        ' Horizontal placement of hdc area within the display area
        Dim cropRight As Integer = imgWidth - 1, cropLeft As Integer = ScrollPctH * (imgWidth - 1 - (displayAreaWidth / ((DPIx / imageDPIx) * (zoomPct / 100)))) / 100

        ' Vertical placement of hdc area within the display area
        Dim cropBottom As Integer = imgHeight - 1, cropTop As Integer = ScrollPctV * (imgHeight - 1 - (displayAreaHeight / ((DPIy / imageDPIy) * (zoomPct / 100)))) / 100

        ' The scroll percentage selects a point within the part of the image that does not fit. At
        ' 200% zoom with the DPIs above, the scale is 0.64, the view shows 800/0.64 = 1250 source
        ' pixels, and 2399-1250 = 1149 are hidden. A 50% scroll therefore gives cropLeft = 574.
        ' When the whole image fits, the value is negative and is clamped here. ScrollPctH is
        ' ByVal, so the reset to 0 is never seen by the caller.
        If cropLeft < 0 Then
            cropLeft = 0
            ScrollPctH = 0
        End If

        If cropTop < 0 Then
            cropTop = 0
            ScrollPctV = 0
        End If

        Dim destRight As Integer = 0, destLeft As Integer = 0
        Dim destBottom As Integer = 0, destTop As Integer = 0
        Dim imgRotFlip As Drawing.RotateFlipType = RotateFlipType.RotateNoneFlipNone
        Select Case imgRotate
            Case 90
                destTop = imgWidth - cropRight : destBottom = imgWidth - cropLeft
                destLeft = cropTop : destRight = cropBottom
                imgRotFlip = Drawing.RotateFlipType.Rotate90FlipNone
            Case 180
                destTop = imgHeight - cropBottom : destBottom = imgHeight - cropTop
                destLeft = imgWidth - cropRight : destRight = imgWidth - cropLeft
                imgRotFlip = Drawing.RotateFlipType.Rotate180FlipNone
            Case 270
                destTop = cropLeft : destBottom = cropRight
                destLeft = imgHeight - cropBottom : destRight = imgHeight - cropTop
                imgRotFlip = Drawing.RotateFlipType.Rotate270FlipNone
            Case Else
                destLeft = cropLeft : destRight = cropRight
                destTop = cropTop : destBottom = cropBottom
        End Select

        cropLeft = destLeft : cropRight = destRight
        cropTop = destTop : cropBottom = destBottom

        Dim destX As Integer = 0, destY As Integer = 0
        ' The output size in display pixels is the source span times the scale (display DPI /
        ' image DPI * zoom). For example, 1250 source pixels at 0.64 give 800.
        Dim widthVAR As Integer = (cropRight - cropLeft) * ((DPIx / imageDPIx) * (zoomPct / 100))
        Dim heightVAR As Integer = (cropBottom - cropTop) * ((DPIy / imageDPIy) * (zoomPct / 100))
        ' check output sizing relative to display area
        If widthVAR > displayWidth - 1 Then
            ' pBox is too small to display the full varArea width
            ' so enlarge it to the maximum width on this Monitor
            pBox.Width = displayWidth
            ' The excess output is converted back to source pixels and trimmed from the right
            ' edge. For example, 200 display pixels too many at scale 0.64 remove about 312 source
            ' columns.
            cropRight = cropRight - ((widthVAR - (displayWidth - 1)) / ((DPIx / imageDPIx) * (zoomPct / 100)))
            widthVAR = displayWidth - 1
        End If
        If heightVAR > displayHeight - 1 Then
            ' pBox is too small to display the full varArea height
            ' so enlarge it to the maximum height on this Monitor
            pBox.Height = displayHeight
            cropBottom = cropBottom - ((heightVAR - (displayHeight - 1)) / ((DPIy / imageDPIy) * (zoomPct / 100)))
            heightVAR = displayHeight - 1
        End If
        ' The second clamp is to the visible area, so after this step widthVAR and heightVAR never
        ' exceed the pBox size captured at entry minus one.
        If widthVAR > displayAreaWidth - 1 Then
            cropRight = cropRight - ((widthVAR - (displayAreaWidth - 1)) / ((DPIx / imageDPIx) * (zoomPct / 100)))
            widthVAR = displayAreaWidth - 1
        End If
        If heightVAR > displayAreaHeight - 1 Then
            cropBottom = cropBottom - ((heightVAR - (displayAreaHeight - 1)) / ((DPIy / imageDPIy) * (zoomPct / 100)))
            heightVAR = displayAreaHeight - 1
        End If

        If widthVAR > displayAreaWidth - 1 Then
            pBox.Width = widthVAR
        End If
        If heightVAR > displayAreaHeight - 1 Then
            pBox.Height = heightVAR
        End If

        ' The bitmap takes pBox's current size, which may have been enlarged above. Any existing
        ' image is scaled into it before the clear.
        Dim img As Bitmap
        If pBox.Image Is Nothing Then
            img = New Bitmap(pBox.Width, pBox.Height)
        Else : img = New Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        Dim g As Graphics = Graphics.FromImage(img)
        ' While this HDC is held, g must not be used for GDI+ drawing. It has to be released
        ' before g is disposed.
        Dim hdc As IntPtr = g.GetHdc

        hDC_Clear(hdc, Color_SystemColor_2_Long(Drawing.ColorTranslator.ToOle(pBox.BackColor)))
        hDC_SetStretchToGray(hdc, True)

        hDC_CopySection_InTiles(imageDC, hdc,
                                cropLeft, cropTop, cropRight, cropBottom,
                                destX, destY, (widthVAR) - destX + 1, (heightVAR) - destY + 1,
                                False, True, SRCCOPY, -1)

        ' A value of 0 means no grid. A non-zero value also keeps the step division below from
        ' dividing by zero, and it must be positive, because a negative step never reaches the
        ' loop end. Lines are spaced in display pixels. For example, a DPI of 96 at 200% zoom with
        ' 4 lines per inch gives a 48 px step, and every 4th line (192 px, one inch) is drawn in
        ' the inch pass instead.
        If gridLinesPerInch <> Nothing Then
            Dim gridIdx As Integer
            Dim gridPos As Double

            ' minor gridlines along X
            Dim DIBstartPos As Double = -((cropLeft * DPIx) / imageDPIx) * zoomPct / 100
            gridIdx = 0
            gridPos = DIBstartPos
            ' The start is shifted left by the scaled crop offset, so lines stay fixed to inch 0
            ' of the image rather than to the view edge. Index 0 and positions at or before the
            ' left edge are skipped. gridPos stays Double, so no rounding error builds up along
            ' the row.
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch <> 0 Then
                        hDC_DrawRect(hdc, CInt(gridPos), 0, CInt(gridPos), heightVAR - 1, RGB(220, 220, 220), False)
                    End If
                End If
                gridIdx += 1
                gridPos += DPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until gridPos >= widthVAR

            ' minor gridlines along Y
            DIBstartPos = -((cropTop * DPIy) / imageDPIy) * zoomPct / 100
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch <> 0 Then
                        hDC_DrawRect(hdc, 0, CInt(gridPos), widthVAR - 1, CInt(gridPos), RGB(220, 220, 220), False)
                    End If
                End If
                gridIdx += 1
                gridPos += DPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until gridPos >= heightVAR

            ' inch gridlines along X
            DIBstartPos = -((cropLeft * DPIx) / imageDPIx) * zoomPct / 100
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    ' The inch lines are drawn after all minor lines so they sit on top where the
                    ' two passes cross.
                    If gridIdx Mod gridLinesPerInch = 0 Then
                        hDC_DrawRect(hdc, CInt(gridPos), 0, CInt(gridPos), heightVAR - 1, RGB(FW_THIN, FW_THIN, 255), False)
                    End If
                End If
                gridIdx += 1
                gridPos += DPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until gridPos >= widthVAR

            ' inch gridlines along Y
            DIBstartPos = -((cropTop * DPIy) / imageDPIy) * zoomPct / 100
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch = 0 Then
                        hDC_DrawRect(hdc, 0, CInt(gridPos), widthVAR - 1, CInt(gridPos), RGB(FW_THIN, FW_THIN, 255), False)
                    End If
                End If
                gridIdx += 1
                gridPos += DPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until gridPos >= heightVAR
        End If

        ' The HDC must be released before img is rotated or copied. Until it is released, GDI
        ' drawing on it is not guaranteed to be in the bitmap.
        g.ReleaseHdc(hdc)
        g.Dispose()

        img.RotateFlip(imgRotFlip)
        ' The old image has already been read as the source for img, so it can be disposed here
        ' before being replaced.
        If Not IsNothing(pBox.Image) Then pBox.Image.Dispose()

        ' pBox keeps its own copy, which is why img can be disposed straight after.
        pBox.Image = New Bitmap(img)

        ' Fixed 12/11/12 Avoid memory leak
        img.Dispose()

        ' Restores the size captured at entry and undoes any enlargement made for building the
        ' frame.
        pBox.Width = displayAreaWidth
        pBox.Height = displayAreaHeight
        pBox.Visible = True
        pBox.Refresh()

        g = Nothing
        img = Nothing

        Return True

    End Function


    ''' <summary>
    ''' Same display sequence as hDC_2_PicBox, but the pixels are read straight from DIB memory
    ''' through StretchDIBits, and there is no rotation. dibBytesPerScanline is not used for the
    ''' copy; the header is rebuilt from the width, height and bit depth.
    ''' </summary>
    Public Sub hDIB_2_PicBox(ByVal dibPointer As IntPtr,
            ByVal dibWidth As Integer, ByVal dibHeight As Integer,
            ByRef dibBitsPerPixel As Integer,
            ByVal dibBytesPerScanline As Integer,
           ByRef pBox As PictureBox,
           Optional ByVal zoomPct As Double = 100,
           Optional ByVal imageDPIx As Integer = Nothing,      ' defaults to DPI setting of the current display
           Optional ByVal imageDPIy As Integer = Nothing,      '   if either parameter is missing, the display DPI is used for both X and Y
           Optional ByVal ScrollPctH As Double = 0,
           Optional ByVal ScrollPctV As Double = 0,
           Optional ByVal gridLinesPerInch As Integer = Nothing)

        ' 3/10/11  line copy oriented display sequence based on Pct scroll settings
        ' 3/9/11   Asynchronous DIB-to-PictureBox function used with GET_Image_List function

        ' Arguments syntax: DIB_dataPtr, DIB_width, DIB_height, DIB_BitsPerPixel, pictureBox,
        '                       Zoom %, Hpos %, Vpos %

        Dim imgWidth As Integer = dibWidth
        ' A negative dibHeight marks a top-down DIB. Its absolute value is the row count, while
        ' the signed value is still passed to the header at the DIB_CreateBITMAPINFO call.
        Dim imgHeight As Integer = System.Math.Abs(dibHeight)

        Dim displayAreaWidth As Integer = pBox.Width
        Dim displayAreaHeight As Integer = pBox.Height

        Dim DPIx As Integer = Nothing, DPIy As Integer = Nothing
        Dim displayWidth As Integer = Nothing, displayHeight As Integer = Nothing
        Dim colorTableEntryCount As Integer = 0
        Display_GetInfo(displayWidth, displayHeight, DPIx, DPIy, colorTableEntryCount)

        If imageDPIx = Nothing Or imageDPIy = Nothing Then
            imageDPIx = DPIx
            imageDPIy = DPIy
        End If

        Dim imgTiffPhysicalWidth As Integer = dibWidth
        Dim imgTiffPhysicalHeight As Integer = System.Math.Abs(dibHeight)
        If zoomPct < 1.0 Then             ' If zoom =0, size the image to fit the viewing area
            zoomPct = (displayAreaWidth / imgWidth) * 100 / (DPIx / imageDPIx)
        End If

        ' Horizontal placement of hdc area within the display area
        Dim cropRight As Integer = imgWidth - 1, cropLeft As Integer = ScrollPctH * (imgWidth - 1 - (displayAreaWidth / ((DPIx / imageDPIx) * (zoomPct / 100)))) / 100

        ' Vertical placement of hdc area within the display area
        Dim cropBottom As Integer = imgHeight - 1, cropTop As Integer = ScrollPctV * (imgHeight - 1 - (displayAreaHeight / ((DPIy / imageDPIy) * (zoomPct / 100)))) / 100
        If cropLeft < 0 Then
            cropLeft = 0
            ScrollPctH = 0
        End If
        If cropTop < 0 Then
            cropTop = 0
            ScrollPctV = 0
        End If

        Dim destX As Integer = 0, destY As Integer = 0
        Dim widthVAR As Integer = (cropRight - cropLeft) * ((DPIx / imageDPIx) * (zoomPct / 100))
        Dim heightVAR As Integer = (cropBottom - cropTop) * ((DPIy / imageDPIy) * (zoomPct / 100))
        ' check output sizing relative to display area
        If widthVAR > displayWidth - 1 Then
            ' pBox is too small to display the full varArea width
            ' so enlarge it to the maximum width on this Monitor
            pBox.Width = displayWidth
            cropRight = cropRight - ((widthVAR - (displayWidth - 1)) / ((DPIx / imageDPIx) * (zoomPct / 100)))
            widthVAR = displayWidth - 1
        End If
        If heightVAR > displayHeight - 1 Then
            ' pBox is too small to display the full varArea height
            ' so enlarge it to the maximum height on this Monitor
            pBox.Height = displayHeight
            cropBottom = cropBottom - ((heightVAR - (displayHeight - 1)) / ((DPIy / imageDPIy) * (zoomPct / 100)))
            heightVAR = displayHeight - 1
        End If

        If widthVAR > displayAreaWidth - 1 Then
            pBox.Width = widthVAR
        End If
        If heightVAR > displayAreaHeight - 1 Then
            pBox.Height = heightVAR
        End If

        Dim img As Bitmap
        If pBox.Image Is Nothing Then
            img = New Bitmap(pBox.Width, pBox.Height)
        Else : img = New Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If

        Dim g As Graphics = Graphics.FromImage(img)
        Dim hdc As IntPtr = g.GetHdc

        hDC_Clear(hdc, Color_SystemColor_2_Long(Drawing.ColorTranslator.ToOle(pBox.BackColor)))
        hDC_SetStretchToGray(hdc, True)

        Dim dibInfoBytes(0) As Byte

        ' Build bitmapinfo from DIB storage parameters
        DIB_CreateBITMAPINFO(dibWidth, dibHeight, dibBitsPerPixel, dibInfoBytes, 0, 0)

        Dim retValue As Integer

        ' With a positive dibHeight (a bottom-up DIB), StretchDIBits counts the source Y from the
        ' bottom row, so cropTop is measured from the bottom in that case.
        retValue = StretchDIBits_NoUDT_ByVal(hdc, destX, destY, widthVAR - destX + 1, heightVAR - destY + 1,
                                cropLeft, cropTop, cropRight - cropLeft + 1, cropBottom - cropTop + 1,
                                dibPointer, dibInfoBytes, 0, SRCCOPY)

        If gridLinesPerInch <> Nothing Then
            Dim gridIdx As Integer
            Dim gridPos As Integer

            ' minor gridlines along X
            Dim DIBstartPos As Integer = CInt(-((cropLeft * DPIx) / imageDPIx) * zoomPct / 100)
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch <> 0 Then hDC_DrawRect(hdc, gridPos, 0, gridPos, heightVAR - 1, RGB(220, 220, 220), False)
                End If
                gridIdx += 1
                ' Here gridPos is an Integer and is rounded on every step, so the error adds up. A
                ' 37.5 px step lands at 38, 76 and 114 instead of 37.5, 75 and 112.5. The Do ...
                ' Loop While form runs the body once even when the area is empty.
                gridPos = CInt(gridPos + DPIx * zoomPct / 100 / gridLinesPerInch)
            Loop While gridPos < widthVAR

            ' minor gridlines along Y
            DIBstartPos = CInt(-((cropTop * DPIy) / imageDPIy) * zoomPct / 100)
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch <> 0 Then hDC_DrawRect(hdc, 0, gridPos, widthVAR - 1, gridPos, RGB(220, 220, 220), False)
                End If
                gridIdx += 1
                gridPos = CInt(gridPos + DPIy * zoomPct / 100 / gridLinesPerInch)
            Loop While gridPos < heightVAR

            ' inch gridlines along X
            DIBstartPos = CInt(-((cropLeft * DPIx) / imageDPIx) * zoomPct / 100)
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch = 0 Then hDC_DrawRect(hdc, gridPos, 0, gridPos, heightVAR - 1, RGB(FW_THIN, FW_THIN, 255), False)
                End If
                gridIdx += 1
                gridPos = CInt(gridPos + DPIx * zoomPct / 100 / gridLinesPerInch)
            Loop While gridPos < widthVAR

            ' inch gridlines along Y
            DIBstartPos = CInt(-((cropTop * DPIy) / imageDPIy) * zoomPct / 100)
            gridIdx = 0
            gridPos = DIBstartPos
            Do
                If gridIdx > 0 And gridPos > 0 Then
                    If gridIdx Mod gridLinesPerInch = 0 Then hDC_DrawRect(hdc, 0, gridPos, widthVAR - 1, gridPos, RGB(FW_THIN, FW_THIN, 255), False)
                End If
                gridIdx += 1
                gridPos = CInt(gridPos + DPIy * zoomPct / 100 / gridLinesPerInch)
            Loop While gridPos < heightVAR
        End If

        g.ReleaseHdc(hdc)
        g.Dispose()

        If Not IsNothing(pBox.Image) Then pBox.Image.Dispose()
        pBox.Image = New Bitmap(img)

        ' Fixed 12/11/12 Avoid memory leak
        img.Dispose()

        pBox.Width = displayAreaWidth
        pBox.Height = displayAreaHeight
        pBox.Visible = True
        pBox.Refresh()

    End Sub


    Public Sub hDC_DrawLine_WithPen(ByVal imageDC As IntPtr, ByVal lineX1 As Integer, ByVal lineY1 As Integer, ByVal lineX2 As Integer, ByVal lineY2 As Integer, ByVal hPen As IntPtr)
        ' Draw a line in the DC with the attributes of the selected Pen
        '-------------------------------------------------------------------

        '09jun2017 initial coding

        Dim prevObjH As IntPtr
        ' A zero hPen draws with whatever pen the DC already has. Only a selected pen is swapped
        ' back afterwards.
        If hPen <> IntPtr.Zero Then prevObjH = SelectObject(imageDC, hPen)

        ' LineTo leaves out the end point. Horizontal and vertical lines are extended by one pixel
        ' at their larger end so that both end points are drawn.
        If lineY2 = lineY1 Then
            'horizontal line
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            Else : If lineX2 < lineX1 Then lineX1 = lineX1 + 1
            End If
        Else
            If lineX2 = lineX1 Then
                'vertical line
                If lineY2 >= lineY1 Then
                    lineY2 = lineY2 + 1
                Else : If lineY2 < lineY1 Then lineY1 = lineY1 + 1
                End If
            Else
                'diagonal line
                ' do not add one pixel length to the end of a rectangle diagonal
            End If
        End If

        Dim lpPoint() As Byte = {0}
        Call UDT_InitPOINTAPI(lpPoint)
        MoveToEx_NoUDT(imageDC, lineX1, lineY1, lpPoint)
        LineTo(imageDC, lineX2, lineY2)

        If hPen <> IntPtr.Zero Then SelectObject(imageDC, prevObjH)

    End Sub

    ''' <summary>
    ''' Creates a solid pen for this one line and deletes it afterwards. The pen is deselected
    ''' first, because GDI objects must not be deleted while they are still selected in a DC.
    ''' </summary>
    Public Sub hDC_DrawLine(ByVal imageDC As IntPtr, ByVal lineX1 As Integer, ByVal lineY1 As Integer, ByVal lineX2 As Integer, ByVal lineY2 As Integer, ByVal lineWidth As Integer, ByVal lineColor As Integer)
        ' Draw a line in the DC with the RGB Value
        '------------------------------------------------------------------------------------------------

        ' CREATE a PEN
        Dim hPen As IntPtr = CreatePen(PenStyle.PS_SOLID, lineWidth, lineColor)
        ' Select this PEN in the DC
        ' Save current Pen to restore later
        Dim hPenPrev As IntPtr = SelectObject(imageDC, hPen)

        ' A diagonal cannot be extended by one pixel along an axis, so its end pixel is set
        ' directly instead.
        If lineY2 = lineY1 Then
            'horizontal line
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            Else : If lineX2 < lineX1 Then lineX1 = lineX1 + 1
            End If
        Else
            If lineX2 = lineX1 Then
                'vertical line
                If lineY2 >= lineY1 Then
                    lineY2 = lineY2 + 1
                Else : If lineY2 < lineY1 Then lineY1 = lineY1 + 1
                End If
            Else
                'diagonal line
                SetPixelV(imageDC, lineX2, lineY2, lineColor)
                ' do not add one pixel length to the end of a rectangle diagonal
            End If
        End If

        Dim lpPoint() As Byte = {0}
        Call UDT_InitPOINTAPI(lpPoint)
        ' Move to the Start Position
        MoveToEx_NoUDT(imageDC, lineX1, lineY1, lpPoint)
        ' Draw a line between the Start and End coordinates
        LineTo(imageDC, lineX2, lineY2)

        ' Restore the previous PEN
        SelectObject(imageDC, hPenPrev)
        ' Release the created PEN resource to system memory
        DeleteObject(hPen)

    End Sub

    Public Sub hDC_GetObjectHandles(ByVal imageDC As IntPtr, ByRef hBitmap As IntPtr, ByRef hPen As IntPtr, ByRef hBrush As IntPtr, ByRef hFont As IntPtr, ByRef hDIBptr As IntPtr, ByRef hPal As IntPtr)
        ' These handles are still selected in the DC and owned by it. Callers must not delete them
        ' while they remain selected.
        hBitmap = GetCurrentObject(imageDC, OBJ_BITMAP)
        hPen = GetCurrentObject(imageDC, OBJ_PEN)
        hBrush = GetCurrentObject(imageDC, OBJ_BRUSH)
        hFont = GetCurrentObject(imageDC, OBJ_FONT)
        hPal = GetCurrentObject(imageDC, OBJ_PAL)
        hDIBptr = hDC_GetDIBpointer(imageDC)
    End Sub

    Public Sub hDC_ReplaceColor(ByVal imgDC As IntPtr, ByVal findClr As Integer, ByVal newClr As Integer)
        ' example:  hDC_ReplaceColor(Image3.hDC, COLORx4_SILVER, COLOR_WHITE_NORMAL)
        Dim imgWidth As Integer = Nothing, imgHeight As Integer = Nothing
        hDC_GetDimensions(imgDC, imgWidth, imgHeight)
        Dim x As Integer, y As Integer
        Dim thisPixelClr As Integer

        ' examine the pixels  in the display
        For y = 0 To imgHeight - 1
            For x = 0 To imgWidth - 1
                ' GetPixel returns a COLORREF (red in the low byte), so findClr and newClr must be
                ' in that form, not .NET ARGB. This makes one GDI call per pixel, for width*height
                ' calls in total.
                thisPixelClr = GetPixel(imgDC, x, y)
                ' HOW TO FIND A PIXEL MATCH:
                If thisPixelClr = findClr Then SetPixelV(imgDC, x, y, newClr)
            Next x
        Next y


    End Sub

    ''' <summary>
    ''' Returns a COLORREF. Points outside the clip region return the invalid-colour value instead
    ''' of a colour.
    ''' </summary>
    Public Function hDC_GetPixel(ByVal imgDC As IntPtr, ByVal pxX As Integer, ByVal pxY As Integer) As Integer
        ' Return the Pixel value at an x,y location in the display image
        Return GetPixel(imgDC, pxX, pxY)
    End Function

    ''' <summary>
    ''' The image is rescaled to pBox's current size before the colours are swapped.
    ''' </summary>
    Public Sub PicBox_ReplaceColor(ByRef pBox As PictureBox, ByVal findClr As Integer, ByVal newClr As Integer)
        ' Support Function for Scanning Pixels
        Dim img As Bitmap
        If pBox.Image Is Nothing Then
            img = New Bitmap(pBox.Width, pBox.Height)
        Else : img = New Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        Dim g As Graphics = Graphics.FromImage(img)
        Dim hdc As IntPtr = g.GetHdc

        ' Find PixelValues in the ImageDC of the DIB that are current:
        hDC_ReplaceColor(hdc, findClr, newClr)

        ' release the this deviceContext resource
        g.ReleaseHdc(hdc)
        g.Dispose()
        ' update the PictureBox with the image found on the imageDC
        If Not IsNothing(pBox.Image) Then pBox.Image.Dispose()
        pBox.Image = New Bitmap(img)
        img.Dispose()
    End Sub

    Private Function hDIB_Create_WithColorTable(ByVal configDC As IntPtr, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef imgColorTable() As Integer, ByRef dibPointer As IntPtr) As IntPtr
        ' Create an independent DIB storage area, same configuration as in DDB with Color Table
        'returns BitmapHandle


        If imgBitsPerPixel <> 1 And imgBitsPerPixel <> 4 And imgBitsPerPixel <> 8 And imgBitsPerPixel <> 16 Then imgBitsPerPixel = 1

        Dim bytesPerScanLine As Integer = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)
        ' Initialize BitmapInfo structure stored as array of bytes
        Dim bitmapInfoBytes(0) As Byte
        Dim usage As Integer = 0
        ' The table size is 2 to the power of the depth. Any unsupported depth has already become
        ' 1, giving 2 entries. For the other depths, 4 gives 16, 8 gives 256 and 16 gives 65536.
        Dim sizeImageColorTable As Integer = 2 ^ imgBitsPerPixel
        DIB_CreateBITMAPINFO_WithColorTable(imgWidth, imgHeight, imgBitsPerPixel, sizeImageColorTable, imgColorTable, bitmapInfoBytes)
        ' Create a DIBsection bitmap with a pointer to the DIB storage area
        ' The pointer to the bits is returned through dibBitsPtr
        Dim DIBbitmapHandle As IntPtr
        Dim dibBitsPtr As IntPtr = Nothing
        DIBbitmapHandle = CreateDIBSection_NoUDT(configDC, bitmapInfoBytes, usage, dibBitsPtr, IntPtr.Zero, 0)
        ' The bit memory belongs to the DIB section and stays valid only until the returned handle
        ' is deleted.
        dibPointer = dibBitsPtr
        Return DIBbitmapHandle
    End Function

    Private Function hPal_CreateFromColors(ByRef imgColorTable() As Drawing.Color, ByVal colortableEntryCount As Integer) As IntPtr
        ' Create a Palette Handle from a Color Array
        Dim logPaletteArray(0) As Byte
        UDT_InitLOGPALETTE(logPaletteArray, colortableEntryCount)

        Dim paletteEntries(colortableEntryCount - 1) As Integer
        Dim i As Integer
        Dim tColorArray(3) As Byte
        For i = 0 To colortableEntryCount - 1
            ' The bytes are packed R, G, B, 0 into a little-endian Int32, matching the red, green,
            ' blue and flags order of a palette entry.
            tColorArray(0) = imgColorTable(i).R : tColorArray(1) = imgColorTable(i).G : tColorArray(2) = imgColorTable(i).B : tColorArray(3) = 0
            paletteEntries(i) = BitConverter.ToInt32(tColorArray, 0)
        Next i

        UDT_SetLOGPALETTE(logPaletteArray, colortableEntryCount, 768, paletteEntries)

        Return CreatePalette_NoUDT(logPaletteArray)
    End Function

    Private Function hPal_Create(ByRef imgColorTable() As Integer, ByVal colortableEntryCount As Integer) As IntPtr
        ' Create a Palette Handle from a Color Array
        Dim logPaletteArray(0) As Byte
        UDT_InitLOGPALETTE(logPaletteArray, colortableEntryCount)
        UDT_SetLOGPALETTE(logPaletteArray, colortableEntryCount, 768, imgColorTable)
        Return CreatePalette_NoUDT(logPaletteArray)
    End Function

    ''' <summary>
    ''' A zero handle is ignored, and the handle is zeroed after deletion, so calling this twice is
    ''' harmless.
    ''' </summary>
    Private Sub hPal_Destroy(ByRef hPal As IntPtr)
        ' Discard the defined Logical Palette Object
        If hPal = IntPtr.Zero Then
            ' no handle to be discarded
        Else
            Dim objectDeleted As Integer = DeleteObject(hPal)
            hPal = IntPtr.Zero
        End If
    End Sub


    Public Function hPen_CreateSolidPen(ByVal penWidth As Integer, ByVal penColor As Integer) As IntPtr
        ' appropriate for 1 or more pixels with color in a given Device Context
        Return CreatePen(PenStyle.PS_SOLID, penWidth, penColor)
    End Function

    Public Function hPen_CreateCustom(ByVal penWidth As Integer, ByVal penColor As Integer, ByVal penStyleDashArray() As Integer, ByVal penStyleDashCount As Integer) As IntPtr
        ' Create a custom line style from the setup parameters
    End Function

    Public Function hPen_CreateEx(ByVal penWidth As Integer, ByVal penColor As Integer, ByVal penStyle As Integer, ByVal penCap As Integer, ByVal penJoin As Integer, ByVal penGeometric As Boolean) As IntPtr


        Dim styleFlags As Integer

        Dim penColorRef As ColorRef
        ' Only the low three bytes are kept, giving COLORREF order with red in the low byte. Any
        ' high byte of penColor is dropped.
        Dim colorBytes() As Byte = BitConverter.GetBytes(penColor)
        penColorRef.byte0 = colorBytes(0) : penColorRef.byte1 = colorBytes(1) : penColorRef.byte2 = colorBytes(2)


        ' Set the style field for ExtCreatePen
        ' Parameter combinations suggested by MSDN for Win32 ExtCreatePen Function and ExtLogPen struct
        '
        ' For PS_COSMETIC: The style field can be any combination of PS_COSMETIC, PS_SOLID, and the following: PS_DOT, PS_DASH, PS_ DASHDOT, PS_DASHDOTDOT, and PS_USERSTYLE
        ' For PS_GEOMETRIC: The style field can be any combination of PS_GEOMETRIC and any of the available PS_ENDCAP_XXXXX and PS_JOIN_Xxxxxxx values
        Dim penLogBrush As LogBrush
        penLogBrush = New LogBrush
        penLogBrush.ClrRef = penColorRef
        penLogBrush.lpHatch = 0
        penLogBrush.Style = 0
        styleFlags = penStyle Or penCap Or penJoin

        ' End caps and joins only take effect on geometric pens. Without this flag, penCap and
        ' penJoin are still OR-ed into the style.
        If penGeometric = True Then
            ' Geometric line type works exclusively with line styles specified from the High Word values (PS_ENDCAP_? and PS_JOIN_?)
            styleFlags = styleFlags Or PS_GEOMETRIC
        End If

        ' Build bytes for array parameters to function ExtCreatePen
        Dim styleArray(0) As UInt64

        ' Call ExtCreatePen
        Dim hPen As IntPtr = ExtCreatePen(styleFlags, penWidth, penLogBrush, 0, IntPtr.Zero)
        Return hPen

    End Function

    Public Function Image_GetSinglePixelJPGbytes(ByVal inpColor As Color) As Byte()

        Dim bMap As New Bitmap(1, 1, PixelFormat.Format24bppRgb)
        bMap.SetPixel(0, 0, inpColor)

        Dim mStream As New MemoryStream
        bMap.Save(mStream, Drawing.Imaging.ImageFormat.Jpeg)
        bMap.Dispose()

        ' get bytes representing the Single Pixel JPG 
        Dim jpgBytes(CInt(mStream.Length - 1)) As Byte

        ' Save leaves the stream at its end, so it is rewound before reading. The array bound of
        ' Length-1 gives exactly Length bytes.
        mStream.Position = 0
        mStream.Read(jpgBytes, 0, jpgBytes.Length)
        mStream.Close() : mStream.Dispose()

        Return jpgBytes

    End Function

    Public Function hPen_Create(ByVal penWidth As Integer, ByVal penColor As Integer, ByVal penStyle As Integer) As IntPtr
        ' Note: variable-width dashed line is undefined for device context functions
        Return CreatePen(penStyle, penWidth, penColor)
    End Function

    Public Sub Color_HSV_2_RGB(ByVal Hvalue As Double, ByVal sValue As Double, ByVal vValue As Double, ByRef Rvalue As Integer, ByRef Gvalue As Integer, ByRef Bvalue As Integer)
        ' Convert a Hue (degrees), Saturation (0-1) and Value (0-1) color to RGB components (0-255)

        ' Solve for an RGB value
        Dim p As Double, q As Double, t As Double
        ' With zero saturation the colour is a grey, with all three channels at vValue*255.
        If sValue = 0 Then
            ' Monochromatic
            Rvalue = CInt(vValue * 255) : Gvalue = CInt(vValue * 255) : Bvalue = CInt(vValue * 255)
            Exit Sub
        End If

        Dim h As Double = Hvalue / 60
        ' Hvalue must be in the range 0 to below 360. At 360 or at negative values, i falls
        ' outside 0-5, no case matches, and the outputs keep what was passed in. For example,
        ' H=210, S=0.5 and V=1 give i=3, p=127.5 and q=191.25, so R=128 (CInt rounds to even),
        ' G=191 and B=255.
        Dim i As Integer = CInt(Fix(h))
        Dim f As Double = h - i
        p = vValue * (1 - sValue) * 255
        q = vValue * (1 - sValue * f) * 255
        t = vValue * (1 - sValue * (1 - f)) * 255
        Select Case i
            Case 0
                Rvalue = CInt(vValue * 255) : Gvalue = CInt(t) : Bvalue = CInt(p)
            Case 1
                Rvalue = CInt(q) : Gvalue = CInt(vValue * 255) : Bvalue = CInt(p)
            Case 2
                Rvalue = CInt(p) : Gvalue = CInt(vValue * 255) : Bvalue = CInt(t)
            Case 3
                Rvalue = CInt(p) : Gvalue = CInt(q) : Bvalue = CInt(vValue * 255)
            Case 4
                Rvalue = CInt(t) : Gvalue = CInt(p) : Bvalue = CInt(vValue * 255)
            Case 5
                Rvalue = CInt(vValue * 255) : Gvalue = CInt(p) : Bvalue = CInt(q)
        End Select
    End Sub

    ''' <summary>
    ''' Header for 16, 24 or 32 bits per pixel only. Any other depth is forced to 16.
    ''' dibBitsPerPixel is passed in by value, so the caller's variable is unchanged.
    ''' </summary>
    Private Sub DIB_CreateBITMAPINFO(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByRef retBitmapInfoBytes() As Byte, ByVal dibDPIx As Integer, ByVal dibDPIy As Integer)

        ' VERIFY DIB IMAGE CHARACTERISTICS
        If imgBPP <> BitDepth.BPP_16 And imgBPP <> BitDepth.BPP_24 And imgBPP <> BitDepth.BPP_32 Then imgBPP = BitDepth.BPP_16
        ' The absolute value makes a top-down (negative) height give a positive image size.
        Dim dataBytes As Integer = DIB_GetBytesPerScanLine(imgW, imgBPP) * System.Math.Abs(imgH)
        ' 39.37 inches per metre, so 300 dpi gives 11811 pixels per metre. Callers here pass 0,
        ' which gives 0.
        Dim dpix As Integer = CInt(dibDPIx * 39.37)           ' Pixels/meter horizontal
        Dim dpiy As Integer = CInt(dibDPIy * 39.37)           ' Pixels/meter vertical
        ' 06jul2014
        Call UDT_InitBITMAPINFO_NoColorTable(retBitmapInfoBytes)
        Dim colorTableSize As Integer = 0
        If imgBPP < BitDepth.BPP_24 Then
            ' Using a palette color table
        Else
            ' Using a DirectColor Color Table (no translation of color values)
        End If
        ' 06jul2014
        Call UDT_SetBITMAPINFO_NoColorTable(retBitmapInfoBytes, imgW, imgH, 1, imgBPP, colorTableSize, dataBytes, dpix, dpiy)

    End Sub

    Public Sub hDC_DrawPolygon(ByVal imageDC As IntPtr, ByVal startPosX As Integer, ByVal startPosY As Integer, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, ByVal hPen As IntPtr, ByVal hBrush As IntPtr, ByVal drawBorder As Boolean, ByVal fillInside As Boolean, Optional ByVal rectRoundingX As Integer = Nothing, Optional ByVal rectRoundingY As Integer = Nothing)
        ' Input:  ImageDC in form of a pictureBox.image.dc.handle
        ' Draw a Polygon with a Start and array of x/y coordinates
        ' NOte:  the Polygon function does not support rounded Rectangles
        '----------------------------------------------------------------
        '25jun2017: problem with negative numbers in the two array inputs (arrayPosX(x), arrayPosY(y))? Center for slantline pivots (elseOrientation)
        '28jun2017: correct draw filled polygon in the correct color

        Dim coordIDX As Integer
        Dim pointCount As Integer
        Dim POINTAPIsarray(,) As Byte
        Dim errorIDnumber As Integer
        Dim prevObjH, prevObjH_Brush As IntPtr
        Dim pointReturned As Integer
        Dim lastParam As Integer


        ' The arrays must hold at least arrayPosCount entries, and at least one. A count of 1
        ' becomes a single line from the start point.
        If arrayPosCount = 1 Then
            ' draw a simple line:
            hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
        Else
            ' not filled inside: an outline
            If fillInside = False Then
                ' Rounded corners are built only for unfilled shapes with exactly 4 points and
                ' equal X and Y radii. Otherwise the points are drawn as straight segments.
                If arrayPosCount = 4 AndAlso rectRoundingX > 0 AndAlso rectRoundingX = rectRoundingY Then
                    ' Support drawing rounded corner rectangles, use Path AngleArcTo method
                    Dim thisCornerRadius As Integer = rectRoundingX
                    Dim Px1 As Integer
                    Dim Py1 As Integer
                    Dim Px2 As Integer
                    Dim Py2 As Integer
                    ' returns the Min/Max x and y coordinates
                    hDC_Path_PolyLineTo_GetBOXcoordinates(arrayPosX, arrayPosY, Px1, Py1, Px2, Py2)

                    ' The path runs down the left side and then counter-clockwise. Each corner is
                    ' a 90° arc centred one radius in from the bounding box.
                    hDC_Path_MoveTo(imageDC, Px1, Py1 + thisCornerRadius)
                    hDC_Path_LineTo(imageDC, Px1, Py2 - thisCornerRadius)
                    hDC_Path_AngleArcTo(imageDC, Px1 + thisCornerRadius, Py2 - thisCornerRadius, thisCornerRadius, 180, 90)

                    hDC_Path_LineTo(imageDC, Px2 - thisCornerRadius, Py2)
                    hDC_Path_AngleArcTo(imageDC, Px2 - thisCornerRadius, Py2 - thisCornerRadius, thisCornerRadius, 270, 90)

                    hDC_Path_LineTo(imageDC, Px2, Py1 + thisCornerRadius)
                    hDC_Path_AngleArcTo(imageDC, Px2 - thisCornerRadius, Py1 + thisCornerRadius, thisCornerRadius, 0, 90)

                    hDC_Path_LineTo(imageDC, Px1 + thisCornerRadius, Py1)
                    hDC_Path_AngleArcTo(imageDC, Px1 + thisCornerRadius, Py1 + thisCornerRadius, thisCornerRadius, 90, 90)

                Else
                    'not filled and not rounded corner box - connected line segments
                    hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
                    ' Segments run from the start point through every array point. The outline is
                    ' closed only when the last point equals the start point.
                    For coordIDX = 0 To arrayPosCount - 1 - 1
                        hDC_DrawLine_WithPen(imageDC, arrayPosX(coordIDX), arrayPosY(coordIDX), arrayPosX(coordIDX + 1), arrayPosY(coordIDX + 1), hPen)
                    Next coordIDX
                End If

            Else
                ' Fill Inside TRUE
                ' GDI will automatically add a pixel at the end coordinate and an extra pixel length in x,y of the diagonal line

                ' comply with the memory layout required by GDI Polygon
                ' Initialize the Polygon support library and reserve memory
                Dim lpPoint(0) As Byte
                Call UDT_InitPOINTAPI(lpPoint)
                ' The point list is the start point plus every array point. Polygon joins the last
                ' point back to the first.
                pointCount = arrayPosCount + 1           ' Create a polygon with one extra to "close" the figure
                ReDim POINTAPIsarray(pointCount - 1, 7)
                ' set values for Start Coordinates
                Call UDT_SetPOINTAPI(lpPoint, startPosX, startPosY)
                lastParam = 0
                ' copy the coordinate values to the destination array
                Call CopyBytes_FromPointAPItoBytes(POINTAPIsarray, lastParam, lpPoint)
                ' add all the successive values
                For coordIDX = 1 To pointCount - 1
                    ' change structure values to the next Coordinate
                    Call UDT_SetPOINTAPI(lpPoint, arrayPosX(coordIDX - 1), arrayPosY(coordIDX - 1))
                    ' copy the coordinate values to the destination array
                    Call CopyBytes_FromPointAPItoBytes(POINTAPIsarray, coordIDX, lpPoint)
                Next coordIDX
                errorIDnumber = 1
                ' Select an empty pen and save the initial pen in the DeviceContext
                prevObjH = IntPtr.Zero : prevObjH_Brush = IntPtr.Zero
                ' Put the requested pen into the device context
                If hPen <> IntPtr.Zero Or drawBorder = False Then prevObjH = SelectObject(imageDC, hPen)

                ' Select the brush so it can be used to fill the interior of the polygon
                If hBrush <> IntPtr.Zero Or fillInside = False Then prevObjH_Brush = SelectObject(imageDC, hBrush)

                If fillInside = True Then
                    pointReturned = Polygon_NoUDT(imageDC, POINTAPIsarray, pointCount)
                Else
                    ' draw with open ends
                    pointReturned = PolylineTo_NoUDT(imageDC, POINTAPIsarray, pointCount)
                End If
                ' restore system to initial DC state
                If hPen <> IntPtr.Zero Then SelectObject(imageDC, prevObjH)
                If hBrush <> IntPtr.Zero Then SelectObject(imageDC, prevObjH_Brush)

            End If

        End If

    End Sub

    ''' <summary>
    ''' One row holds one POINT of 8 bytes, two 32-bit coordinates.
    ''' </summary>
    Private Sub CopyBytes_FromPointAPItoBytes(ByRef destArray(,) As Byte, ByRef dim1idx As Integer, ByRef bytesPOINTAPI() As Byte)
        'Copy the bytes array to a destination array
        For j As Integer = 0 To 7
            destArray(dim1idx, j) = bytesPOINTAPI(j)
        Next j
    End Sub

    Public Sub hDC_DrawPolyBezier(ByVal imageDC As IntPtr, ByVal startPosX As Integer, ByVal startPosY As Integer, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, ByVal hPen As IntPtr, ByVal hBrush As IntPtr, ByVal drawBorder As Boolean, ByVal fillInside As Boolean)
        ' Draw a Set of Bezier curves, a connected smooth curve
        '****
        ' Points is an array, index of first point is 0, count=n+1
        '------------------------------------------------------------
        Dim coordIDX As Integer
        Dim pointCount As Integer
        Dim POINTAPIsarray(,) As Byte
        Dim errorIDnumber As Integer

        If arrayPosCount = 1 Then
            ' draw a simple line:
            hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
        Else

            ' Define the curve points
            Dim lpPoint(0) As Byte
            Call UDT_InitPOINTAPI(lpPoint)
            pointCount = arrayPosCount
            ' The array has arrayPosCount+1 rows, with the start point in row 0 and the array
            ' points after it.
            ReDim POINTAPIsarray(arrayPosCount, 7)

            Call UDT_SetPOINTAPI(lpPoint, startPosX, startPosY)

            Dim lastParam As Integer = 0

            ' copy the point values to the destination array
            Call CopyBytes_FromPointAPItoBytes(POINTAPIsarray, lastParam, lpPoint)
            For coordIDX = 1 To pointCount
                Call UDT_SetPOINTAPI(lpPoint, arrayPosX(coordIDX - 1), arrayPosY(coordIDX - 1))
                ' copy the point values to the destination array
                Call CopyBytes_FromPointAPItoBytes(POINTAPIsarray, coordIDX, lpPoint)
            Next coordIDX
            errorIDnumber = 1

            ' Set pen and brush to be used in drawing
            ' This is a device context function, not a path function
            Dim prevObjH, prevObjH_Brush As IntPtr : prevObjH = IntPtr.Zero : prevObjH_Brush = IntPtr.Zero

            ' Put the requested pen into the device context
            If hPen <> IntPtr.Zero Or drawBorder = False Then prevObjH = SelectObject(imageDC, hPen)

            ' Select the brush so it can be used to fill the interior of the polygon
            If hBrush <> IntPtr.Zero Or fillInside = False Then prevObjH_Brush = SelectObject(imageDC, hBrush)

            Dim pointReturned As Integer

            ' Bezier Curve coordinates requires one extra entry at the beginning for the start point
            pointCount = arrayPosCount + 1

            ' PolyBezier needs 1 + 3n points, so arrayPosCount must be a multiple of 3, with two
            ' control points and one end point per curve.
            pointReturned = PolyBezier_NoUDT(imageDC, POINTAPIsarray, pointCount)

            ' restore system to initial DC state
            If hPen <> IntPtr.Zero Then SelectObject(imageDC, prevObjH)
            If hBrush <> IntPtr.Zero Then SelectObject(imageDC, prevObjH_Brush)

        End If


    End Sub
End Module
