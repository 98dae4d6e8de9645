Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable


    ''' <summary>Draw OBJCONT into device context.</summary>
    ''' <param name="afpFileNumber"></param>
    ''' <param name="afpFileSize"></param>
    ''' <param name="retImgDC">Returns a Device Context containing the the graphics object.</param>
    ''' <param name="retImgDCwidth">Returns width of the Graphics Object (=rectangle width).</param>
    ''' <param name="retImgDCheight">Returns height of the Graphics Object (=rectangle height).</param>
    ''' <param name="retImgDCdpiX">Returns horizontal resolution of the GooeyBackground.</param>
    ''' <param name="retImgDCdpiY">Returns vertical resolution of the GooeyBackground.</param>
    ''' <param name="retImgXpos">Returns horizontal position of the GooeyBackground on the logical page.</param>
    ''' <param name="retImgYpos">Returns vertical position of the GooeyBackground on the logical page.</param>
    ''' <param name="retAreaXrot">Returns rotation of the object area.</param>
    ''' <param name="afpFileOffset">Points to subsequent stuff after method has completed. </param>
    ''' <param name="retObjNumBytes">Returns number of bytes of this object.</param>
    ''' <param name="transColor">Returns the code of the color that shall be set transparent in the bitmap.</param>
    Public Function AFP2DC_DrawBGR_2(afpFileNumber As Long,
                                  ByRef afpFileOffset As Long,
                                  afpFileSize As Long,
                                  ByRef retImgDC As IntPtr,
                                  ByRef retImgDCwidth As Integer,
                                  ByRef retImgDCheight As Integer,
                                  ByRef retImgDCdpiX As Integer,
                                  ByRef retImgDCdpiY As Integer,
                                  ByRef retImgXpos As Integer,
                                  ByRef retImgYpos As Integer,
                                  ByRef retAreaXrot As Integer,
                                  ByRef retObjNumBytes As Integer,
                                  ByRef transColor As Integer) As Boolean


        ' Every output starts from a known value, so a caller that reaches End Graphics or the end
        ' of the file without any Graphics Object Data field gets a zero-length pixel DC
        ' (IntPtr.Zero) and only the bytes of the fields that were skipped.
        retObjNumBytes = 0
        retImgDC = IntPtr.Zero
        ' The returned transparent color is also the background used when the output DC is created
        ' below, so every pixel not drawn on carries this value. RGB(254, 254, 254) packs to 254 +
        ' 254*256 + 254*65536 = 16711422.
        transColor = RGB(254, 254, 254)

        Dim objStartOff As Long = afpFileOffset
        ' One state object is created per call and shared by every order of every Graphics Object
        ' Data field in this object, so current position, colors, line settings and arc parameters
        ' carry over from one data field to the next.
        Dim CurrState As New clsConvert_AFP2DC.AFP2DC_GOCAstate
        ' The starting pen is one pixel wide and black, and the brush is solid black. Each color,
        ' line type or line width order destroys the handle it replaces before creating a new one,
        ' so only one pen and one brush are live at a time; both are freed after the loop.
        Dim hPen As IntPtr = modDC.hPen_CreateSolidPen(1, RGB(0, 0, 0))
        Dim hBrush As IntPtr = modDC.hBrush_CreateSolidBrush(RGB(0, 0, 0))
        ' Holds the off-screen bitmap of an image block from Begin Image or Begin Clipping Image
        ' up to End Image, where it is copied onto the output DC and destroyed.
        Dim currImgDC As IntPtr = IntPtr.Zero


        Dim structID As Integer = 0
        Dim structLen As Integer = 0


        Dim i As Integer = 0

        Dim orderExpl As String = ""
        Dim orderInd As Integer = 0
        Dim orderLen As Integer = 0
        Dim ok As Boolean = False
        Dim fillType As Integer
        Dim kk As Integer
        Dim ll As Integer

        Dim asif() As Byte

        Dim lnPos As Integer
        Dim u As Integer
        Dim v As Integer

        Dim kkol As Integer

        ' lijn
        Dim x0 As Integer, x2 As Integer
        Dim y0 As Integer, y2 As Integer
        Dim w0 As Integer
        Dim h0 As Integer

        ' polyline
        Dim nPoints As Integer

        ' polygon
        Dim xPoints(0) As Integer
        Dim yPoints(0) As Integer

        ' text
        Dim cString As String = ""

        Dim dWidth As Double, dHeight As Double
        Dim dRadiusX As Double
        Dim dAngle As Double
        Dim dXcorn As Double, dYcorn As Double


        ' Passed unchanged to Image_ScaleSizeAndResolution together with the area size when the
        ' output DC is first set up.
        Dim ndimMax As Integer = 50000000


        ' Receives the raw bytes of one Image Data order; they are copied into a string before
        ' being drawn as one raster row.
        Dim BytesForImageLine(0) As Byte

        Dim hOldBrush As IntPtr, hOldPen As IntPtr


        ' Keeps the GDI line style that the pen is built with, while CurrState.lineType keeps the
        ' GOCA code it was converted from. The line width orders reuse this local instead of
        ' converting again.
        Dim lineType As Integer = 0

        ' Position and rotation from Object Area Position; they are only copied to the output
        ' parameters at the end.
        Dim OBPxcoor As Integer
        Dim OBPycoor As Integer
        Dim OBProtate As Integer
        Dim OBPyRot As Integer


        Dim MGOcolor As Byte

        Dim boxDrawBorder As Boolean
        Dim boxFillInside As Boolean
        Dim boxFillOutline As Boolean


        ' First filled from Object Area Descriptor, then overwritten with the scaled pixel size of
        ' the output DC. Every Coordinate_Translate call uses 0..winHorDivs and 0..winVerDivs as
        ' the pixel target range.
        Dim winHorDivs As Integer, winVerDivs As Integer
        Dim areaDpiX As Integer, areaDpiY As Integer

        ' Window bounds and resolution from Graphics Data Descriptor; they are copied into
        ' CurrState and give the source range for every coordinate translation.
        Dim gddDpiX As Integer, gddDpiY As Integer
        Dim gddLeft As Integer, gddRight As Integer
        Dim gddBottom As Integer, gddTop As Integer

        Dim leftOffset As Integer
        Dim topOffset As Integer
        Dim contentXrot As Integer
        Dim contentYrot As Integer

        ' The pattern starts at symbol 0 with its hatch style derived from it, until a Set Pattern
        ' Symbol order replaces both.
        CurrState.patSymbol = 0
        CurrState.patHatch = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(CurrState.patSymbol)

        If True Then

            ' search for object data
            Do
                ' test for end of file
                If (afpFileOffset > afpFileSize) Then
                    Exit Do
                End If

                ' read next structured field
                modAFP.AFPfile_ReadField("", afpFileOffset, structID, structLen, afpFileNumber, False)

                Select Case structID

                    Case &HD3A9BB ' End Graphics
                        ' exit if end of object data is reached
                        GoTo AFPDF_OBJCONT_region_end

                    Case &HD3AC6B ' Object Area Position
                        ' Each descriptor case reads the whole field (structLen bytes) into asif
                        ' and hands it to its parser. A field with structLen 0 would make the
                        ' upper bound -1, giving an empty array.
                        ReDim asif(structLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, asif)
                        ' Gives the object position and rotation to return, plus leftOffset and
                        ' topOffset, which are later fed into the size scaling.
                        modAFP.AFP_GetOBPinfo_Bytes(asif, OBPxcoor, OBPycoor, OBProtate, OBPyRot, _
                                                    leftOffset, topOffset, contentXrot, contentYrot, 0)
                    Case &HD3A66B ' Object Area Descriptor
                        ReDim asif(structLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, asif)
                        ' Gives the area size in divisions (winHorDivs, winVerDivs) and its
                        ' resolution (areaDpiX, areaDpiY). These must be read before the first
                        ' Graphics Object Data field, because the output DC is sized from them
                        ' there.
                        modAFP.AFP_GetOBDinfo_Bytes(asif, structLen, winHorDivs, winVerDivs, areaDpiX, areaDpiY, 0, -1)


                    Case &HD3ABBB ' Map Graphics Object
                        ReDim asif(structLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, asif)
                        ' Reads MGOcolor from the Map Graphics Object field; the shown drawing
                        ' code never takes its colors from it.
                        modAFP.AFP_GetMGOinfo_Bytes(asif, structLen, MGOcolor)

                    Case &HD3A6BB ' Graphics Data Descriptor
                        ReDim asif(structLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, asif)
                        ' The descriptor's window bounds and resolution are stored in CurrState.
                        ' winLeft..winRight and winTop..winBottom are the input ranges for every
                        ' coordinate conversion below, and winDPIx scales line widths and arc
                        ' radii.
                        modAFP.AFP_GetGDDinfo_Bytes(asif, structLen, gddDpiX, gddDpiY, gddLeft, gddRight, gddBottom, gddTop)
                        CurrState.winLeft = gddLeft
                        CurrState.winRight = gddRight
                        CurrState.winTop = gddTop
                        CurrState.winBottom = gddBottom
                        CurrState.winDPIx = gddDpiX
                        CurrState.winDPIy = gddDpiY

                    Case &HD3EEBB ' Graphics Object Data (GOCA)

                        ReDim asif(structLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, asif)

                        ' The output DC is created lazily on the first data field, once the area
                        ' and descriptor fields have been read. Later data fields in the same
                        ' object draw into the same DC, so a drawing may be split across several
                        ' fields.
                        If (retImgDC = IntPtr.Zero) Then
                            ' match window to actual page size in pixels
                            modDC.Image_ScaleSizeAndResolution(winHorDivs + 5, winVerDivs + 5, areaDpiX, areaDpiY, ndimMax, winHorDivs, winVerDivs, areaDpiX, areaDpiY, leftOffset, topOffset, leftOffset, topOffset)
                            ' open GOCA-window
                            retImgDC = modDC.hDC_Create(winHorDivs, winVerDivs, 32, transColor, True)
                        End If
                        ' process GOCA structured fields
                        If structLen > 3 AndAlso asif(3) = 211 Then
                            lnPos = 9
                        Else
                            lnPos = 8
                        End If
                        ' Walks the drawing orders of this field. Each pass reads one order's code
                        ' and length at lnPos, handles it, and then moves lnPos forward by
                        ' orderLen. Orders with no case here are skipped the same way.
                        Do While (lnPos < structLen)
                            modAFP.AFPfield_ReadGOCAorder_Bytes(asif, lnPos, orderInd, orderLen)
                            ok = modAFP.GOCA_GetOrderExplanation(orderInd, "", orderExpl)
                            Select Case orderInd
                                Case &H70
                                    ' Parses the order into cString and the box flags only;
                                    ' nothing is drawn and CurrState is not changed.
                                    modAFP.GOCA_GetBSGinfo_Bytes(asif, lnPos, orderLen, cString, boxDrawBorder, boxFillInside, boxFillOutline)
                                Case &H68 ' Begin Area 45
                                    ' Starts collecting an area outline. Until End Area, Box,
                                    ' Character Box and Line orders add to the open path instead
                                    ' of drawing directly, and Set Extended Color and Set Process
                                    ' Color keep the brush unchanged.
                                    modAFP.GOCA_GetBARinfo_Bytes(asif, lnPos, orderLen, boxDrawBorder, boxFillInside)
                                    CurrState.currAreaActive = True
                                    CurrState.currAreaDrawBorder = boxDrawBorder
                                    fillType = CurrState.currBrushColor
                                    modDC.hDC_Path_Begin(retImgDC)

                                Case &HD1 ' Begin Image 47
                                    ' Sets the image origin and the current position to (x0, y0),
                                    ' stores the image size, and resets the row counter. Later
                                    ' Image Data orders fill currImgDC row by row.
                                    modAFP.GOCA_GetBIMGinfo_Bytes(asif, lnPos, orderLen, x0, y0, x2, y2)
                                    CurrState.winCurrPosX = x0
                                    CurrState.winCurrPosY = y0
                                    CurrState.imgOriginX = x0
                                    CurrState.imgOriginY = y0
                                    CurrState.imgWidth = x2
                                    CurrState.imgHeight = y2
                                    CurrState.imgCurrPosY = 0
                                    CurrState.currImageActive = True
                                    ' 24-bit white bitmap sized to the image. End Image combines
                                    ' it with the output DC using a bitwise AND, so white source
                                    ' pixels leave the output unchanged.
                                    currImgDC = modDC.hDC_Create(CurrState.imgWidth, CurrState.imgHeight, 24, RGB(255, 255, 255), True)

                                Case &H91 ' Begin Clipping Image
                                    ' Unlike Begin Image, the origin comes from the current
                                    ' position and the order only gives the size, here in x0 and
                                    ' y0.
                                    modAFP.GOCA_GetCBIMGinfo_Bytes(asif, lnPos, orderLen, x0, y0)
                                    CurrState.imgOriginX = CurrState.winCurrPosX
                                    CurrState.imgOriginY = CurrState.winCurrPosY
                                    CurrState.imgWidth = x0
                                    CurrState.imgHeight = y0
                                    CurrState.imgCurrPosY = 0
                                    CurrState.currImageActive = True
                                    currImgDC = modDC.hDC_Create(CurrState.imgWidth, CurrState.imgHeight, 24, RGB(255, 255, 255), True)

                                Case &HC0 ' Box 12
                                    ' Builds the rectangle from corners (x0,y0) and (x2,y2). The
                                    ' points go (x0,y2), (x2,y2), (x2,y0), (x0,y0), so the outline
                                    ' ends back at the start point. w0 and h0 are read but not
                                    ' used in the drawing.
                                    modAFP.GOCA_GetBOXinfo_Bytes(asif, lnPos, orderLen, x0, y0, x2, y2, w0, h0)
                                    nPoints = 4
                                    ReDim xPoints(nPoints - 1)
                                    ReDim yPoints(nPoints - 1)
                                    xPoints(0) = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(0) = Coordinate_Translate(y2, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(1) = Coordinate_Translate(x2, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(1) = Coordinate_Translate(y2, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(2) = Coordinate_Translate(x2, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(2) = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(3) = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(3) = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ' The start point is translated only after the corner list is
                                    ' built, because the list above still needs the raw window
                                    ' values of x0 and y0.
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ' The current position is stored in window units, not pixels.
                                    ' Every order that starts from it translates it again before
                                    ' drawing.
                                    CurrState.winCurrPosX = x2  'set current x-position
                                    CurrState.winCurrPosY = y2  'set current y-position

                                    ' Inside an area, the box is added to the open path starting
                                    ' at (x0,y0). Otherwise it is drawn at once with the current
                                    ' pen and brush, and the area border and fill flags decide
                                    ' outline and fill.
                                    If CurrState.currAreaActive = True Then
                                        hDC_Path_MoveTo(retImgDC, x0, y0)
                                        modDC.hDC_Path_PolyLineTo(retImgDC, xPoints, yPoints, nPoints, 0, 0)
                                    Else
                                        modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, nPoints, hPen, hBrush, CurrState.currAreaDrawBorder, CurrState.currAreaFillInside, 0, 0)
                                    End If


                                Case &H80 ' Character Box 13
                                    ' Same rectangle as Box, but the first corner is the current
                                    ' position and the order supplies only the opposite corner
                                    ' (x2,y2).
                                    modAFP.GOCA_GetCBOXinfo_Bytes(asif, lnPos, orderLen, x2, y2, w0, h0)
                                    x0 = CurrState.winCurrPosX
                                    y0 = CurrState.winCurrPosY
                                    nPoints = 4
                                    ReDim xPoints(nPoints - 1)
                                    ReDim yPoints(nPoints - 1)
                                    xPoints(0) = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(0) = Coordinate_Translate(y2, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(1) = Coordinate_Translate(x2, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(1) = Coordinate_Translate(y2, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(2) = Coordinate_Translate(x2, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(2) = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    xPoints(3) = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    yPoints(3) = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    CurrState.winCurrPosX = x2  'set current x-position
                                    CurrState.winCurrPosY = y2  'set current y-position

                                    If CurrState.currAreaActive = True Then
                                        ' No MoveTo is issued inside an area, so the path
                                        ' continues from its current point into the first corner.
                                        modDC.hDC_Path_PolyLineTo(retImgDC, xPoints, yPoints, nPoints, 0, 0)
                                    Else
                                        modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, nPoints, hPen, hBrush, CurrState.currAreaDrawBorder, CurrState.currAreaFillInside, 0, 0)
                                    End If

                                Case &HC3 ' Character String 14
                                    ' Text orders are only parsed to keep cString current; no text
                                    ' is drawn here, and the order length alone moves the loop on.
                                    modAFP.GOCA_GetCHSTinfo_Bytes(asif, lnPos, orderLen, x0, y0, cString)

                                Case &H83 ' Character String Coded Font 13
                                    modAFP.GOCA_GetCCHSTinfo_Bytes(asif, lnPos, orderLen, cString)

                                Case &H1 ' Comment 12
                                    modAFP.GOCA_GetCOMTinfo_Bytes(asif, lnPos, orderLen, cString)

                                Case &H60 ' End Area 9
                                    ' if end area, close open path
                                    modDC.hDC_Path_End(retImgDC)

                                    ' GDI paints a path with the brush and pen selected into the
                                    ' DC, so the current ones are selected first and the previous
                                    ' objects are restored afterwards. That leaves hBrush and hPen
                                    ' unselected, so they can be destroyed later.
                                    If CurrState.currAreaFillInside = True AndAlso CurrState.currAreaDrawBorder = True Then
                                        hOldBrush = modDC.hDC_SelectObject(retImgDC, hBrush)
                                        hOldPen = modDC.hDC_SelectObject(retImgDC, hPen)
                                        modDC.hDC_Path_StrokeAndFill(retImgDC)
                                        modDC.hDC_SelectObject(retImgDC, hOldBrush)
                                        modDC.hDC_SelectObject(retImgDC, hOldPen)
                                    Else
                                        ' When only one flag is set, only the matching operation
                                        ' runs. With neither flag set, the closed path is not
                                        ' painted.
                                        If CurrState.currAreaFillInside = True Then
                                            hOldBrush = modDC.hDC_SelectObject(retImgDC, hBrush)
                                            modDC.hDC_Path_Fill(retImgDC)
                                            modDC.hDC_SelectObject(retImgDC, hOldBrush)
                                        End If
                                        If CurrState.currAreaDrawBorder = True Then
                                            hOldPen = modDC.hDC_SelectObject(retImgDC, hPen)
                                            modDC.hDC_Path_Stroke(retImgDC)
                                            modDC.hDC_SelectObject(retImgDC, hOldPen)
                                        End If
                                    End If
                                    ' Clears the area mode so later shapes draw directly again.
                                    ' currAreaFillInside is left alone because it belongs to the
                                    ' pattern symbol, not the area.
                                    CurrState.currAreaActive = False
                                    CurrState.currAreaDrawBorder = False
                                    ' Rebuilds the brush from the stored brush color, so drawing
                                    ' after the area uses a fresh solid brush of that color.
                                    modDC.hBrush_Destroy(hBrush)
                                    hBrush = modDC.hBrush_CreateSolidBrush(CurrState.currBrushColor)

                                Case &H93 ' End Image
                                    CurrState.currImageActive = False
                                    ' The target point is the translated current position, which
                                    ' Begin Image or Begin Clipping Image set to the image origin.
                                    x0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    x2 = CurrState.imgWidth
                                    y2 = CurrState.imgHeight
                                    ' Copies the whole image bitmap, pixels 0..width-1 by
                                    ' 0..height-1, to the output at its full size using SRCAND.
                                    ' AND keeps the output where the image is white and darkens it
                                    ' where the image has dark bits.
                                    modDC.hDC_CopySection_InTiles(currImgDC, retImgDC,
                                                                  0, 0,
                                                                  (CurrState.imgWidth - 1), (CurrState.imgHeight - 1),
                                                                  x0, y0,
                                                                  x2, y2,
                                                                  True, True,
                                                                  SRCAND, -1)
                                    ' The temporary image DC is released as soon as it has been
                                    ' copied.
                                    modDC.hDC_Destroy(currImgDC)

                                ' These codes and the following empty cases have no body; the
                                ' order is skipped by its length.
                                Case &H71 ' Fill Ellipse 33
                                Case &H3E
                                Case &HC5 ' Fillet 24
                                    ' Fillet: a curve through the points after the start point
                                    ' (x0,y0). The point count x2 is limited to the shorter of the
                                    ' two arrays, so a count larger than the parsed data cannot
                                    ' index past them.
                                    modAFP.GOCA_GetFLTinfo_Bytes(asif, lnPos, orderLen, x0, y0, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    If x2 > 0 Then
                                        ' The last point is saved in window units before the
                                        ' arrays are translated in place, because it becomes the
                                        ' new current position.
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        For kk = 0 To x2 - 1
                                            xPoints(kk) = Coordinate_Translate(xPoints(kk), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(yPoints(kk), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                        Next

                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position

                                        ' Drawn as a Bezier from the start point. Fill is
                                        ' requested only when an area is active and its fill flag
                                        ' is set; otherwise just the outline is drawn, with the
                                        ' area border flag.
                                        modDC.hDC_DrawPolyBezier(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, (CurrState.currAreaFillInside And CurrState.currAreaActive))
                                    Else
                                        ' With no points, nothing is drawn and the current
                                        ' position is still updated from x0 and y0.
                                        y2 = x0
                                        w0 = y0
                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position
                                    End If

                                Case &H85 ' Continuation Fillet 12
                                    ' position drawing pen at current position
                                    modAFP.GOCA_GetCFLTinfo_Bytes(asif, lnPos, orderLen, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    x0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    If x2 > 0 Then
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        For kk = 0 To x2 - 1
                                            xPoints(kk) = Coordinate_Translate(xPoints(kk), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(yPoints(kk), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                        Next

                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position

                                        modDC.hDC_DrawPolyBezier(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, (CurrState.currAreaFillInside And CurrState.currAreaActive))
                                    End If

                                Case &HC7 '  Full Arc Centered 13
                                    ' full ellipse centered at current position, radiusX = majorX
                                    modAFP.GOCA_GetFARCinfo_Bytes(asif, lnPos, orderLen, x0, y0, x2, y2)
                                    w0 = x0
                                    h0 = y0
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ' Converts to output pixels through the resolution ratio.
                                    ' Example: arcEndMajorX 1, x2 100, y2 128, areaDpiX 300,
                                    ' winDPIx 1440 gives 1 * 100.5 * 300 / 1440 = 20.94 pixels.
                                    dRadiusX = (CurrState.arcEndMajorX * (x2 + y2 / 256.0) * areaDpiX) / CurrState.winDPIx

                                    ' Uses dRadiusX for both axes, so the bounding box is a square
                                    ' around the center and the result is always a circle.
                                    modDC.hDC_DrawEllipseEX(retImgDC, CInt(x0 - dRadiusX), CInt(y0 - dRadiusX), CInt(x0 + dRadiusX), CInt(y0 + dRadiusX), hPen, hBrush)

                                    ' The center, in window units, becomes the current position.
                                    CurrState.winCurrPosX = w0  'set current x-position
                                    CurrState.winCurrPosY = h0  'set current y-position

                                Case &H87 ' Continuation Full Arc Centered 11
                                    'circle around current position
                                    modAFP.GOCA_GetCFARCinfo_Bytes(asif, lnPos, orderLen, x2, y2)
                                    x0 = CurrState.winCurrPosX
                                    y0 = CurrState.winCurrPosY
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    dRadiusX = (CurrState.arcEndMajorX * (x2 + y2 / 256.0) * areaDpiX) / CurrState.winDPIx

                                    modDC.hDC_DrawEllipseEX(retImgDC, CInt(x0 - dRadiusX), CInt(y0 - dRadiusX), CInt(x0 + dRadiusX), CInt(y0 + dRadiusX), hPen, hBrush)

                                Case &H92 ' Image Data
                                    ' One Image Data order holds one raster row of x0 bytes.
                                    modAFP.GOCA_GetIMDinfo_Bytes(asif, lnPos, orderLen, BytesForImageLine, x0)
                                    ' If no Begin Image size was given, the image is sized to the
                                    ' whole output area.
                                    If CurrState.imgWidth = 0 Then
                                        CurrState.imgWidth = winHorDivs
                                    End If
                                    If CurrState.imgHeight = 0 Then
                                        CurrState.imgHeight = winVerDivs
                                    End If

                                    If BytesForImageLine Is Nothing Then
                                        x0 = 0
                                    Else
                                        ' The byte count is clamped to 0..buffer length, so a
                                        ' declared length larger than the buffer cannot read past
                                        ' it.
                                        x0 = Math.Max(0, Math.Min(x0, BytesForImageLine.Length))
                                    End If
                                    ' The row bytes are copied one per character into a string,
                                    ' because the raster drawing call takes the row data as a
                                    ' string.
                                    cString = Space(x0)
                                    For kk = 0 To x0 - 1
                                        Mid(cString, kk + 1, 1) = Chr(BytesForImageLine(kk))
                                    Next

                                    x0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    ' The row's vertical target is the image origin offset by
                                    ' imgCurrPosY, translated to pixels like any other point.
                                    y0 = Coordinate_Translate(CurrState.winCurrPosY + CurrState.imgCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ReDim xPoints(1)
                                    ' Two-color table for the row: entry 0 is white, entry 1 is 0,
                                    ' which is black as an RGB value.
                                    xPoints(0) = RGB(255, 255, 255)
                                    xPoints(1) = 0

                                    ' Draws the row into the image bitmap, not the output DC. The
                                    ' row index is the absolute value of imgCurrPosY, because that
                                    ' counter may go negative.
                                    modDC.hDC_DrawImageDataS_Raster(currImgDC, cString, CurrState.imgWidth, CurrState.imgHeight, 1, 0, 0 + Math.Abs(CurrState.imgCurrPosY), 0, _
                                        xPoints, 0, ColorTranslator.ToOle(Color.White), False, False)
                                    ' The row counter steps with the sign of the window's vertical
                                    ' direction. Example: winTop 1000 and winBottom 0 gives
                                    ' Sign(-1000) = -1, so the counter runs 0, -1, -2 and the rows
                                    ' are drawn at 0, 1, 2.
                                    CurrState.imgCurrPosY = CurrState.imgCurrPosY + 1 * Math.Sign(CurrState.winBottom - CurrState.winTop)

                                Case &HC1 'Line 13  ' Draw Polyline
                                    ' Line: a polyline from the start point (x0,y0) through the
                                    ' given points, with the count limited to the array lengths as
                                    ' for fillets.
                                    modAFP.GOCA_GetLINEinfo_Bytes(asif, lnPos, orderLen, x0, y0, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    If x2 > 0 Then
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        For kk = 0 To x2 - 1
                                            xPoints(kk) = Coordinate_Translate(xPoints(kk), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(yPoints(kk), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                        Next

                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position
                                        ' Inside an area, the line is added to the open path,
                                        ' starting with a move to the start point. Otherwise it is
                                        ' drawn directly; its fill argument can only be true
                                        ' inside an area, so a direct line outside an area is
                                        ' never filled.
                                        If CurrState.currAreaActive = True Then
                                            hDC_Path_MoveTo(retImgDC, x0, y0)
                                            modDC.hDC_Path_PolyLineTo(retImgDC, xPoints, yPoints, x2, 0, 0)
                                        Else
                                            modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, (CurrState.currAreaFillInside And CurrState.currAreaActive), 0, 0)
                                        End If
                                    Else
                                        y2 = x0
                                        w0 = y0
                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position
                                    End If

                                Case &H81 ' Continuation Line 12
                                    ' position drawing pen at current position
                                    modAFP.GOCA_GetCLINEinfo_Bytes(asif, lnPos, orderLen, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    x0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    If x2 > 0 Then
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        For kk = 0 To x2 - 1
                                            xPoints(kk) = Coordinate_Translate(xPoints(kk), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(yPoints(kk), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                        Next

                                        CurrState.winCurrPosX = y2  'set current x-position
                                        CurrState.winCurrPosY = w0  'set current y-position

                                        If CurrState.currAreaActive = True Then
                                            ' No MoveTo is issued inside an area, so the segment
                                            ' joins the path at its current point.
                                            modDC.hDC_Path_PolyLineTo(retImgDC, xPoints, yPoints, x2, 0, 0)
                                        Else
                                            ' Outside an area the continuation is drawn with fill
                                            ' forced off, so only the pen is used.
                                            modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, False, 0, 0)
                                        End If
                                    End If

                                Case &HC2 ' Marker 11
                                    ' Marker orders are parsed only to move past their data; no
                                    ' markers are drawn.
                                    modAFP.GOCA_GetMRKinfo_Bytes(asif, lnPos, orderLen, xPoints, yPoints, x0)
                                Case &H82 ' Continuation Marker 13
                                    modAFP.GOCA_GetCMRKinfo_Bytes(asif, lnPos, orderLen, xPoints, yPoints, x0)
                                Case &H0 'noop
                                Case &HE3 ' Partial Arc 16
                                    ' Partial Arc, first step: reads the order, draws a straight
                                    ' path segment from the current point to (x2,y2), and makes
                                    ' that point the current position.
                                    modAFP.GOCA_GetPARCinfo_Bytes(asif, lnPos, orderLen, _
                                        x2, y2, x0, y0, dWidth, dHeight, dAngle)

                                    w0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    h0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    x0 = Coordinate_Translate(x2, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y2, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ' Draws the connecting line into the current path. Outside an
                                    ' area this goes to whatever path state the DC has.
                                    modDC.hDC_Path_LineTo(retImgDC, x0, y0)

                                    ' Translating with the ranges swapped turns the pixel point
                                    ' back into window units, so the current position keeps the
                                    ' same units as the other orders.
                                    CurrState.winCurrPosX = Coordinate_Translate(x0, 0, winHorDivs, CurrState.winLeft, CurrState.winRight, 0)
                                    CurrState.winCurrPosY = Coordinate_Translate(y0, 0, winVerDivs, CurrState.winTop, CurrState.winBottom, 0)


                                    ' The order is read a second time into the same variables; the
                                    ' arc is computed from this second reading.
                                    modAFP.GOCA_GetPARCinfo_Bytes(asif, lnPos, orderLen, _
                                         x2, y2, x0, y0, dWidth, dHeight, dAngle)

                                    w0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    h0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    ' Rotates the current position about the point (x0,y0) by the
                                    ' negated angle dAngle. The rotated point, in window units, is
                                    ' where the arc ends, and it becomes the new current position.
                                    Rotation_RotatePointAroundPoint(CurrState.winCurrPosX, CurrState.winCurrPosY, CSng(-dAngle), dXcorn, dYcorn, x0, y0, False)

                                    w0 = Coordinate_Translate(CInt(dXcorn), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    h0 = Coordinate_Translate(CInt(dYcorn), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    ' Arc radius in pixels from the major X value only. Example:
                                    ' arcEndMajorX 48, areaDpiX 300, winDPIx 1440 gives 48 * 300 /
                                    ' 1440 = 10.
                                    x2 = CInt((CurrState.arcEndMajorX * areaDpiX) / CurrState.winDPIx)

                                    ' Adds the arc around the translated point (x0,y0) to the
                                    ' path, passing dHeight and dAngle as the two angle arguments.
                                    modDC.hDC_Path_AngleArcTo(retImgDC, x0, y0, x2, CSng(dHeight), CSng(dAngle))

                                    x0 = CInt(dXcorn)
                                    y0 = CInt(dYcorn)
                                    CurrState.winCurrPosX = x0 'set current x-position
                                    CurrState.winCurrPosY = y0 'set current y-position

                                Case &HA3 ' Continuation Partial Arc 16
                                    ' Same as the second step of Partial Arc: the arc starts from
                                    ' the current position, with no straight segment before it.
                                    modAFP.GOCA_GetCPARCinfo_Bytes(asif, lnPos, orderLen, x0, y0, dWidth, dHeight, dAngle)
                                    w0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    h0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    Rotation_RotatePointAroundPoint(CurrState.winCurrPosX, CurrState.winCurrPosY, CSng(-dAngle), dXcorn, dYcorn, x0, y0, False)

                                    w0 = Coordinate_Translate(CInt(dXcorn), CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    h0 = Coordinate_Translate(CInt(dYcorn), CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                    x2 = CInt((CurrState.arcEndMajorX * areaDpiX) / CurrState.winDPIx)

                                    modDC.hDC_Path_AngleArcTo(retImgDC, x0, y0, x2, CSng(dHeight), CSng(dAngle))

                                    x0 = CInt(dXcorn)
                                    y0 = CInt(dYcorn)
                                    CurrState.winCurrPosX = x0 'set current x-position
                                    CurrState.winCurrPosY = y0 'set current y-position

                                Case &HE5 ' Pattern Data 16
                                Case &HA5 ' Pattern Set 12
                                Case &HE1 ' Relative Line 14

                                    ' Relative Line: each point is an offset from the previous
                                    ' one, starting at (x0,y0). Example: start (100,200) with
                                    ' offsets (10,0) and (0,20) gives points (110,200) and
                                    ' (110,220), and the current position ends at (110,220).
                                    modAFP.GOCA_GetRLINEinfo_Bytes(asif, lnPos, orderLen, x0, y0, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    u = x0
                                    v = y0
                                    x0 = Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                    y0 = Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                    If x2 > 0 Then
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        For kk = 0 To x2 - 1
                                            ' The raw offsets are saved first because the array
                                            ' entries are overwritten with pixel values in the
                                            ' same pass.
                                            ll = xPoints(kk)
                                            kkol = yPoints(kk)

                                            xPoints(kk) = Coordinate_Translate(xPoints(kk) + u, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(yPoints(kk) + v, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)

                                            u = u + ll
                                            v = v + kkol
                                        Next
                                        CurrState.winCurrPosX = u  'set current x-position
                                        CurrState.winCurrPosY = v  'set current y-position

                                        ' Always drawn directly, also inside an area, with the
                                        ' area border and fill flags.
                                        modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, CurrState.currAreaFillInside, 0, 0)
                                    End If
                                Case &HA1 ' Continuation Relative Line 12
                                    ' Continuation Relative Line: same offset chaining, starting
                                    ' from the current position in window units instead of a point
                                    ' from the order.
                                    modAFP.GOCA_GetCRLINEinfo_Bytes(asif, lnPos, orderLen, xPoints, yPoints, x2)
                                    x2 = Math.Min(x2, Math.Min(xPoints.Length, yPoints.Length))
                                    x0 = CurrState.winCurrPosX
                                    y0 = CurrState.winCurrPosY
                                    If x2 > 0 Then
                                        y2 = xPoints(x2 - 1)
                                        w0 = yPoints(x2 - 1)
                                        u = x0
                                        v = y0
                                        x0 = Coordinate_Translate(CurrState.winCurrPosX, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                        y0 = Coordinate_Translate(CurrState.winCurrPosY, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                        For kk = 0 To x2 - 1
                                            ll = xPoints(kk)
                                            kkol = yPoints(kk)
                                            xPoints(kk) = Coordinate_Translate(ll + u, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0)
                                            yPoints(kk) = Coordinate_Translate(kkol + v, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0)
                                            u = u + ll
                                            v = v + kkol
                                        Next

                                        CurrState.winCurrPosX = u  'set current x-position
                                        CurrState.winCurrPosY = v  'set current y-position

                                        modDC.hDC_DrawPolygon(retImgDC, x0, y0, xPoints, yPoints, x2, hPen, hBrush, CurrState.currAreaDrawBorder, CurrState.currAreaFillInside, 0, 0)
                                    End If

                                Case &H4 'noop
                                Case &H22 ' Set Arc Parameters 18
                                    ' The four parsed values are stored in a crossed order: the
                                    ' first goes to MajorX, the second to MinorY, the third to
                                    ' MinorX and the fourth to MajorY. Only arcEndMajorX is used
                                    ' by the arc orders here.
                                    modAFP.GOCA_GetSAPinfo_Bytes(asif, lnPos, orderLen, x0, y0, x2, y2)
                                    CurrState.arcEndMajorX = x0
                                    CurrState.arcEndMajorY = y2
                                    CurrState.arcEndMinorX = x2
                                    CurrState.arcEndMinorY = y0

                                Case &HD ' set mix codes
                                    ' One code read from the order is stored as the background mix
                                    ' for characters, images, markers and patterns alike.
                                    modAFP.GOCA_GetBMXinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.MixTypeCharBG = x0
                                    CurrState.MixTypeImageBG = x0
                                    CurrState.MixTypeMarkerBG = x0
                                    CurrState.MixTypePatternBG = x0
                                Case &H34 ' Set Character Angle
                                    ' The character settings below are only stored in CurrState;
                                    ' no shown order reads them back.
                                    modAFP.GOCA_GetSCAinfo_Bytes(asif, lnPos, orderLen, x0, y0)
                                    CurrState.charAngleX = x0
                                    CurrState.charAngleY = y0
                                Case &H33 ' Set Character Cell 12
                                    modAFP.GOCA_GetSCCinfo_Bytes(asif, lnPos, orderLen, dWidth, dHeight)
                                    CurrState.charCellWidth = dWidth
                                    CurrState.charCellHeight = dHeight
                                Case &H3A ' Set Character Direction 10
                                    modAFP.GOCA_GetSCDinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.charDirection = x0
                                Case &H39 ' Set Character Precision
                                    modAFP.GOCA_GetSCRinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.charPrecision = x0
                                Case &H38 ' Set Character Set
                                    modAFP.GOCA_GetSCSinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.charCharacterSet = x0
                                Case &H35 ' Set Character Shear
                                    modAFP.GOCA_GetSCHinfo_Bytes(asif, lnPos, orderLen, x0, y0)
                                    CurrState.charShearDivisor = x0
                                    CurrState.charShearDividend = y0
                                Case &HA ' Set Color 14
                                    modAFP.GOCA_GetSCOLinfo_Bytes(asif, lnPos, orderLen, x0, cString)
                                    ' Set Color: the code is converted once for the brush and
                                    ' again for the pen, and both handles are rebuilt. Unlike the
                                    ' extended and process color orders, this one also changes the
                                    ' brush inside an area.
                                    modDC.hBrush_Destroy(hBrush)
                                    CurrState.currBrushColor = modAFP.GOCA_ColorCode2ColorRGB(x0, 0, 0, 0)
                                    hBrush = modDC.hBrush_CreateSolidBrush(CurrState.currBrushColor)
                                    modDC.hPen_Destroy(hPen)
                                    lineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(CurrState.lineType)
                                    CurrState.currPenColor = modAFP.GOCA_ColorCode2ColorRGB(x0, 0, 0, 0)
                                    ' Pen width in pixels is lineWidth scaled by the resolution
                                    ' ratio. See Set Line Width for a worked value.
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx), CurrState.currPenColor, lineType)
                                Case &H21 ' Set Current Position 13
                                    ' Stores the new current position in window units and moves
                                    ' the path point to its pixel location, so a following path
                                    ' segment starts there.
                                    modAFP.GOCA_GetSCPinfo_Bytes(asif, lnPos, orderLen, x0, y0)
                                    CurrState.winCurrPosX = x0
                                    CurrState.winCurrPosY = y0
                                    modDC.hDC_Path_MoveTo(retImgDC, Coordinate_Translate(x0, CurrState.winLeft, CurrState.winRight, 0, winHorDivs, 0), Coordinate_Translate(y0, CurrState.winTop, CurrState.winBottom, 0, winVerDivs, 0))

                                Case &H26 ' Set Extended Color 16
                                    modAFP.GOCA_GetSECOLinfo_Bytes(asif, lnPos, orderLen, x0)
                                    ' Inside an area the brush is kept, so the area fills with the
                                    ' color that was active when it began. Only the pen takes the
                                    ' new color.
                                    If Not CurrState.currAreaActive Then
                                        modDC.hBrush_Destroy(hBrush)
                                        CurrState.currBrushColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(x0, 0, 0, 0)
                                        hBrush = modDC.hBrush_CreateSolidBrush(CurrState.currBrushColor)
                                    End If
                                    modDC.hPen_Destroy(hPen)
                                    lineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(CurrState.lineType)
                                    CurrState.currPenColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(x0, 0, 0, 0)
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx), CurrState.currPenColor, lineType)
                                Case &H1A ' Set Fractional Line Width
                                Case &H1B ' Set Fractional Marker Width 16
                                Case &H11 ' set fractional line width
                                    ' Fractional line width: 0 becomes 1, the value is scaled like
                                    ' Set Line Width, and the pen is created at twice that pixel
                                    ' width. It keeps the previous GDI line style.
                                    modAFP.GOCA_GetSFLWinfo_Bytes(asif, lnPos, orderLen, dRadiusX)
                                    If dRadiusX = 0 Then
                                        dRadiusX = 1
                                    End If
                                    CurrState.lineWidth = dRadiusX
                                    CurrState.lineWidth = CurrState.lineWidth * CurrState.winDPIx * 0.01

                                    modDC.hPen_Destroy(hPen)
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx * 2), CurrState.currPenColor, lineType)
                                Case &H18 ' set line type
                                    ' Stores the GOCA line type and rebuilds the pen with its GDI
                                    ' style, keeping width and color.
                                    modAFP.GOCA_GetSLTinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.lineType = x0
                                    modDC.hPen_Destroy(hPen)
                                    lineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(CurrState.lineType)
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx), CurrState.currPenColor, lineType)
                                Case &H19 ' set line width
                                    modAFP.GOCA_GetSLWinfo_Bytes(asif, lnPos, orderLen, x0)
                                    ' A width of 0 is raised to 1, so the pen never gets width 0.
                                    If x0 = 0 Then
                                        x0 = 1
                                    End If
                                    CurrState.lineWidth = x0
                                    ' lineWidth is kept in window units at 1/100 of winDPIx per
                                    ' step. Example: x0 5, winDPIx 1440 gives 72; with areaDpiX
                                    ' 300 the pen is 72 * 300 / 1440 = 15 pixels wide, which
                                    ' equals 5 * 300 * 0.01.
                                    CurrState.lineWidth = CurrState.lineWidth * CurrState.winDPIx * 0.01 ' 5 = 0.07, 50 = 0.7
                                    modDC.hPen_Destroy(hPen)
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx), CurrState.currPenColor, lineType)

                                Case &H37 ' Set Marker Cell 15
                                    ' Marker cell, precision, symbol and type are stored or parsed
                                    ' only; markers are never drawn here.
                                    modAFP.GOCA_GetSMCinfo_Bytes(asif, lnPos, orderLen, x0, y0)
                                    CurrState.markCellWidth = x0
                                    CurrState.markCellHeight = y0
                                Case &H3B ' Set Marker Precision
                                    modAFP.GOCA_GetSMPinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.markPrecision = x0
                                Case &H3C ' Set Marker Symbol
                                    modAFP.GOCA_GetSMSinfo_Bytes(asif, lnPos, orderLen, x0)
                                Case &H29 ' Set Marker Type
                                    modAFP.GOCA_GetSMTinfo_Bytes(asif, lnPos, orderLen, x0)
                                Case &HC ' set mix codes
                                    ' As with the background mix codes, one foreground mix code is
                                    ' copied to all four foreground fields.
                                    modAFP.GOCA_GetSMXinfo_Bytes(asif, lnPos, orderLen, x0)
                                    CurrState.MixTypeCharFG = x0
                                    CurrState.MixTypeImageFG = x0
                                    CurrState.MixTypeMarkerFG = x0
                                    CurrState.MixTypePatternFG = x0
                                Case &H43 ' Set Pattern Data 18
                                Case &H8 ' Set Pattern Set 10
                                    modAFP.GOCA_GetSPSinfo_Bytes(asif, lnPos, orderLen, x0)
                                ' The hatch style is stored, but the brush is rebuilt as solid.
                                ' The symbol only decides the fill flag: 15 and 64 turn fill off,
                                ' and 16 and every other value turn it on.
                                Case &H28 ' Set Pattern Symbol 12
                                    modAFP.GOCA_GetSPTinfo_Bytes(asif, lnPos, orderLen, x0)
                                    y0 = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(x0)
                                    CurrState.patSymbol = x0

                                    CurrState.patHatch = y0
                                    modDC.hBrush_Destroy(hBrush)
                                    hBrush = modDC.hBrush_CreateSolidBrush(CurrState.currBrushColor)
                                    Select Case x0
                                        Case 15, 64
                                            CurrState.currAreaFillInside = False
                                        Case 16
                                            CurrState.currAreaFillInside = True
                                        Case Else
                                            CurrState.currAreaFillInside = True
                                    End Select

                                Case &HB2 ' Set Process Color 16
                                    ' Process color: the three parsed values are used directly as
                                    ' red, green and blue. As with extended color, the brush is
                                    ' left unchanged inside an area.
                                    modAFP.GOCA_GetSPCOLinfo_Bytes(asif, lnPos, orderLen, x0, y0, x2)
                                    If Not CurrState.currAreaActive Then
                                        modDC.hBrush_Destroy(hBrush)
                                        CurrState.currBrushColor = RGB(x0, y0, x2)
                                        hBrush = modDC.hBrush_CreateSolidBrush(CurrState.currBrushColor)
                                    End If
                                    modDC.hPen_Destroy(hPen)
                                    lineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(CurrState.lineType)
                                    CurrState.currPenColor = RGB(x0, y0, x2)
                                    hPen = modDC.hPen_Create(CInt(CurrState.lineWidth * areaDpiX / CurrState.winDPIx), CurrState.currPenColor, lineType)
                            End Select
                            ' Moves to the next order. Every case reads from lnPos and leaves it
                            ' for this line to advance.
                            lnPos = lnPos + orderLen
                        Loop
                        ' Counts the Graphics Object Data fields handled in this call.
                        i = i + 1
                End Select

                ' skip to next structured field
                afpFileOffset = afpFileOffset + structLen
                retObjNumBytes = retObjNumBytes + structLen
            Loop

AFPDF_OBJCONT_region_end:

            ' Width and height are the scaled pixel sizes of the DC, and the resolutions are the
            ' scaled area resolutions, not the raw descriptor values.
            retImgDCwidth = winHorDivs  ' width of the Graphics Object (=rectangle width)
            retImgDCheight = winVerDivs ' height of the Graphics Object (=rectangle height)
            retImgDCdpiX = areaDpiX ' horizontal resolution of the GooeyBackground
            retImgDCdpiY = areaDpiY ' vertical resolution of the GooeyBackground
            retImgXpos = OBPxcoor
            retImgYpos = OBPycoor
            retAreaXrot = OBProtate

            ' clean up DCs and other temporary quantities
            modDC.hDC_Destroy(currImgDC)
            modDC.hBrush_Destroy(hBrush)
            modDC.hPen_Destroy(hPen)


            ' skip to next structured field
            afpFileOffset = afpFileOffset + structLen
            ' The function returns True on every path, so success cannot be judged from the return
            ' value; a retImgDC of IntPtr.Zero shows that nothing was drawn.
            Return True

        End If

    End Function

End Class
