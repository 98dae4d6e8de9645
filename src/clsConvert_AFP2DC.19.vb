Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    Public Function AFP2DC_DrawBGR_3(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByVal drawonImage As System.Drawing.Image, ByVal dcDPIx As Integer, ByVal dcDPIy As Integer, ByVal pgdDPIx As Integer, ByVal pgdDPIy As Integer, ByRef retObjNumBytes As Integer) As Boolean
        '
        ' for each record in BGR object (starting with BGR),
        '   decode parameter
        retObjNumBytes = 0
        Dim fileOffsetStart As Long = afpFileOffset

        ' The default pen is 1 wide and black, and the default brush is solid black. Any color or
        ' line order may destroy these handles and create new ones. The variables always point at
        ' the live handle, so the Finally block can release exactly one pen and one brush.
        Dim hPenDefault As IntPtr = modDC.hPen_CreateSolidPen(1, RGB(0, 0, 0))
        Dim hBrushDefault As IntPtr = modDC.hBrush_CreateSolidBrush(RGB(0, 0, 0))

        ' tmpHPT is an off-screen DC for image orders. BIMG and CBIMG create it, IMD rows are
        ' drawn into it, and end-of-image copies it onto the target and destroys it. The Finally
        ' block also passes it to hDC_Destroy.
        Dim tmpHPT As IntPtr = IntPtr.Zero
        ' recNum is incremented once for each graphics data record that is processed.
        Dim recNum As Integer = 0

        'GoCA chain State
        Dim GCs As AFP2DC_GOCAstate
        ' GCs carries the drawing state from order to order and from record to record. This covers
        ' the window, current position, colors, line and pattern attributes, the area and image
        ' flags, arc parameters and character settings. The pattern starts as symbol 0, and its
        ' hatch style is taken from the same lookup that SPT uses.
        GCs.patSymbol = 0
        GCs.patHatch = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(GCs.patSymbol)

        ' OBP sets gocaObj_x and gocaObj_y, and the &HD3A9C7 record rescales them. Every
        ' Coordinate_Translate call then uses them as the pixel offset of the object on the
        ' target.
        Dim gocaObj_contentX As Integer, gocaObj_contentY As Integer, gocaObj_contentXrot As Integer, gocaObj_contentYrot As Integer
        Dim gocaObj_x As Integer, gocaObj_y As Integer, gocaObj_Xrot As Integer, gocaObj_Yrot As Integer
        Dim objType As Integer, objLength As Integer
        Dim explicitXid As Byte

        ' OBD fills these values with the drawing size in its own units and resolution. The code
        ' then converts that size to target pixels and overwrites the DPI with the target DPI. The
        ' gcOrig values keep the source numbers for the end-of-image scaling.
        Dim gcDraw_width As Integer, gcDraw_height As Integer
        Dim gcDraw_DPIx As Integer, gcDraw_DPIy As Integer
        Dim gcOrig_DPIx As Integer, gcOrig_DPIy As Integer
        Dim gcOrig_width As Integer, gcOrig_height As Integer
        Dim gocaOrderCode As Integer, gocaOrderLen As Integer
        Dim gocaOrderExp As String = ""

        ' These are the window bounds and resolution decoded from GDD. They are copied into GCs,
        ' and every order maps its window coordinates from that range onto 0..gcDraw_width and
        ' 0..gcDraw_height.
        Dim GDDwinLeft As Integer, GDDwinTop As Integer, GDDwinRight As Integer, GDDwinBottom As Integer
        Dim GDDwinDPIx As Integer, GDDwinDPIy As Integer

        Dim valX As Integer, valY As Integer, valW As Integer, valH As Integer
        Dim valX2 As Integer, valY2 As Integer
        Dim dblVal As Double
        Dim parcValAngST As Double, parcValAngSW As Double
        Dim parcValXrot As Double, parcValYrot As Double
        ' These running sums let RLINE and CRLINE turn relative offsets into absolute window
        ' points.
        Dim relPrevX As Integer, relPrevY As Integer
        Dim relCurrX As Integer, relCurrY As Integer

        ' These point arrays are shared by all drawing orders. The order parsers refill them, BOX
        ' and CBOX resize them to four entries, and IMD resizes the X array to two entries to hold
        ' its palette. A count returned by a parser must be checked against their length before
        ' indexing.
        Dim gdiPointsCount As Integer, gdiPointArrayX(0) As Integer, gdiPointArrayY(0) As Integer
        ' These are the GDI line type, end and join values. They are recomputed from GCs.lineType,
        ' lineEnd and lineJoin each time the pen is rebuilt, so the pen always reflects the latest
        ' SLT, SLE and SLJ.
        Dim gdiLineType As Integer = 0
        Dim gdiLineEnd As Integer = 0
        Dim gdiLineJoin As Integer = 0
        ' IMD fills imgBytes with one row of raster data.
        Dim imgBytes(0) As Byte

        ' These flags are filled by BSG and BAR. Only gocaFlag1 from BAR is read afterward, as the
        ' area border switch.
        Dim gocaFlag1 As Boolean, gocaFlag2 As Boolean, gocaFlag3 As Boolean
        Dim areaBrushColor As Integer
        Dim dataStartPos As Integer
        Dim blkPos As Integer, blkNumBytes As Integer

        Dim pathPointsInitial As Integer = 50000000

        ' shColors holds white at index 0. CBIMG copies the current brush color into index 1.
        Dim shColors(1) As Integer
        shColors(0) = RGB(255, 255, 255)
        shColors(1) = 0

        Dim gocaTextVal As String = ""
        ' bmBackColor is the background of the temporary image DC and the color key passed to the
        ' end-of-image copy. BIMG and CBIMG move it away from the current brush color, because IMD
        ' paints foreground pixels in that brush color and the two must not match.
        Dim bmBackColor As Integer = RGB(255, 255, 255)

        Dim pgdSegmentDataMatrix(0) As Byte

        ' All drawing below goes through this GDI handle to drawonImage. The handle must be given
        ' back with ReleaseHdc before the Graphics object is disposed, which the Finally block
        ' does in that order.
        Dim graphicsHDC As Graphics = System.Drawing.Graphics.FromImage(drawonImage)
        Dim dcHDC As IntPtr = graphicsHDC.GetHdc
        Dim ret As Boolean
        ' i is the loop index shared by every order that walks a point array.
        Dim i As Integer = 0
        ' varData is reallocated to objLength bytes for each record that is read, so each record's
        ' bytes replace the previous ones.
        Dim varData() As Byte  ' Array to hold data

        ' The Try has no Catch, so a parsing or drawing exception passes to the caller. The
        ' Finally block still frees the GDI objects and releases the HDC in that case.
        Try
        ' Records are read until the end record appears or the offset passes afpFileSize. An
        ' offset equal to afpFileSize still causes one more read.
        Do While True
            If afpFileOffset > afpFileSize Then
                Exit Do    ' exceeded file size
            End If
            ' These hold the brush and pen that were selected before end-of-area swapped in the
            ' defaults, so they can be put back afterward.
            Dim hOldBrush As IntPtr, hOldPen As IntPtr
            ' 
            ' read record (length, id, & contents)
            Call modAFP.AFPfile_ReadField("", afpFileOffset, objType, objLength, afpFileNumber, False)
            ' Dispatch is on the structured field id returned by ReadField. A record whose id
            ' matches no case is skipped, because the bottom of the loop adds objLength to the
            ' offset.
            Select Case objType
                ' The end record leaves the loop before the offset and retObjNumBytes are
                ' advanced. Its length is added to the offset after the loop.
                Case &HD3A9BB
                    ' object that ends it
                    Exit Do

                ' OBP gives the object area origin and rotation and the content origin and
                ' rotation. Only gocaObj_x and gocaObj_y are used later.
                Case &HD3AC6B ' OBP
                    ReDim varData(objLength - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, varData)
                    ' decode the OBP
                    Call modAFP.AFP_GetOBPinfo_Bytes(varData, gocaObj_x, gocaObj_y, gocaObj_Xrot, gocaObj_Yrot, gocaObj_contentX, gocaObj_contentY, gocaObj_contentXrot, gocaObj_contentYrot, 0)

                ' OBD gives the drawing size and resolution. Example: a width of 2880 at 1440 DPI
                ' with dcDPIx 300 becomes CInt(2880*300/1440) = 600 pixels. The division needs a
                ' nonzero DPI from the record.
                Case &HD3A66B ' OBD
                    ReDim varData(objLength - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, varData)
                    Call modAFP.AFP_GetOBDinfo_Bytes(varData, objLength, gcDraw_width, gcDraw_height, gcDraw_DPIx, gcDraw_DPIy, 0, -1)
                    ' The source resolution and size are saved before the next lines overwrite
                    ' them, because end-of-image scales image sizes by the original DPI.
                    gcOrig_DPIx = gcDraw_DPIx
                    gcOrig_DPIy = gcDraw_DPIy
                    gcOrig_width = gcDraw_width
                    gcOrig_height = gcDraw_height
                    gcDraw_width = CInt(gcDraw_width * dcDPIx / gcDraw_DPIx)
                    gcDraw_height = CInt(gcDraw_height * dcDPIy / gcDraw_DPIy)
                    ' From here on, gcDraw_DPI equals the target DPI. Later factors such as dcDPIx
                    ' / gcDraw_DPIx therefore come to 1.
                    gcDraw_DPIx = dcDPIx
                    gcDraw_DPIy = dcDPIy

                ' MGO is read to take its bytes and decode explicitXid.
                Case &HD3ABBB ' MGO
                    ReDim varData(objLength - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, varData)
                    Call modAFP.AFP_GetMGOinfo_Bytes(varData, objLength, explicitXid)

                ' GDD sets the window in GOCA units. It must come before any drawing order,
                ' because otherwise every Coordinate_Translate maps from an all-zero window.
                Case &HD3A6BB ' GDD
                    ReDim varData(objLength - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, varData)
                    Call modAFP.AFP_GetGDDinfo_Bytes(varData, objLength, GDDwinDPIx, GDDwinDPIy, GDDwinLeft, GDDwinRight, GDDwinBottom, GDDwinTop)
                    GCs.winLeft = GDDwinLeft
                    GCs.winRight = GDDwinRight
                    GCs.winTop = GDDwinTop
                    GCs.winBottom = GDDwinBottom
                    GCs.winDPIx = GDDwinDPIx
                    GCs.winDPIy = GDDwinDPIy

                ' This rescales the object origin from page resolution to target resolution.
                ' Example: 720 at pgdDPIx 1440 with dcDPIx 300 gives 150. It applies to whatever
                ' OBP last set, and each occurrence of this record scales the values again.
                Case &HD3A9C7
                    gocaObj_x = CInt(gocaObj_x * dcDPIx / pgdDPIx)
                    gocaObj_y = CInt(gocaObj_y * dcDPIy / pgdDPIy)

                ' A graphics data record is read whole into varData. The GOCA orders inside it are
                ' then walked one by one from offset 0.
                Case &HD3EEBB ' graphics data
                    ReDim varData(objLength - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, varData)
                    ' If no target DC is available, a 32-bit white DC of the drawing size is
                    ' created here instead.
                    If dcHDC = IntPtr.Zero Then dcHDC = modDC.hDC_Create(gcDraw_width, gcDraw_height, 32, RGB(255, 255, 255), True)
                    If varData(3) = &HD3 Then dataStartPos = 9 Else dataStartPos = 8
                    blkPos = dataStartPos
                    Call modAFP.AFP_GetBlockOfFields_Bytes("", afpFileOffset, varData, objLength, 0, blkNumBytes, afpFileNumber)
                    ' Order parsing starts at the first byte of varData, and this value overrides
                    ' dataStartPos.
                    blkPos = 0
                    Do
                        ' A record with objLength 0 parses no orders.
                        If Not (blkPos < objLength) Then
                            Exit Do
                        End If
                        ' This reads the code and length of the order at blkPos. Each case's
                        ' parser reads from the same blkPos, and the position then advances by
                        ' gocaOrderLen at the bottom of the loop.
                        Call modAFP.AFPfield_ReadGOCAorder_Bytes(varData, blkPos, gocaOrderCode, gocaOrderLen)
                        ret = modAFP.GOCA_GetOrderExplanation(gocaOrderCode, "", gocaOrderExp)
                        Select Case gocaOrderCode
                            Case &H70 ' BSG
                                ' BSG is decoded, but no drawing state changes.
                                Call modAFP.GOCA_GetBSGinfo_Bytes(varData, blkPos, gocaOrderLen, gocaTextVal, gocaFlag1, gocaFlag2, gocaFlag3)

                            ' BAR opens an area and begins a GDI path. While currAreaActive is
                            ' set, BOX, FLT, LINE and similar orders add to the path instead of
                            ' drawing directly. End-of-area (&H60) then strokes and fills the
                            ' path.
                            Case &H68 ' BAR
                                Call modAFP.GOCA_GetBARinfo_Bytes(varData, blkPos, gocaOrderLen, gocaFlag1, gocaFlag2)
                                GCs.currAreaActive = True
                                GCs.currAreaDrawBorder = gocaFlag1
                                areaBrushColor = GCs.currBrushColor
                                Call modDC.hDC_Path_Begin(dcHDC)

                            ' BIMG gives the image origin and size in window units and moves the
                            ' current position to the origin. Row placement restarts at 0, and a
                            ' 24-bit scratch DC of the image size is filled with bmBackColor.
                            Case &HD1 ' BIMG
                                Call modAFP.GOCA_GetBIMGinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, valW, valH)
                                GCs.winCurrPosX = valX
                                GCs.winCurrPosY = valY
                                GCs.imgOriginX = valX
                                GCs.imgOriginY = valY
                                GCs.imgWidth = valW
                                GCs.imgHeight = valH
                                GCs.imgCurrPosY = 0
                                GCs.currImageActive = True
                                ' This keeps the background key unequal to the foreground color.
                                ' Example: a white brush, 16777215, lowers the key to 16777214.
                                If GCs.currBrushColor = bmBackColor Then bmBackColor = bmBackColor - 1
                                tmpHPT = modDC.hDC_Create(GCs.imgWidth, GCs.imgHeight, 24, bmBackColor, True)

                            ' CBIMG starts an image at the current position, so only the size
                            ' comes from the order. If the brush color equals the key, the key
                            ' becomes RGB(127,127,127) instead.
                            Case &H91 ' CBIMG
                                Call modAFP.GOCA_GetCBIMGinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY)
                                GCs.imgOriginX = GCs.winCurrPosX
                                GCs.imgOriginY = GCs.winCurrPosY
                                GCs.imgWidth = valX
                                GCs.imgHeight = valY
                                GCs.imgCurrPosY = 0
                                GCs.currImageActive = True
                                shColors(1) = GCs.currBrushColor
                                If GCs.currBrushColor = bmBackColor Then bmBackColor = RGB(127, 127, 127)
                                tmpHPT = modDC.hDC_Create(GCs.imgWidth, GCs.imgHeight, 24, bmBackColor, True)

                            ' BOX gives one corner in valX,valY and the opposite corner in
                            ' valW,valH. The four points run (x,h), (w,h), (w,y), (x,y), so a path
                            ' started at (x,y) closes back on itself.
                            Case &HC0 ' BOX
                                Call modAFP.GOCA_GetBOXinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, valW, valH, valX2, valY2)
                                gdiPointsCount = 4
                                ReDim gdiPointArrayX(gdiPointsCount - 1)
                                ReDim gdiPointArrayY(gdiPointsCount - 1)
                                gdiPointArrayX(0) = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(0) = modDC.Coordinate_Translate(valH, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(1) = modDC.Coordinate_Translate(valW, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(1) = modDC.Coordinate_Translate(valH, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(2) = modDC.Coordinate_Translate(valW, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(2) = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(3) = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(3) = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The start corner is converted separately because the area branch
                                ' needs it for MoveTo.
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The current position becomes the opposite corner, kept in window
                                ' units as every order stores it.
                                GCs.winCurrPosX = valW
                                GCs.winCurrPosY = valH
                                ' The last two values go to PolyLineTo after scaling and halving.
                                ' Since gcDraw_DPIx already equals dcDPIx, the scale is 1, so for
                                ' example 40 becomes 20.
                                valX2 = CInt(valX2 * dcDPIx / gcDraw_DPIx) \ 2
                                valY2 = CInt(valY2 * dcDPIy / gcDraw_DPIy) \ 2
                                ' Inside an area, the box becomes part of the path. Outside, the
                                ' default pen is selected only for this call and the previous
                                ' object is restored.
                                If GCs.currAreaActive Then
                                    Call modDC.hDC_Path_MoveTo(dcHDC, valX, valY)
                                    Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, gdiPointsCount, valX2, valY2)
                                Else
                                    Dim hOldObj As IntPtr = modDC.hDC_SelectObject(dcHDC, hPenDefault)
                                    Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, gdiPointsCount, valX2, valY2)
                                    Call modDC.hDC_SelectObject(dcHDC, hOldObj)
                                End If

                            ' CBOX works like BOX, but its first corner is the current position
                            ' instead of a value from the order.
                            Case &H80 ' CBOX
                                Call modAFP.GOCA_GetCBOXinfo_Bytes(varData, blkPos, gocaOrderLen, valW, valH, valX2, valY2)
                                valX = GCs.winCurrPosX
                                valY = GCs.winCurrPosY
                                gdiPointsCount = 4
                                ReDim gdiPointArrayX(gdiPointsCount - 1)
                                ReDim gdiPointArrayY(gdiPointsCount - 1)
                                gdiPointArrayX(0) = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(0) = modDC.Coordinate_Translate(valH, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(1) = modDC.Coordinate_Translate(valW, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(1) = modDC.Coordinate_Translate(valH, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(2) = modDC.Coordinate_Translate(valW, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(2) = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                gdiPointArrayX(3) = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                gdiPointArrayY(3) = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                GCs.winCurrPosX = valW
                                GCs.winCurrPosY = valH
                                valX2 = CInt(valX2 * dcDPIx / gcDraw_DPIx) \ 2
                                valY2 = CInt(valY2 * dcDPIy / gcDraw_DPIy) \ 2
                                ' No MoveTo is issued here, so inside an area the box continues
                                ' from the path's current point.
                                If GCs.currAreaActive Then
                                    Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, gdiPointsCount, valX2, valY2)
                                Else
                                    Dim hOldObj As IntPtr = modDC.hDC_SelectObject(dcHDC, hPenDefault)
                                    Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, gdiPointsCount, valX2, valY2)
                                    Call modDC.hDC_SelectObject(dcHDC, hOldObj)
                                End If

                            ' CHST, CCHST and COMT are decoded for their text, but nothing is
                            ' drawn.
                            Case &HC3 ' CHST
                                Call modAFP.GOCA_GetCHSTinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, gocaTextVal)

                            Case &H83 ' CCHST
                                Call modAFP.GOCA_GetCCHSTinfo_Bytes(varData, blkPos, gocaOrderLen, gocaTextVal)

                            Case &H1 ' COMT
                                Call modAFP.GOCA_GetCOMTinfo_Bytes(varData, blkPos, gocaOrderLen, gocaTextVal)

                            ' End of area closes the path. When both fill and border are set, one
                            ' StrokeAndFill draws both. Otherwise fill and stroke are applied
                            ' separately, each with its own default object swapped in and then
                            ' restored.
                            Case &H60 ' end of area
                                Call modDC.hDC_Path_End(dcHDC)
                                If GCs.currAreaFillInside AndAlso GCs.currAreaDrawBorder Then
                                    hOldBrush = modDC.hDC_SelectObject(dcHDC, hBrushDefault)
                                    hOldPen = modDC.hDC_SelectObject(dcHDC, hPenDefault)
                                    Call modDC.hDC_Path_StrokeAndFill(dcHDC)
                                    Call modDC.hDC_SelectObject(dcHDC, hOldBrush)
                                    Call modDC.hDC_SelectObject(dcHDC, hOldPen)
                                Else
                                    If GCs.currAreaFillInside Then
                                        hOldBrush = modDC.hDC_SelectObject(dcHDC, hBrushDefault)
                                        Call modDC.hDC_Path_Fill(dcHDC)
                                        Call modDC.hDC_SelectObject(dcHDC, hOldBrush)
                                    End If
                                    If GCs.currAreaDrawBorder Then
                                        hOldPen = modDC.hDC_SelectObject(dcHDC, hPenDefault)
                                        Call modDC.hDC_Path_Stroke(dcHDC)
                                        Call modDC.hDC_SelectObject(dcHDC, hOldPen)
                                    End If
                                End If
                                ' The area flags are cleared, but currAreaFillInside stays as SPT
                                ' last set it. The brush is then rebuilt from currBrushColor,
                                ' which picks up any SCOL color given inside the area.
                                GCs.currAreaActive = False
                                GCs.currAreaDrawBorder = False
                                Call modDC.hBrush_Destroy(hBrushDefault)
                                hBrushDefault = modDC.hBrush_CreateSolidBrush(GCs.currBrushColor)

                            ' End of image places the scratch bitmap at the current position,
                            ' converted to target pixels.
                            Case &H93 ' end of image
                                GCs.currImageActive = False
                                valX = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The image size is scaled with the saved source DPI, because
                                ' gcDraw_DPI was overwritten. Example: 100 units at 1440 DPI with
                                ' dcDPIx 300 gives CInt(20.83) = 21 pixels.
                                valW = CInt(GCs.imgWidth * dcDPIx / gcOrig_DPIx)
                                valH = CInt(GCs.imgHeight * dcDPIy / gcOrig_DPIy)
                                ' The copy uses SRCAND with bmBackColor as the background key,
                                ' then the scratch DC is destroyed.
                                Call modDC.hDC_CopySection_InTiles(tmpHPT, dcHDC, 0, 0, GCs.imgWidth - 1, GCs.imgHeight - 1, valX, valY, valW, valH, True, True, SRCAND, bmBackColor)
                                Call modDC.hDC_Destroy(tmpHPT)

                            ' Orders &H71 and &H3E leave the state unchanged and are stepped over
                            ' by their length.
                            Case &H71

                            Case &H3E

                            ' FLT gives a start point and a list of points drawn as Bezier curves.
                            Case &HC5 ' FLT
                                Call modAFP.GOCA_GetFLTinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, gdiPointArrayX, gdiPointArrayY, valW)
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The point count must be at least 1 and fit in both arrays before
                                ' the last point is read.
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    ' The last point is kept in window units before the array is
                                    ' converted, because it becomes the new current position.
                                    valH = gdiPointArrayX(valW - 1)
                                    valX2 = gdiPointArrayY(valW - 1)
                                    For i = 0 To valW - 1
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                    Next
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                    ' Inside an area, the curve goes into the path from the start
                                    ' point. Outside, DrawPolyBezier uses the default pen and
                                    ' brush. Its fill argument is False in this branch, because
                                    ' currAreaActive is false here.
                                    If GCs.currAreaActive Then
                                        Call modDC.hDC_Path_MoveTo(dcHDC, valX, valY)
                                        Call modDC.hDC_Path_PolyBezierTo(dcHDC, gdiPointArrayX, gdiPointArrayY, valW)
                                    Else
                                        Call modDC.hDC_DrawPolyBezier(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, GCs.currAreaFillInside And GCs.currAreaActive)
                                    End If
                                Else
                                    ' With no usable points, the current position moves to the
                                    ' start point only.
                                    valH = valX
                                    valX2 = valY
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                End If

                            ' CFLT draws like FLT, but starts from the current position. With no
                            ' usable points, the current position stays where it was.
                            Case &H85 ' CFLT
                                Call modAFP.GOCA_GetCFLTinfo_Bytes(varData, blkPos, gocaOrderLen, gdiPointArrayX, gdiPointArrayY, valW)
                                valX = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    valH = gdiPointArrayX(valW - 1)
                                    valX2 = gdiPointArrayY(valW - 1)
                                    For i = 0 To valW - 1
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                    Next
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                    If GCs.currAreaActive Then
                                        Call modDC.hDC_Path_MoveTo(dcHDC, valX, valY)
                                        Call modDC.hDC_Path_PolyBezierTo(dcHDC, gdiPointArrayX, gdiPointArrayY, valW)
                                    Else
                                        Call modDC.hDC_DrawPolyBezier(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, GCs.currAreaFillInside And GCs.currAreaActive)
                                    End If
                                End If

                            ' FARC draws a full circle around the given center. The radius is
                            ' arcEndMajorX * (integer part + fraction/256), scaled from window to
                            ' drawing DPI. Example: arcEndMajorX 10, valW 1 and valH 128 give 15,
                            ' and 15*300/1440 gives about 3.1 pixels.
                            Case &HC7 ' FARC
                                Call modAFP.GOCA_GetFARCinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, valW, valH)
                                valX2 = valX
                                valY2 = valY
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                Dim farcRadius As Double = GCs.arcEndMajorX * (valW + valH / 256.0) * gcDraw_DPIx / GCs.winDPIx
                                Call modDC.hDC_DrawEllipseEX(dcHDC, CInt(valX - farcRadius), CInt(valY - farcRadius), CInt(valX + farcRadius), CInt(valY + farcRadius), hPenDefault, hBrushDefault)
                                ' The current position becomes the circle center, in window units.
                                GCs.winCurrPosX = valX2
                                GCs.winCurrPosY = valY2

                            ' CFARC draws the same circle around the current position, which stays
                            ' unchanged.
                            Case &H87 ' CFARC
                                Call modAFP.GOCA_GetCFARCinfo_Bytes(varData, blkPos, gocaOrderLen, valW, valH)
                                valX = GCs.winCurrPosX
                                valY = GCs.winCurrPosY
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                Dim cfarcRadius As Double = GCs.arcEndMajorX * (valW + valH / 256.0) * gcDraw_DPIx / GCs.winDPIx
                                Call modDC.hDC_DrawEllipseEX(dcHDC, CInt(valX - cfarcRadius), CInt(valY - cfarcRadius), CInt(valX + cfarcRadius), CInt(valY + cfarcRadius), hPenDefault, hBrushDefault)

                            ' IMD delivers one row of image data for the scratch DC opened by BIMG
                            ' or CBIMG.
                            Case &H92 ' IMD
                                Call modAFP.GOCA_GetIMDinfo_Bytes(varData, blkPos, gocaOrderLen, imgBytes, valX)
                                ' A zero image size falls back to the drawing size.
                                If GCs.imgWidth = 0 Then GCs.imgWidth = gcDraw_width
                                If GCs.imgHeight = 0 Then GCs.imgHeight = gcDraw_height
                                valX = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(GCs.winCurrPosY + GCs.imgCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The X array is reused as a two-entry palette: white for 0 bits
                                ' and the brush color for 1 bits.
                                ReDim gdiPointArrayX(1)
                                gdiPointArrayX(0) = RGB(255, 255, 255)
                                gdiPointArrayX(1) = GCs.currBrushColor
                                ' The row is written at Math.Abs(imgCurrPosY), so row numbers
                                ' count up from 0 whichever way the window's Y axis runs.
                                Call modDC.hDC_DrawImageBytes_Raster(tmpHPT, imgBytes, imgBytes.Length, GCs.imgWidth, GCs.imgHeight, 1, 0, 0 + Math.Abs(GCs.imgCurrPosY), 0, gdiPointArrayX, 0, ColorTranslator.ToOle(Color.White), True, True)
                                ' The row step follows the window's Y direction. Example:
                                ' winBottom below winTop gives a sign of -1, and with dcDPIy and
                                ' GDDwinDPIy both 300 the step is -1, so the Abs rows are 0, 1, 2
                                ' and so on.
                                GCs.imgCurrPosY = GCs.imgCurrPosY + CInt(1 * Math.Sign(GCs.winBottom - GCs.winTop) * dcDPIy / GDDwinDPIy)

                            ' LINE draws a polyline from the start point through the listed
                            ' points.
                            Case &HC1 ' LINE
                                Call modAFP.GOCA_GetLINEinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, gdiPointArrayX, gdiPointArrayY, valW)
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    valH = gdiPointArrayX(valW - 1)
                                    valX2 = gdiPointArrayY(valW - 1)
                                    For i = 0 To valW - 1
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                    Next
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                    ' Inside an area, the line is added to the path after a
                                    ' MoveTo. Outside, DrawPolygon uses the default pen and brush
                                    ' with the border flag, and its fill argument is False here.
                                    If GCs.currAreaActive Then
                                        Call modDC.hDC_Path_MoveTo(dcHDC, valX, valY)
                                        Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, valW, 0, 0)
                                    Else
                                        Call modDC.hDC_DrawPolygon(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, GCs.currAreaFillInside And GCs.currAreaActive, 0, 0)
                                    End If
                                Else
                                    ' With no usable points, only the current position moves, to
                                    ' the start point.
                                    valH = valX
                                    valX2 = valY
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                End If

                            ' CLINE draws like LINE, starting from the current position.
                            Case &H81 ' CLINE
                                Call modAFP.GOCA_GetCLINEinfo_Bytes(varData, blkPos, gocaOrderLen, gdiPointArrayX, gdiPointArrayY, valW)
                                valX = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    valH = gdiPointArrayX(valW - 1)
                                    valX2 = gdiPointArrayY(valW - 1)
                                    For i = 0 To valW - 1
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                    Next
                                    GCs.winCurrPosX = valH
                                    GCs.winCurrPosY = valX2
                                    ' No MoveTo is issued here, so inside an area the line
                                    ' continues from the path's current point. That point is the
                                    ' previous order's end, or a point set by SCP.
                                    If GCs.currAreaActive Then
                                        Call modDC.hDC_Path_PolyLineTo(dcHDC, gdiPointArrayX, gdiPointArrayY, valW, 0, 0)
                                    Else
                                        Call modDC.hDC_DrawPolygon(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, False, 0, 0)
                                    End If
                                End If

                            ' MRK and CMRK are decoded for their points, but no markers are drawn.
                            Case &HC2 ' MRK
                                Call modAFP.GOCA_GetMRKinfo_Bytes(varData, blkPos, gocaOrderLen, gdiPointArrayX, gdiPointArrayY, valX)

                            Case &H82 ' CMRK
                                Call modAFP.GOCA_GetCMRKinfo_Bytes(varData, blkPos, gocaOrderLen, gdiPointArrayX, gdiPointArrayY, valX)

                            ' Order code 0 is stepped over by its length.
                            Case 0

                            ' PARC first draws a path line from the current point to the order's
                            ' first point, and maps that point back into the window range as the
                            ' new current position.
                            Case &HE3 ' PARC
                                Call modAFP.GOCA_GetPARCinfo_Bytes(varData, blkPos, gocaOrderLen, valW, valH, valX, valY, dblVal, parcValAngST, parcValAngSW)
                                valX2 = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY2 = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                valX = modDC.Coordinate_Translate(valW, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valH, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                Call modDC.hDC_Path_LineTo(dcHDC, valX, valY)
                                GCs.winCurrPosX = modDC.Coordinate_Translate(valX, 0, gcDraw_width, GCs.winLeft, GCs.winRight, 0)
                                GCs.winCurrPosY = modDC.Coordinate_Translate(valY, 0, gcDraw_height, GCs.winTop, GCs.winBottom, 0)
                                ' The order is decoded again. The arc end is found by rotating the
                                ' current position around the center valX,valY by minus the sweep
                                ' angle.
                                Call modAFP.GOCA_GetPARCinfo_Bytes(varData, blkPos, gocaOrderLen, valW, valH, valX, valY, dblVal, parcValAngST, parcValAngSW)
                                valX2 = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY2 = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                Call modDC.Rotation_RotatePointAroundPoint(GCs.winCurrPosX, GCs.winCurrPosY, CSng(-parcValAngSW), parcValXrot, parcValYrot, valX, valY, False)
                                valX2 = modDC.Coordinate_Translate(CInt(parcValXrot), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY2 = modDC.Coordinate_Translate(CInt(parcValYrot), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                ' The arc radius is arcEndMajorX scaled from window to drawing
                                ' DPI. AngleArcTo then draws from the start angle through the
                                ' sweep.
                                valW = CInt(GCs.arcEndMajorX * gcDraw_DPIx / GCs.winDPIx)
                                Call modDC.hDC_Path_AngleArcTo(dcHDC, valX, valY, valW, CSng(parcValAngST), CSng(parcValAngSW))
                                ' The current position becomes the rotated end point, in window
                                ' units.
                                valX = CInt(parcValXrot)
                                valY = CInt(parcValYrot)
                                GCs.winCurrPosX = valX
                                GCs.winCurrPosY = valY

                            ' CPARC works like PARC, but without the leading line: the arc is
                            ' centered at the order's point and starts from the current position.
                            Case &HA3 ' CPARC
                                Call modAFP.GOCA_GetCPARCinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, dblVal, parcValAngST, parcValAngSW)
                                valX2 = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY2 = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                Call modDC.Rotation_RotatePointAroundPoint(GCs.winCurrPosX, GCs.winCurrPosY, CSng(-parcValAngSW), parcValXrot, parcValYrot, valX, valY, False)
                                valX2 = modDC.Coordinate_Translate(CInt(parcValXrot), GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY2 = modDC.Coordinate_Translate(CInt(parcValYrot), GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                valW = CInt(GCs.arcEndMajorX * gcDraw_DPIx / GCs.winDPIx)
                                Call modDC.hDC_Path_AngleArcTo(dcHDC, valX, valY, valW, CSng(parcValAngST), CSng(parcValAngSW))
                                valX = CInt(parcValXrot)
                                valY = CInt(parcValYrot)
                                GCs.winCurrPosX = valX
                                GCs.winCurrPosY = valY

                            ' Orders &HE5 and &HA5 are stepped over by their length.
                            Case &HE5

                            Case &HA5

                            ' RLINE holds a start point followed by offsets, each one relative to
                            ' the previous point. Example: start (100,200) with offsets (10,0) and
                            ' (0,-5) gives points (110,200) and (110,195), and the current
                            ' position ends at (110,195).
                            Case &HE1 ' RLINE
                                Call modAFP.GOCA_GetRLINEinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, gdiPointArrayX, gdiPointArrayY, valW)
                                relPrevX = valX
                                relPrevY = valY
                                valX = modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                valY = modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    For i = 0 To valW - 1
                                        relCurrX = gdiPointArrayX(i)
                                        relCurrY = gdiPointArrayY(i)
                                        ' The running sum is converted, but the raw offset is
                                        ' saved first so the sum stays in window units.
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i) + relPrevX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i) + relPrevY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                        relPrevX += relCurrX
                                        relPrevY += relCurrY
                                    Next
                                    GCs.winCurrPosX = relPrevX
                                    GCs.winCurrPosY = relPrevY
                                    ' RLINE always draws through DrawPolygon, even inside an area.
                                    ' Its fill argument is currAreaFillInside.
                                    Call modDC.hDC_DrawPolygon(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, GCs.currAreaFillInside, 0, 0)
                                Else
                                    ' With no usable points, relPrevX and relPrevY still hold the
                                    ' start point, so the position moves there.
                                    GCs.winCurrPosX = relPrevX
                                    GCs.winCurrPosY = relPrevY
                                End If

                            ' CRLINE works like RLINE, but the first offset is taken from the
                            ' current position. With no usable points, nothing changes.
                            Case &HA1 ' CRLINE
                                Call modAFP.GOCA_GetCRLINEinfo_Bytes(varData, blkPos, gocaOrderLen, gdiPointArrayX, gdiPointArrayY, valW)
                                valX = GCs.winCurrPosX
                                valY = GCs.winCurrPosY
                                If valW > 0 AndAlso valW <= gdiPointArrayX.Length AndAlso valW <= gdiPointArrayY.Length Then
                                    relPrevX = valX
                                    relPrevY = valY
                                    valX = modDC.Coordinate_Translate(GCs.winCurrPosX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                    valY = modDC.Coordinate_Translate(GCs.winCurrPosY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                    For i = 0 To valW - 1
                                        relCurrX = gdiPointArrayX(i)
                                        relCurrY = gdiPointArrayY(i)
                                        gdiPointArrayX(i) = modDC.Coordinate_Translate(gdiPointArrayX(i) + relPrevX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x)
                                        gdiPointArrayY(i) = modDC.Coordinate_Translate(gdiPointArrayY(i) + relPrevY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y)
                                        relPrevX += relCurrX
                                        relPrevY += relCurrY
                                    Next
                                    GCs.winCurrPosX = relPrevX
                                    GCs.winCurrPosY = relPrevY
                                    Call modDC.hDC_DrawPolygon(dcHDC, valX, valY, gdiPointArrayX, gdiPointArrayY, valW, hPenDefault, hBrushDefault, GCs.currAreaDrawBorder, GCs.currAreaFillInside, 0, 0)
                                End If

                            ' Order &H4 is stepped over by its length.
                            Case &H4

                            ' SAP stores the arc parameters as decoded: the first value goes to
                            ' arcEndMajorX, the fourth to arcEndMajorY, the third to arcEndMinorX
                            ' and the second to arcEndMinorY. Only arcEndMajorX is used for radii
                            ' here.
                            Case &H22 ' SAP
                                Call modAFP.GOCA_GetSAPinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, valW, valH)
                                GCs.arcEndMajorX = valX
                                GCs.arcEndMajorY = valH
                                GCs.arcEndMinorX = valW
                                GCs.arcEndMinorY = valY

                            ' One background mix value is applied to characters, images, markers
                            ' and patterns alike.
                            Case &HD ' BMX
                                Call modAFP.GOCA_GetBMXinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.MixTypeCharBG = valX
                                GCs.MixTypeImageBG = valX
                                GCs.MixTypeMarkerBG = valX
                                GCs.MixTypePatternBG = valX

                            ' The character settings from SCA, SCC, SCD, SCR, SCS and SCH are
                            ' stored in GCs but do not affect drawing in this method.
                            Case &H34 ' SCA
                                Call modAFP.GOCA_GetSCAinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY)
                                GCs.charAngleX = valX
                                GCs.charAngleY = valY

                            Case &H33 ' SCC
                                Call modAFP.GOCA_GetSCCinfo_Bytes(varData, blkPos, gocaOrderLen, dblVal, parcValAngST)
                                GCs.charCellWidth = dblVal
                                GCs.charCellHeight = parcValAngST

                            Case &H3A ' SCD
                                Call modAFP.GOCA_GetSCDinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.charDirection = valX

                            Case &H39 ' SCR
                                Call modAFP.GOCA_GetSCRinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.charPrecision = valX

                            Case &H38 ' SCS
                                Call modAFP.GOCA_GetSCSinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.charCharacterSet = valX

                            Case &H35 ' SCH
                                Call modAFP.GOCA_GetSCHinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY)
                                GCs.charShearDivisor = valX
                                GCs.charShearDividend = valY

                            ' SCOL replaces both the brush and the pen color, even inside an area.
                            ' The pen width is lineWidth scaled to target DPI. Example: a
                            ' lineWidth of 14.4 with winDPIx 1440 and dcDPIx 300 gives 3 pixels.
                            Case &HA ' SCOL
                                Call modAFP.GOCA_GetSCOLinfo_Bytes(varData, blkPos, gocaOrderLen, valX, gocaTextVal)
                                Call modDC.hBrush_Destroy(hBrushDefault)
                                GCs.currBrushColor = modAFP.GOCA_ColorCode2ColorRGB(valX, 0, 0, 0)
                                hBrushDefault = modDC.hBrush_CreateSolidBrush(GCs.currBrushColor)
                                Call modDC.hPen_Destroy(hPenDefault)
                                GCs.currPenColor = modAFP.GOCA_ColorCode2ColorRGB(valX, 0, 0, 0)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' SCP moves the current position and also moves the DC's path and pen
                            ' point. That is why CBOX, CLINE and similar orders can continue from
                            ' it inside an area.
                            Case &H21 ' SCP
                                Call modAFP.GOCA_GetSCPinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY)
                                GCs.winCurrPosX = valX
                                GCs.winCurrPosY = valY
                                Call modDC.hDC_Path_MoveTo(dcHDC, modDC.Coordinate_Translate(valX, GCs.winLeft, GCs.winRight, 0, gcDraw_width, gocaObj_x), modDC.Coordinate_Translate(valY, GCs.winTop, GCs.winBottom, 0, gcDraw_height, gocaObj_y))

                            ' SECOL changes the brush only outside an area, so an open area keeps
                            ' its fill color. The pen always takes the new color.
                            Case &H26 ' SECOL
                                Call modAFP.GOCA_GetSECOLinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                If Not GCs.currAreaActive Then
                                    Call modDC.hBrush_Destroy(hBrushDefault)
                                    GCs.currBrushColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(valX, 0, 0, 0)
                                    hBrushDefault = modDC.hBrush_CreateSolidBrush(GCs.currBrushColor)
                                End If
                                Call modDC.hPen_Destroy(hPenDefault)
                                GCs.currPenColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(valX, 0, 0, 0)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' SLE and SLJ store the new attribute before the GDI values are
                            ' recomputed, so the rebuilt pen uses it.
                            Case &H1A ' SLE
                                Call modAFP.GOCA_GetSLEinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.lineEnd = valX
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                Call modDC.hPen_Destroy(hPenDefault)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            Case &H1B ' SLJ
                                Call modAFP.GOCA_GetSLJinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.lineJoin = valX
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                Call modDC.hPen_Destroy(hPenDefault)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' SFLW turns a zero width into 1, then converts it as width * winDPIx
                            ' * 0.01. This pen is built at twice the SLW scale: 1 at 1440 DPI
                            ' gives 14.4, then 14.4*300/1440*2 = 6 pixels. Later pen rebuilds by
                            ' other orders use the same lineWidth without the factor 2.
                            Case &H11 ' SFLW
                                Call modAFP.GOCA_GetSFLWinfo_Bytes(varData, blkPos, gocaOrderLen, dblVal)
                                If dblVal = 0 Then dblVal = 1
                                GCs.lineWidth = dblVal
                                GCs.lineWidth = GCs.lineWidth * GCs.winDPIx * 0.01
                                Call modDC.hPen_Destroy(hPenDefault)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx * 2), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' SLT stores the line type and rebuilds the pen with the current
                            ' color, width, end and join.
                            Case &H18 ' SLT
                                Call modAFP.GOCA_GetSLTinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.lineType = valX
                                Call modDC.hPen_Destroy(hPenDefault)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' SLW turns a zero width into 1. Example: 1 with winDPIx 1440 gives a
                            ' lineWidth of 14.4, and at dcDPIx 300 the pen is 3 pixels.
                            Case &H19 ' SLW
                                Call modAFP.GOCA_GetSLWinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                If valX = 0 Then valX = 1
                                GCs.lineWidth = valX
                                GCs.lineWidth = GCs.lineWidth * GCs.winDPIx * 0.01
                                Call modDC.hPen_Destroy(hPenDefault)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)

                            ' The marker settings from SMC and SMP are stored, while SMS and SMT
                            ' are only decoded. None of them affect drawing here.
                            Case &H37 ' SMC
                                Call modAFP.GOCA_GetSMCinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY)
                                GCs.markCellWidth = valX
                                GCs.markCellHeight = valY

                            Case &H3B ' SMP
                                Call modAFP.GOCA_GetSMPinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.markPrecision = valX

                            Case &H3C ' SMS
                                Call modAFP.GOCA_GetSMSinfo_Bytes(varData, blkPos, gocaOrderLen, valX)

                            Case &H29 ' SMT
                                Call modAFP.GOCA_GetSMTinfo_Bytes(varData, blkPos, gocaOrderLen, valX)

                            ' One foreground mix value is applied to characters, images, markers
                            ' and patterns alike.
                            Case &HC ' SMX
                                Call modAFP.GOCA_GetSMXinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                GCs.MixTypeCharFG = valX
                                GCs.MixTypeImageFG = valX
                                GCs.MixTypeMarkerFG = valX
                                GCs.MixTypePatternFG = valX

                            ' Order &H43 is stepped over by its length.
                            Case &H43

                            ' SPS is decoded only.
                            Case &H8 ' SPS
                                Call modAFP.GOCA_GetSPSinfo_Bytes(varData, blkPos, gocaOrderLen, valX)

                            ' SPT stores the pattern symbol and its hatch style, and rebuilds the
                            ' brush as a solid brush in the current color. Symbols 15 and 64
                            ' switch area filling off; every other value, including 16, switches
                            ' it on.
                            Case &H28 ' SPT
                                Call modAFP.GOCA_GetSPTinfo_Bytes(varData, blkPos, gocaOrderLen, valX)
                                valY = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(valX)
                                GCs.patSymbol = valX
                                GCs.patHatch = valY
                                Call modDC.hBrush_Destroy(hBrushDefault)
                                hBrushDefault = modDC.hBrush_CreateSolidBrush(GCs.currBrushColor)
                                Select Case valX
                                    Case 15, 64
                                        GCs.currAreaFillInside = False
                                    Case 16
                                        GCs.currAreaFillInside = True
                                    Case Else
                                        GCs.currAreaFillInside = True
                                End Select

                            ' SPCOL builds the color from three components. As with SECOL, the
                            ' brush changes only outside an area, while the pen always changes.
                            Case &HB2 ' SPCOL
                                Call modAFP.GOCA_GetSPCOLinfo_Bytes(varData, blkPos, gocaOrderLen, valX, valY, valW)
                                If Not GCs.currAreaActive Then
                                    Call modDC.hBrush_Destroy(hBrushDefault)
                                    GCs.currBrushColor = RGB(valX, valY, valW)
                                    hBrushDefault = modDC.hBrush_CreateSolidBrush(GCs.currBrushColor)
                                End If
                                Call modDC.hPen_Destroy(hPenDefault)
                                GCs.currPenColor = RGB(valX, valY, valW)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(GCs.lineType)
                                gdiLineEnd = modAFP.AFP_GetGOCALineEndAsGDILineEnd(GCs.lineEnd)
                                gdiLineJoin = modAFP.AFP_GetGOCALineJoinAsGDILineJoin(GCs.lineJoin)
                                hPenDefault = modDC.hPen_CreateEx(CInt(GCs.lineWidth * dcDPIx / GCs.winDPIx), GCs.currPenColor, gdiLineType, gdiLineEnd, gdiLineJoin, True)
                        End Select
                        ' This steps to the next order. The loop runs until blkPos reaches
                        ' objLength.
                        blkPos += gocaOrderLen
                    Loop While blkPos < objLength
                    ' After the orders are walked, objLength is replaced by the block size, so the
                    ' advance below uses blkNumBytes for this record.
                    objLength = blkNumBytes
                    recNum += 1
            End Select
            ' Every record except the end record moves the caller's offset forward and adds to the
            ' reported byte count.
            afpFileOffset += objLength
            retObjNumBytes += objLength
        Loop

        Finally
        '** cleanup and continue
        Call modDC.hDC_Destroy(tmpHPT)
        ' The brush and pen freed here are whichever handles were current last, because every
        ' replacement destroyed the handle before it.
        Call modDC.hBrush_Destroy(hBrushDefault)
        Call modDC.hPen_Destroy(hPenDefault)

        ' The HDC is released before the Graphics object is disposed, so the drawing reaches
        ' drawonImage.
        Call graphicsHDC.ReleaseHdc(dcHDC)
        graphicsHDC.Dispose()
        End Try

        '* all records read and displayed
        afpFileOffset += objLength
        ' After the end record, its length is added to the offset so the caller resumes past it.
        ' The method returns True whenever it finishes without an exception.
        Return True

    End Function

End Class
