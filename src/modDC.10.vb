' Wraps Win32 GDI path calls on a device context, merges four separated CMYK channel images into
' one colour result, and compares two images pixel by pixel. The path helpers follow GDI's bracket
' order. hDC_Path_Begin comes first. MoveTo, LineTo, arc and PolyLineTo calls then only record
' geometry. The sequence ends with End, with Flatten to read the points back, or with Stroke, Fill
' or StrokeAndFill to draw with the pen and brush currently selected into the DC. The CMYK
' routines read each channel DC as 24bpp bytes, destroy it, reduce it to one byte per pixel, and
' pass the four planes to a CMYK image writer, then build either a new DC or JPEG bytes. The
' comparison routines walk both pixel buffers row by row using the absolute stride, skip pixels
' inside ignore rectangles or within the XY and colour tolerances, and report a matched percentage
' plus an optional picture of the differences.
Imports System.Reflection
Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports DataMatrix
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing.Imaging

Partial Module modDC

#Region "HDC Draw functions - Paths"

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'HDC Draw functions - Paths  ++++ http://msdn.microsoft.com/en-us/library/windows/desktop/dd317746(v=vs.85).aspx
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    ''' <summary>
    ''' Selects hObject (pen, brush, font or bitmap) into hDC and returns the object it replaces, to
    ''' be selected back when done.
    ''' </summary>
    Public Function hDC_SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
        Return SelectObject(hDC, hObject)
    End Function

    ''' <summary>
    ''' Any path already open in the DC is discarded by BeginPath, so a second Begin before End
    ''' throws away the figures recorded so far; the GDI result is nonzero on success.
    ''' </summary>
    Public Function hDC_Path_Begin(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'BeginPath opens a path bracket: the moveTo/lineTo/arc calls that follow only record the path
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return BeginPath(hDC)
    End Function

    Public Function hDC_Path_MoveTo(ByVal hDC As IntPtr, ByVal posX As Integer, ByVal posY As Integer) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'moves the current position without drawing; in a path this starts a new figure
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim lpPoint() As Byte = {0}
        ' The buffer must be prepared by UDT_InitPOINTAPI before MoveToEx_NoUDT writes into it;
        ' the one-byte array declared above is only a placeholder for that call.
        Call UDT_InitPOINTAPI(lpPoint)
        Return MoveToEx_NoUDT(hDC, posX, posY, lpPoint)
    End Function

    ''' <summary>
    ''' Inside an open path bracket the segment is only recorded; outside a bracket GDI draws it at
    ''' once with the current pen.
    ''' </summary>
    Public Function hDC_Path_LineTo(ByVal hDC As IntPtr, ByVal posX As Integer, ByVal posY As Integer) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'a line from the current position to posX,posY, which becomes the current position
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return LineTo(hDC, posX, posY)
    End Function

    ''' <summary>
    ''' Angles in degrees, counterclockwise from the positive x axis. A line joins the current
    ''' position to the start of the arc, and the end of the arc becomes the current position.
    ''' </summary>
    Public Function hDC_Path_AngleArcTo(ByVal hDC As IntPtr, ByVal centerX As Integer, ByVal centerY As Integer, ByVal arcRadius As Integer, ByVal startAngle As Single, ByVal sweepAngle As Single) As Integer
        ' hDC_Path_PolyLineTo chains four of these, each sweeping 90 degrees, to round the corners
        ' of a box; a sweep of 0 only adds the connecting line to the arc start.
        Return AngleArc(hDC, centerX, centerY, arcRadius, startAngle, sweepAngle)
    End Function

    Public Sub hDC_Path_GetCurrentXY(ByVal hDC As IntPtr, ByRef retX As Integer, ByRef retY As Integer)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'gets the current position (where the next lineTo/arc starts)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim currPt As New Point
        ' System.Drawing.Point holds two 32-bit integers, the same layout as the Win32 POINT, so
        ' GetCurrentPositionEx can write straight into currPt.
        GetCurrentPositionEx(hDC, currPt)
        retX = currPt.X
        retY = currPt.Y
    End Sub

    ''' <summary>
    ''' Closes the path bracket, turns its curves into line segments and returns the points of the
    ''' flattened path in drawing order. retNumPoints is 0 when the DC holds no path.
    ''' </summary>
    Public Sub hDC_Path_FlattenAndGetPoints(ByVal hDC As IntPtr, ByRef retPtArray() As Point, ByRef retNumPoints As Integer)
        ' EndPath has to close the bracket before FlattenPath and GetPath can act on the path; if
        ' the bracket is already closed, the path recorded earlier is used as it stands.
        Call EndPath(hDC)
        ' Flattening turns the AngleArc corners and any Bezier segments into straight segments, so
        ' every returned point is a plain vertex.
        Call FlattenPath(hDC)
        ' The first call, with nSize 0, only counts the points.
        retNumPoints = GetPath(hDC, Nothing, Nothing, 0)
        ' A failed call gives -1 and an empty path gives 0; both leave a one-element array with a
        ' count of 0, so callers must loop on retNumPoints and not on the array length.
        If retNumPoints < 1 Then
            retNumPoints = 0
            retPtArray = New Point(0) {}
            Exit Sub
        End If
        ' ptTypes receives the vertex type flags that GetPath writes, but only the points are
        ' handed back to the caller.
        Dim ptTypes(retNumPoints - 1) As Byte
        ReDim retPtArray(retNumPoints - 1)
        ' The second call copies at most retNumPoints vertices and returns how many it wrote, or
        ' -1 on failure, which is then reported as 0.
        retNumPoints = GetPath(hDC, retPtArray, ptTypes, retNumPoints)
        If retNumPoints < 0 Then retNumPoints = 0
    End Sub

    ''' <summary>
    ''' Converts the arc to cubic Bezier segments with hDC_Path_ArcToMultipleBezier3 and appends
    ''' them to the current figure through hDC_Path_PolyBezierTo, so the arc starts from the DC's
    ''' current position. The centre is passed as an offset from the start point; for example, start
    ''' (100,50) with centre (80,50) gives an offset of (-20,0).
    ''' </summary>
    Public Sub hDC_Path_AngleArcTo_AsPolyBezier(ByVal imageDC As IntPtr, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer, ByVal centerX As Integer, ByVal centerY As Integer, ByVal arcRadius As Integer, ByVal startAngle As Single, ByVal sweepAngle As Single)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'draws an ARC segment after the last (current) "moveTo/lineTo/curveTo" operation
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim ptArray() As Curve3pts = hDC_Path_ArcToMultipleBezier3(startX, startY, endX, endY, centerX - startX, centerY - startY, 0, 0, 0)

        ' Each Curve3pts supplies three points, pt1, pt2 and pt3 in that order, so the flat X and
        ' Y arrays hold three entries per segment; two segments give six entries.
        Dim ptX(ptArray.Length * 3 - 1) As Integer
        Dim ptY(ptArray.Length * 3 - 1) As Integer
        Dim ptCount As Integer = 0
        Dim i As Integer
        Dim sReport As String = ""
        For i = 0 To ptArray.Length - 1
            ptX(ptCount) = ptArray(i).pt1.X
            ptY(ptCount) = ptArray(i).pt1.Y
            ptCount = ptCount + 1
            ptX(ptCount) = ptArray(i).pt2.X
            ptY(ptCount) = ptArray(i).pt2.Y
            ptCount = ptCount + 1
            ptX(ptCount) = ptArray(i).pt3.X
            ptY(ptCount) = ptArray(i).pt3.Y
            ptCount = ptCount + 1
        Next

        ' ptCount grows by three per segment, so it is always a multiple of three, the form
        ' PolyBezierTo needs: two control points and an end point per curve, starting at the
        ' current position.
        hDC_Path_PolyBezierTo(imageDC, ptX, ptY, ptCount)

    End Sub

    ''' <summary>
    ''' After CloseFigure, the next LineTo or arc begins a new figure inside the same path, and
    ''' fills treat each closed figure separately.
    ''' </summary>
    Public Function hDC_Path_CloseFigure(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'CloseFigure draws a line from the current position to the first element of the path
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return CloseFigure(hDC)
    End Function

    ''' <summary>
    ''' StrokePath, FillPath, StrokeAndFillPath and hDC_Path_FlattenAndGetPoints all work on a path
    ''' whose bracket has been closed, so call this after the last MoveTo/LineTo/arc.
    ''' </summary>
    Public Function hDC_Path_End(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return EndPath(hDC)
    End Function


    Public Function hDC_Path_StrokeAndFill(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'StrokeAndFillPath closes any open figures in a path, strokes the outline of the path by using
        'the current pen, and fills its interior by using the current brush.
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return StrokeAndFillPath(hDC)
    End Function

    Public Function hDC_Path_Fill(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'The FillPath function closes any open figures in the current path and fills the path's interior
        'by using the current brush and polygon-filling mode
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return FillPath(hDC)
    End Function

    ''' <summary>
    ''' SetPolyFillMode returns the previous mode, or 0 on failure; the mode affects later FillPath
    ''' and StrokeAndFillPath calls where figures overlap or cross.
    ''' </summary>
    Public Function hDC_Path_SetFillMode(ByVal hDC As IntPtr, ByVal polyFillMode As Integer) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'POLYFILL_LAST = 2;
        'WINDING This mode fills any region that has a nonzero winding value 
        'ALTERNATE This mode fills the area between odd-numbered and even-numbered polygon sides on each scan line(that is, the area is filled in an alternating fashion)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return SetPolyFillMode(hDC, polyFillMode)
    End Function


    Public Function hDC_Path_Stroke(ByVal hDC As IntPtr) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'The StrokePath function draws the path by using the current pen
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return StrokePath(hDC)
    End Function

    Public Sub hDC_Path_Box(ByVal hDC As IntPtr, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal roundingX As Integer = 0, Optional ByVal roundingY As Integer = 0)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'gets the current position of the path
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim x1 As Integer
        Dim y1 As Integer

        hDC_Path_GetCurrentXY(hDC, x1, y1)

    End Sub

    ''' <summary>
    ''' A single point becomes one LineTo. Exactly four points with equal positive X and Y rounding
    ''' are replaced by a rounded rectangle built from their bounding box, whatever order the points
    ''' come in. Any other count draws one LineTo per point, and a count of 0 draws nothing.
    ''' </summary>
    Public Sub hDC_Path_PolyLineTo(ByVal imageDC As IntPtr, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, Optional ByVal rectRoundingX As Integer = 0, Optional ByVal rectRoundingY As Integer = 0)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'draws a series of line segments after the last moveTo/lineTo/bezierTo operation
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim i As Integer
        Dim roundingX As Integer
        Dim minX As Integer
        Dim minY As Integer
        Dim maxX As Integer
        Dim maxY As Integer


        ' With one point the rounding arguments play no part; the segment runs from the current
        ' position to that point.
        If arrayPosCount = 1 Then
            hDC_Path_LineTo(imageDC, arrayPosX(0), arrayPosY(0))
        Else

            ' Unequal X and Y rounding, or rounding of 0, falls through to the plain polyline, so
            ' elliptical corners are never produced here.
            If arrayPosCount = 4 AndAlso _
                rectRoundingX > 0 AndAlso _
                rectRoundingX = rectRoundingY Then
                'rectangle w/ rounded corners (possibly)
                roundingX = rectRoundingX


                ' The box is taken over every element of the arrays, not just the first
                ' arrayPosCount, so extra trailing entries in the arrays widen it.
                Call hDC_Path_PolyLineTo_GetBOXcoordinates(arrayPosX, arrayPosY, minX, minY, maxX, maxY)
                ' The rectangle starts with MoveTo, so it opens a new figure and is not joined to
                ' the previous current position. Tracing box (10,10)-(110,60) with rounding 5:
                ' move to (10,15), line to (10,55), arc about (15,55) to (15,60), line to
                ' (105,60), arc about (105,55) to (110,55), line to (110,15), arc about (105,15)
                ' to (105,10), line to (15,10), and arc about (15,15) back to (10,15).
                hDC_Path_MoveTo(imageDC, minX, minY + roundingX)
                hDC_Path_LineTo(imageDC, minX, maxY - roundingX)
                hDC_Path_AngleArcTo(imageDC, minX + roundingX, maxY - roundingX, roundingX, 180, 90.0!)
                hDC_Path_LineTo(imageDC, maxX - roundingX, maxY)
                hDC_Path_AngleArcTo(imageDC, maxX - roundingX, maxY - roundingX, roundingX, 270, 90.0!)
                hDC_Path_LineTo(imageDC, maxX, minY + roundingX)
                hDC_Path_AngleArcTo(imageDC, maxX - roundingX, minY + roundingX, roundingX, 0, 90.0!)
                hDC_Path_LineTo(imageDC, minX + roundingX, minY)
                hDC_Path_AngleArcTo(imageDC, minX + roundingX, minY + roundingX, roundingX, 90, 90.0!)

            Else
                ' Each point is joined to the one before it, and the first point is joined to the
                ' path's current position.
                For i = 0 To arrayPosCount - 1
                    hDC_Path_LineTo(imageDC, arrayPosX(i), arrayPosY(i))
                Next i
            End If

        End If

    End Sub


    ''' <summary>
    ''' Int32.MaxValue and Int32.MinValue are starting values that any real coordinate replaces.
    ''' Empty arrays leave them in place, giving min greater than max. arrayPosY must have at least
    ''' as many elements as arrayPosX.
    ''' </summary>
    Private Sub hDC_Path_PolyLineTo_GetBOXcoordinates(ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByRef retX1 As Integer, ByRef retY1 As Integer, ByRef retX2 As Integer, ByRef retY2 As Integer)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'get minX, minY and maxX, maxY for array of coordinates
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim i As Integer
        Dim minX As Integer = Int32.MaxValue
        Dim minY As Integer = Int32.MaxValue
        Dim maxX As Integer = Int32.MinValue
        Dim maxY As Integer = Int32.MinValue

        ' Each element updates both the min and the max tests, so an array with one element gives
        ' min equal to max for that axis.
        For i = 0 To arrayPosX.Length - 1
            If arrayPosX(i) < minX Then minX = arrayPosX(i)
            If arrayPosX(i) > maxX Then maxX = arrayPosX(i)
            If arrayPosY(i) < minY Then minY = arrayPosY(i)
            If arrayPosY(i) > maxY Then maxY = arrayPosY(i)
        Next

        retX1 = minX
        retX2 = maxX
        retY1 = minY
        retY2 = maxY

    End Sub


#End Region

#Region "HDC COMBINE IMAGES"

    ''' <summary>
    ''' Passes Nothing for both ICC profiles, so the CMYK result is decoded directly without
    ''' colour-profile conversion.
    ''' </summary>
    Public Sub hDC_Combine4CMYK_OLD(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retDC As IntPtr, ByVal bwInvert As Boolean)

        hDC_Combine4CMYK(hDC_c, hDC_m, hDC_y, hDC_k, dcWidth, dcHeight, retDC, bwInvert, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Builds a colour DC from four channel DCs of equal size. Each DC is read as 24bpp, reduced to
    ''' one grey byte per pixel, combined into a four-layer CMYK image, converted to RGB (through
    ''' the WPF colour context when a CMYK profile is given), and drawn scaled onto a new white
    ''' 24bpp DC returned in retDC.
    ''' </summary>
    Public Sub hDC_Combine4CMYK(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retDC As IntPtr, ByVal bwInvert As Boolean, Optional ByVal cmykICCprofile As System.Windows.Media.ColorContext = Nothing, Optional ByVal rgbICCprofile As System.Windows.Media.ColorContext = Nothing)

        Dim hDC_c_bytes(0) As Byte
        Dim hDC_m_bytes(0) As Byte
        Dim hDC_y_bytes(0) As Byte
        Dim hDC_k_bytes(0) As Byte
        Dim stride As Integer
        Const imgBPP As Integer = 24

        hDC_GetImageBytes(hDC_c, hDC_c_bytes, PixelFormat.Format24bppRgb, stride)
        ' Each input DC is destroyed straight after its bytes are read, so the caller hands over
        ' all four handles and must not use them again.
        hDC_Destroy(hDC_c)

        hDC_GetImageBytes(hDC_m, hDC_m_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_m)

        hDC_GetImageBytes(hDC_y, hDC_y_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_y)

        hDC_GetImageBytes(hDC_k, hDC_k_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_k)

        ' Only the stride of the last read, from the K channel, is kept and applied to all four
        ' planes, so the four DCs must share width and format. A negative stride marks a bottom-up
        ' bitmap; for 24bpp the row size is width times three rounded up to a multiple of four, so
        ' 101 pixels give 304 bytes.
        Dim stride_ABS As Integer = Math.Abs(stride)

        ArrayB_RemoveImageRowPadding(hDC_c_bytes, imgBPP, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_m_bytes, imgBPP, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_y_bytes, imgBPP, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_k_bytes, imgBPP, dcWidth, stride_ABS)

        ' After this step each plane holds one byte per pixel, which is the form passed to the
        ' four-layer writer together with each plane's length.
        ArrayB_BGRtoG(hDC_c_bytes)
        ArrayB_BGRtoG(hDC_m_bytes)
        ArrayB_BGRtoG(hDC_y_bytes)
        ArrayB_BGRtoG(hDC_k_bytes)

        Dim TIFresXpintsPerInch_actual As Integer = 0
        Dim TIFresYpintsPerInch_actual As Integer = 0

        Dim dcHeight2 As Integer = 0
        ' The two resolution variables are handed to Display_GetInfo, and whatever they hold
        ' afterwards is written as the resolution of the CMYK image.
        Call Display_GetInfo(0, dcHeight2, TIFresXpintsPerInch_actual, TIFresYpintsPerInch_actual, 0)

        Dim fileAPI_c_bytes(0) As Byte
        Dim stride2 As Integer

        ' The planes are passed in C, M, Y, K order; swapping the arguments would swap ink
        ' channels in the composed image.
        Call TIFwrite_WriteImage_CMYK_BMP_4Layer(fileAPI_c_bytes, stride2, dcWidth, dcHeight, CInt(TIFresXpintsPerInch_actual), CInt(TIFresYpintsPerInch_actual), hDC_c_bytes, hDC_c_bytes.Length, hDC_m_bytes, hDC_m_bytes.Length, hDC_y_bytes, hDC_y_bytes.Length, hDC_k_bytes, hDC_k_bytes.Length)

        ' The planes are replaced with one-element arrays so the large buffers can be reclaimed
        ' before the bitmap stage allocates more.
        hDC_c_bytes = New Byte(0) {}
        hDC_m_bytes = New Byte(0) {}
        hDC_y_bytes = New Byte(0) {}
        hDC_k_bytes = New Byte(0) {}

        ' retDC is created by this routine and owned by the caller; its white background stays
        ' visible wherever the drawn bitmap does not cover it.
        retDC = hDC_Create(dcWidth, dcHeight, imgBPP, RGB(255, 255, 255), False)

        Dim arrayB2_IMG As Bitmap = Nothing

        ' Without a CMYK profile the image bytes are decoded directly. With one, WPF converts them
        ' to Bgr24 using the CMYK profile as source and rgbICCprofile as target, and the result is
        ' turned back into a GDI+ Bitmap.
        If IsNothing(cmykICCprofile) Then
            ArrayB_to_Image(fileAPI_c_bytes, arrayB2_IMG, 0)
        Else
            Dim bmpSource As System.Windows.Media.Imaging.BitmapSource = BitmapImage_FromBytes(fileAPI_c_bytes, 0, False)
            Dim bmpConverted As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeColorContext(bmpSource, System.Windows.Media.PixelFormats.Bgr24, cmykICCprofile, rgbICCprofile)
            arrayB2_IMG = BitmapImage2Bitmap(bmpConverted)
        End If

        fileAPI_c_bytes = New Byte(0) {}

        ' The bitmap is drawn scaled to exactly dcWidth by dcHeight and then disposed, so only
        ' retDC outlives the call.
        hDC_DrawImageObjectScaled(retDC, arrayB2_IMG, 0, 0, dcWidth, dcHeight, False)
        arrayB2_IMG.Dispose()

    End Sub

    ''' <summary>
    ''' Runs the same channel pipeline as hDC_Combine4CMYK, destroying the input DCs in the same
    ''' way, but writes the CMYK image at a fixed 96 by 96 resolution, applies no ICC profile, and
    ''' encodes it as JPEG bytes with jpgQualityPct and targetOutputSize.
    ''' </summary>
    Public Sub hDC_Combine4CMYK_ToJPGbytes(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retJPGbytes() As Byte, ByVal bwInvert As Boolean, ByVal jpgQualityPct As Integer, Optional ByVal targetOutputSize As Integer = 0)
        Dim hDC_c_bytes(0) As Byte
        Dim hDC_m_bytes(0) As Byte
        Dim hDC_y_bytes(0) As Byte
        Dim hDC_k_bytes(0) As Byte

        Dim stride As Integer

        hDC_GetImageBytes(hDC_c, hDC_c_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_c)

        hDC_GetImageBytes(hDC_m, hDC_m_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_m)

        hDC_GetImageBytes(hDC_y, hDC_y_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_y)

        hDC_GetImageBytes(hDC_k, hDC_k_bytes, PixelFormat.Format24bppRgb, stride)
        hDC_Destroy(hDC_k)

        ' As in hDC_Combine4CMYK, only the last read's stride is kept, so all four channel DCs
        ' must have the same width.
        Dim stride_ABS As Integer = Math.Abs(stride)

        ArrayB_RemoveImageRowPadding(hDC_c_bytes, 24, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_m_bytes, 24, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_y_bytes, 24, dcWidth, stride_ABS)
        ArrayB_RemoveImageRowPadding(hDC_k_bytes, 24, dcWidth, stride_ABS)

        ArrayB_BGRtoG(hDC_c_bytes)
        ArrayB_BGRtoG(hDC_m_bytes)
        ArrayB_BGRtoG(hDC_y_bytes)
        ArrayB_BGRtoG(hDC_k_bytes)

        Dim fileAPI_c_bytes(0) As Byte
        Dim stride2 As Integer

        Call TIFwrite_WriteImage_CMYK_BMP_4Layer(fileAPI_c_bytes, stride2, dcWidth, dcHeight, 96, 96, hDC_c_bytes, hDC_c_bytes.Length, hDC_m_bytes, hDC_m_bytes.Length, hDC_y_bytes, hDC_y_bytes.Length, hDC_k_bytes, hDC_k_bytes.Length)

        hDC_c_bytes = New Byte(0) {}
        hDC_m_bytes = New Byte(0) {}
        hDC_y_bytes = New Byte(0) {}
        hDC_k_bytes = New Byte(0) {}

        ' The CMYK image bytes go straight to the JPEG encoder; no DC is created on this path.
        Call ArrayB_to_JpegBytes(fileAPI_c_bytes, retJPGbytes, 0, jpgQualityPct, targetOutputSize)

        fileAPI_c_bytes = New Byte(0) {}

    End Sub

#End Region

    ''' <summary>
    ''' Maps a GDI+ pixel format to bits per pixel. Any format not listed, such as a 16bpp or 48bpp
    ''' one, is reported as 24.
    ''' </summary>
    Public Function hDC_GetBitsPerPixel_FromPixelFormat(ByVal inpPixelFormat As PixelFormat) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim bitsPerPx As Integer = 0

        Select Case inpPixelFormat
            Case PixelFormat.Format1bppIndexed
                bitsPerPx = 1
            Case PixelFormat.Format8bppIndexed
                bitsPerPx = 8
            Case PixelFormat.Format24bppRgb
                bitsPerPx = 24
            Case PixelFormat.Format32bppArgb
                bitsPerPx = 32
            Case PixelFormat.Format32bppRgb
                bitsPerPx = 32
            Case PixelFormat.Format32bppPArgb
                bitsPerPx = 32
            Case Else
                bitsPerPx = 24

        End Select

        Return bitsPerPx
    End Function

    ''' <summary>
    ''' Returns the percentage of pixels whose colour bytes match in two DCs of equal size, or -1 if
    ''' either handle is zero or the sizes differ. retNonMatchingPixelXY gives the first counted
    ''' mismatch in row order, or (-1,-1) when there is none.
    ''' </summary>
    Public Function hdc_Compare_GetMatchedPct(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByRef retNonMatchingPixelXY As Point, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectIgnoreCount As Integer) As Double
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        retNonMatchingPixelXY = New Point(-1, -1)

        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then
            Return -1
        End If

        Dim img1DCwidth As Integer
        Dim img1DCheight As Integer
        Dim img2DCwidth As Integer
        Dim img2DCheight As Integer

        hDC_GetDimensions(img1DC, img1DCwidth, img1DCheight)
        hDC_GetDimensions(img2DC, img2DCwidth, img2DCheight)

        If img1DCwidth <> img2DCwidth OrElse img1DCheight <> img2DCheight Then
            Return -1
        End If

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'get the pixel bytes of both images
        Dim img1Bytes(0) As Byte
        Dim img1_stride As Integer
        ' Both images are read in imgPixelFormat, but the walk below steps three bytes per pixel
        ' whatever that format is, so its layout fits 24bpp data.
        hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1_stride)
        Dim img1StrideABS As Integer = Math.Abs(img1_stride)

        Dim img2Bytes(0) As Byte
        Dim img2_stride As Integer
        hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2_stride)
        Dim img2StrideABS As Integer = Math.Abs(img2_stride)


        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim img1PosStart As Integer = 0
        Dim img2PosStart As Integer = 0
        Dim img1PosCurr As Integer = 0
        Dim img2PosCurr As Integer = 0
        Dim currColorBytesLen As Integer = 3
        Dim imgBPP As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim t As Integer = 0
        Dim x As Integer
        Dim y As Integer

        Dim imgNoMatchedCount As Integer = 0
        Dim tt As Integer = 0
        Dim ignoreAreaFound As Boolean = False

        ' Row starts advance by each image's absolute stride, so padding bytes at row ends are
        ' never compared.
        For y = 0 To img1DCheight - 1
            img1PosCurr = img1PosStart
            img2PosCurr = img2PosStart

            For x = 0 To img1DCwidth - 1

                ' Blue, green and red bytes are checked in turn; the first byte that differs
                ' outside the ignore areas settles that pixel.
                For t = 0 To currColorBytesLen - 1
                    If img1Bytes(img1PosCurr + t) = img2Bytes(img2PosCurr + t) Then
                    Else
                        'non match - check if in ignore area
                        ignoreAreaFound = False

                        ' A pixel inside any ignore rectangle is skipped, and when further bytes
                        ' of the same pixel differ the rectangles are checked again with the same
                        ' result.
                        For tt = 0 To rectIgnoreCount - 1
                            If rectsIgnoreAreas(tt).Contains(x, y) Then
                                'we can ignore this point
                                ignoreAreaFound = True
                                Exit For
                            End If
                        Next tt

                        If Not ignoreAreaFound Then
                            ' Only the first counted mismatch is stored, scanning left to right
                            ' and then top to bottom.
                            If imgNoMatchedCount = 0 Then
                                retNonMatchingPixelXY = New Point(x, y)
                            End If
                            imgNoMatchedCount = imgNoMatchedCount + 1
                            ' Leaving the byte loop here makes each pixel count at most once,
                            ' however many of its bytes differ.
                            Exit For
                        End If

                    End If

                Next t

                img1PosCurr = img1PosCurr + currColorBytesLen
                img2PosCurr = img2PosCurr + currColorBytesLen
            Next x

            img1PosStart = img1PosStart + img1StrideABS
            img2PosStart = img2PosStart + img2StrideABS
        Next y

        'get Matches Pct
        Dim totalPxCount As Integer = img1DCwidth * img1DCheight
        ' The / operator gives a Double, so the result is not truncated. For example, 100 by 50
        ' pixels with 25 mismatches gives 4975 / 5000 * 100 = 99.5; zero-size images give 0/0,
        ' which is NaN.
        Dim totalMatchedPxCount As Integer = totalPxCount - imgNoMatchedCount
        Dim totalMatchedPct As Double = totalMatchedPxCount / totalPxCount * 100
        Return totalMatchedPct

    End Function

    ''' <summary>
    ''' Returns 0 if the pixel at (currX, currY) has a colour match within tolerance anywhere in a
    ''' square window of radius toleranceXYint. The first pass compares image 1's centre pixel with
    ''' every window pixel of image 2; the second compares every window pixel of image 1 with image
    ''' 2's centre pixel. This covers a shift in either direction. A radius of 0 reduces the window
    ''' to the centre pixel alone.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_ComparePixelWithTolerance(ByRef img1Bytes() As Byte, ByRef img2Bytes() As Byte, ByVal img1StrideABS As Integer, ByVal img2StrideABS As Integer, ByVal currX As Integer, ByVal currY As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal toleranceColorInt As Integer, ByVal toleranceXYint As Integer) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Output:
        '0 match with tolerance - Integer
        '1 do not match
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim x1 As Integer = currX - toleranceXYint
        ' The window is clamped to the image. At (0,0) with radius 2 it covers x 0..2 and y 0..2,
        ' nine pixels instead of twenty-five.
        If x1 < 0 Then x1 = 0
        Dim y1 As Integer = currY - toleranceXYint
        If y1 < 0 Then y1 = 0
        Dim x2 As Integer = currX + toleranceXYint
        If x2 > imgWidth - 1 Then x2 = imgWidth - 1
        Dim y2 As Integer = currY + toleranceXYint
        If y2 > imgHeight - 1 Then y2 = imgHeight - 1

        Dim x As Integer
        Dim y As Integer
        Dim xyMatch = 1
        For y = y1 To y2
            For x = x1 To x2
                xyMatch = hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare(img1Bytes, img2Bytes, img1StrideABS, img2StrideABS, currX, currY, x, y, toleranceColorInt)
                If xyMatch = 0 Then
                    Exit For
                End If
            Next
            If xyMatch = 0 Then
                Exit For
            End If
        Next

        ' A nonzero Integer counts as True here, so the second pass runs only when the first found
        ' no match.
        If xyMatch Then
            For y = y1 To y2
                For x = x1 To x2
                    xyMatch = hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare(img1Bytes, img2Bytes, img1StrideABS, img2StrideABS, x, y, currX, currY, toleranceColorInt)
                    If xyMatch = 0 Then
                        Exit For
                    End If
                Next
                If xyMatch = 0 Then
                    Exit For
                End If
            Next
        End If

        Return xyMatch

    End Function

    ''' <summary>
    ''' Offsets are stride times y plus x times three, with blue at +0, green at +1 and red at +2.
    ''' The result is 0 for an exact match. It is also 0 when all three channel differences are
    ''' within toleranceColorInt, or, with a positive tolerance, when the HSL lightness values
    ''' scaled to 0..255 are within it. Otherwise the result is 1.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare(ByRef img1Bytes() As Byte, ByRef img2Bytes() As Byte, ByVal img1StrideABS As Integer, ByVal img2StrideABS As Integer, ByVal img1currX As Integer, ByVal img1currY As Integer, ByVal img2currX As Integer, ByVal img2currY As Integer, ByVal toleranceColorInt As Integer) As Integer
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Output:
        '0 match with tolerance - Integer
        '1 do not match
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim currColorBytesLen As Integer = 3 '3 for 24bppRGB
        Dim img1PosCurr As Integer = img1StrideABS * img1currY + img1currX * currColorBytesLen
        Dim img2PosCurr As Integer = img2StrideABS * img2currY + img2currX * currColorBytesLen

        Dim r1 As Integer
        Dim g1 As Integer
        Dim b1 As Integer
        Dim r2 As Integer
        Dim g2 As Integer
        Dim b2 As Integer

        ' byteTemp has four bytes, but only three are ever copied in, so the top byte stays 0 and
        ' the UInt32 packs only blue, green and red.
        Dim byteTemp(3) As Byte

        Array.Copy(img1Bytes, img1PosCurr, byteTemp, 0, currColorBytesLen)
        Dim curr1Color = BitConverter.ToUInt32(byteTemp, 0)
        b1 = img1Bytes(img1PosCurr + 0)
        g1 = img1Bytes(img1PosCurr + 1)
        r1 = img1Bytes(img1PosCurr + 2)

        Array.Copy(img2Bytes, img2PosCurr, byteTemp, 0, currColorBytesLen)
        Dim curr2Color = BitConverter.ToUInt32(byteTemp, 0)
        b2 = img2Bytes(img2PosCurr + 0)
        g2 = img2Bytes(img2PosCurr + 1)
        r2 = img2Bytes(img2PosCurr + 2)

        If curr1Color = curr2Color Then
            Return 0
        End If

        ' The empty branches mean that any channel differing by more than the tolerance falls
        ' through to the lightness test; only when all three are within it does the Else return a
        ' match.
        If Math.Abs(r1 - r2) > toleranceColorInt Then
        ElseIf Math.Abs(g1 - g2) > toleranceColorInt Then
        ElseIf Math.Abs(b1 - b2) > toleranceColorInt Then
        Else
            Return 0
        End If

        If toleranceColorInt > 0 Then
            ' Example with tolerance 10: RGB (120,100,100) against (100,120,100) fails the channel
            ' test by 20. Both have lightness (120+100)/2 = 110, so the pair still counts as a
            ' match. (100,100,100) against (100,100,130) gives 100 against 115, a difference of
            ' 15, and returns 1.
            Dim hl1 As Double = System.Drawing.Color.FromArgb(r1, g1, b1).GetBrightness * 255
            Dim hl2 As Double = System.Drawing.Color.FromArgb(r2, g2, b2).GetBrightness * 255
            If Math.Abs(hl1 - hl2) > toleranceColorInt Then
            Else
                Return 0
            End If
        End If

        Return 1
    End Function

    Public Function hdc_Compare_GetComparedImage(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double) As Boolean
        ' Forwards every argument unchanged to hdc_Compare_GetComparedImage_TEST.
        Return hdc_Compare_GetComparedImage_TEST(img1DC, img2DC, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, tolerance_XYpixels, tolerance_ColorPct)
    End Function

    ''' <summary>
    ''' Compares two DCs of equal size and returns True whenever the comparison ran, not only when
    ''' they match; retMatchedPct carries the result. retComparedImage is a new 32bpp image the
    ''' caller owns. It has a white base with highlight boxes around runs of differing pixels. Image
    ''' 2 is drawn over it in grey, with differences coloured, and white matched pixels are left
    ''' transparent.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_TEST(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double) As Boolean
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then
            Return False
        End If

        Dim img1DCwidth As Integer
        Dim img1DCheight As Integer
        Dim img2DCwidth As Integer
        Dim img2DCheight As Integer

        hDC_GetDimensions(img1DC, img1DCwidth, img1DCheight)
        hDC_GetDimensions(img2DC, img2DCwidth, img2DCheight)

        If img1DCwidth <> img2DCwidth OrElse img1DCheight <> img2DCheight Then
            Return False
        End If

        retComparedImage = Nothing

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'get the pixel bytes of both images
        Dim img1Bytes(0) As Byte
        Dim img1_stride As Integer
        hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1_stride)
        Dim img1StrideABS As Integer = Math.Abs(img1_stride)

        Dim img2Bytes(0) As Byte
        Dim img2_stride As Integer
        hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2_stride)
        Dim img2StrideABS As Integer = Math.Abs(img2_stride)

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim img1PosStart As Integer = 0
        Dim img2PosStart As Integer = 0
        Dim img1PosCurr As Integer = 0
        Dim img2PosCurr As Integer = 0
        Dim currColorBytesLen As Integer = 3
        Dim imgBPP As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim t As Integer = 0
        Dim x As Integer
        Dim y As Integer
        Dim xyMatchFlag As Boolean = True

        If highlightRadiusPixels < 1 Then
            highlightRadiusPixels = 20
        End If

        ' The colour tolerance percentage is scaled to 0..256 and rounded: 5 gives 12.8, rounded
        ' to 13, and 10 gives 25.6, rounded to 26.
        Dim col_tol As Integer = CInt(tolerance_ColorPct * 256 / 100)
        Dim xyMatch As Integer = 0
        Dim xycoefficient As Double = 1
        ' With xycoefficient at 1 the output is the same size as the inputs, and the highlight
        ' boxes use unscaled coordinates.
        Dim newImgWidth As Integer = img1DCwidth * xycoefficient
        Dim newImgHeight As Integer = img1DCheight * xycoefficient

        Dim imgComparedDRAW As New Bitmap(newImgWidth, newImgHeight, Imaging.PixelFormat.Format32bppArgb)

        Dim hlG As Graphics = System.Drawing.Graphics.FromImage(imgComparedDRAW)
        Dim mySolidBrush As System.Drawing.SolidBrush
        mySolidBrush = New System.Drawing.SolidBrush(highlightColor)
        Dim boxHighlight As RectangleF = New RectangleF
        Dim highlightRadius As Integer = highlightRadiusPixels * xycoefficient

        ' imgComparedDRAW starts opaque white, and the highlight boxes are drawn on it as each run
        ' of differences closes.
        hlG.Clear(Color.FromArgb(255, 255, 255, 255))

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'compared image
        Dim imgCompared As New Bitmap(img1DCwidth, img1DCheight, Imaging.PixelFormat.Format32bppArgb)
        imgCompared.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
        Dim gCompared As Graphics = System.Drawing.Graphics.FromImage(imgCompared)
        Dim imgComparedArray(0) As Byte
        Dim imgComparedArray_striide As Integer
        ' Every pixel's four bytes are rewritten in the loop below, so the content read here is
        ' only the starting buffer, laid out in memory as blue, green, red, alpha.
        Image_GetBytes(imgCompared, imgComparedArray, Imaging.PixelFormat.Format32bppArgb, imgComparedArray_striide)

        Dim imgComparedArray_strideABS As Integer = Math.Abs(imgComparedArray_striide)
        Dim imgComparedPosStart As Integer = 0
        Dim imgComparedPosCurr As Integer = 0

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        gCompared.Clear(Color.FromArgb(0, 0, 0, 0))
        ' While this HDC is held, the Graphics object cannot be drawn on; it is released after the
        ' loop, before gCompared is disposed.
        Dim hdcCompared As IntPtr = gCompared.GetHdc
        Dim img1ColorUINT_32 As UInt32
        Dim img2ColorUINT_32 As UInt32
        Dim byteTemp(3) As Byte
        Dim imgUnmatchedCount As Integer = 0
        Dim ig As Integer = 0
        Dim isIgnoreRect As Boolean = False

        Dim squareX As Integer = -1

        For y = 0 To img1DCheight - 1
            img1PosCurr = img1PosStart
            img2PosCurr = img2PosStart
            imgComparedPosCurr = imgComparedPosStart
            ' squareX marks where the current run of differing pixels began in this row, and
            ' resetting it here keeps runs from spanning rows.
            squareX = -1
            For x = 0 To img1DCwidth - 1
                img1ColorUINT_32 = 0
                img2ColorUINT_32 = 0

                Array.Copy(img1Bytes, img1PosCurr, byteTemp, 0, currColorBytesLen)
                img1ColorUINT_32 = BitConverter.ToUInt32(byteTemp, 0)

                Array.Copy(img2Bytes, img2PosCurr, byteTemp, 0, currColorBytesLen)
                img2ColorUINT_32 = BitConverter.ToUInt32(byteTemp, 0)

                isIgnoreRect = False
                ' Only pixels whose colours differ are checked against the ignore rectangles and
                ' tolerances; equal pixels go straight to the matched branch below.
                If img1ColorUINT_32 <> img2ColorUINT_32 Then
                    For ig = 0 To rectCount - 1
                        If rectsIgnoreAreas(ig).Contains(x, y) Then
                            'this is diff pix ignore rect
                            isIgnoreRect = True
                            Exit For
                        End If
                    Next
                    'compare xy tolerance
                    If tolerance_XYpixels > 0 OrElse col_tol > 0 Then
                        ' A match within tolerance is handled the same as an ignore rectangle: the
                        ' pixel is neither counted nor highlighted.
                        xyMatch = hdc_Compare_GetComparedImage_ComparePixelWithTolerance(img1Bytes, img2Bytes, img1StrideABS, img2StrideABS, x, y, img1DCwidth, img1DCheight, col_tol, tolerance_XYpixels)
                        If xyMatch = 0 Then
                            isIgnoreRect = True
                        End If
                    End If
                End If

                ' A differing last pixel with no open run starts a run at itself, so the closing
                ' step that follows draws its box at once with zero run width.
                If squareX = -1 AndAlso x = img1DCwidth - 1 AndAlso img1ColorUINT_32 <> img2ColorUINT_32 AndAlso isIgnoreRect = False Then squareX = x
                ' A run closes at the first pixel that matches exactly, or at the row's end. The
                ' box spans from the run start to the closing pixel and is padded by the radius on
                ' every side. A run from x 10 to 14 on row 30, closed at x 15 with radius 20,
                ' gives a box at (-10,10) sized 45 by 40.
                If img1ColorUINT_32 = img2ColorUINT_32 OrElse x = img1DCwidth - 1 Then
                    If squareX > -1 Then
                        boxHighlight = New RectangleF(CInt(squareX * xycoefficient) - highlightRadius, CInt(y * xycoefficient) - highlightRadius, CInt((x - squareX) * xycoefficient) + highlightRadius * 2, highlightRadius * 2)

                        hlG.FillRectangle(mySolidBrush, boxHighlight)

                        squareX = -1

                    End If
                End If

                If img1ColorUINT_32 <> img2ColorUINT_32 AndAlso isIgnoreRect = False Then
                    If squareX = -1 Then
                        squareX = x
                    End If

                    xyMatchFlag = False

                    imgUnmatchedCount = imgUnmatchedCount + 1

                    ' &HFFFFFF is hit only when all three colour bytes are 255. A white pixel in
                    ' image 1 is marked green and a white pixel in image 2 is marked red; any
                    ' other difference shows image 2's own colour.
                    If img1ColorUINT_32 = &HFFFFFF Then
                        'white pixel in first image
                        imgComparedArray(imgComparedPosCurr + 3) = 255
                        imgComparedArray(imgComparedPosCurr + 0) = 0
                        imgComparedArray(imgComparedPosCurr + 1) = 255
                        imgComparedArray(imgComparedPosCurr + 2) = 0

                    ElseIf img2ColorUINT_32 = &HFFFFFF Then
                        'white pixel in second image
                        imgComparedArray(imgComparedPosCurr + 3) = 255
                        imgComparedArray(imgComparedPosCurr + 0) = 0
                        imgComparedArray(imgComparedPosCurr + 1) = 0
                        imgComparedArray(imgComparedPosCurr + 2) = 255

                    Else
                        imgComparedArray(imgComparedPosCurr + 3) = 255
                        imgComparedArray(imgComparedPosCurr + 0) = img2Bytes(img2PosCurr + 0)
                        imgComparedArray(imgComparedPosCurr + 1) = img2Bytes(img2PosCurr + 1)
                        imgComparedArray(imgComparedPosCurr + 2) = img2Bytes(img2PosCurr + 2)

                    End If

                Else
                    'matched pixel
                    imgComparedArray(imgComparedPosCurr + 3) = 255
                    ' Matched and ignored pixels become opaque grey taken from image 2's green
                    ' byte.
                    imgComparedArray(imgComparedPosCurr + 0) = img2Bytes(img2PosCurr + 1)
                    imgComparedArray(imgComparedPosCurr + 1) = img2Bytes(img2PosCurr + 1)
                    imgComparedArray(imgComparedPosCurr + 2) = img2Bytes(img2PosCurr + 1)

                    ' Where image 1 is white, the grey pixel becomes fully transparent, so the
                    ' white base or a highlight box shows through when the layers are composited.
                    If img1ColorUINT_32 = &HFFFFFF Then
                        'transparent white pixel
                        imgComparedArray(imgComparedPosCurr + 3) = 0
                    End If
                End If

                img1PosCurr = img1PosCurr + currColorBytesLen
                img2PosCurr = img2PosCurr + currColorBytesLen
                imgComparedPosCurr = imgComparedPosCurr + 4
            Next x

            img1PosStart = img1PosStart + img1StrideABS
            img2PosStart = img2PosStart + img2StrideABS
            imgComparedPosStart = imgComparedPosStart + imgComparedArray_strideABS

        Next y

        mySolidBrush.Dispose()
        ' ReleaseHdc has to come before Dispose on the same Graphics object.
        gCompared.ReleaseHdc(hdcCompared)
        gCompared.Dispose()

        Image_PutBytes(imgCompared, imgComparedArray)
        ' The difference layer is drawn over the highlight boxes, so boxes are visible only where
        ' that layer is transparent.
        hlG.DrawImage(imgCompared, 0, 0, newImgWidth, newImgHeight)
        hlG.Dispose()
        imgCompared.Dispose()
        retComparedImage = imgComparedDRAW

        'get Matches Pct
        Dim totalPxCount As Integer = img1DCwidth * img1DCheight
        Dim totalMatchedPxCount As Integer = totalPxCount - imgUnmatchedCount
        ' Ignored pixels and pixels matched within tolerance count as matched in this percentage.
        retMatchedPct = totalMatchedPxCount / totalPxCount * 100
        Return True

    End Function


#Region "BYTES compare"

    ''' <summary>
    ''' Compares compareLength bytes starting at each offset and stops at the first difference. A
    ''' length of zero or less returns True, and a range running past either array's end raises an
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function ArrayB_Compare(ByRef array1Bytes() As Byte, ByVal array1StartPos As Integer, ByRef array2Bytes() As Byte, ByVal array2StartPos As Integer, ByVal compareLength As Integer) As Boolean
        'returns True if matched
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++=
        Dim tempArray1StartPos As Integer = array1StartPos
        Dim tempArray2StartPos As Integer = array2StartPos
        Dim i As Integer

        For i = 0 To compareLength - 1
            If array1Bytes(tempArray1StartPos) <> array2Bytes(tempArray2StartPos) Then
                Return False
            End If

            tempArray1StartPos = tempArray1StartPos + 1
            tempArray2StartPos = tempArray2StartPos + 1
        Next i
        Return True

    End Function

    ''' <summary>
    ''' Arrays of different lengths never match. Arrays shorter than the FW_NORMAL constant are
    ''' compared in a managed loop, and longer ones are handed to memcmp, which returns 0 when all
    ''' bytes are equal.
    ''' </summary>
    Public Function ArrayB_Compare(ByRef array1Bytes() As Byte, ByRef array2Bytes() As Byte) As Boolean
        'returns True if matched
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        If array2Bytes.Length <> array1Bytes.Length Then
            Return False
        Else
            If array1Bytes.Length < FW_NORMAL Then
                Dim i As Integer
                For i = 0 To array1Bytes.Length - 1
                    If array1Bytes(i) <> array2Bytes(i) Then
                        Return False
                    End If
                Next i
                Return True

            Else
                Dim result As Integer = memcmp(array1Bytes, array2Bytes, array1Bytes.Length)
                Return result = 0
            End If
        End If

    End Function

#End Region


    Public Function ImageBytes_Compare_GetComparedImage(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgStrideABS As Integer, ByRef img1Bytes() As Byte, ByRef img2Bytes() As Byte, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal returnNothingIfMatch100pct As Boolean, ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double, Optional ByVal compareWhitePixels As Boolean = True, Optional ByVal compareGrayPixels As Boolean = True, Optional ByVal getPctOnly As Boolean = False) As Boolean
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Return ImageBytes_Compare_GetComparedImage_TEST(imgWidth, imgHeight, imgStrideABS, img1Bytes, img2Bytes, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct, tolerance_XYpixels, tolerance_ColorPct, compareWhitePixels, compareGrayPixels, getPctOnly)
    End Function

    ''' <summary>
    ''' Compares two images given as top-down pixel bytes of imgPixelFormat (3 or 4 bytes per pixel,
    ''' blue first) and returns True when every compared pixel matches. Pixels inside
    ''' rectsIgnoreAreas, pixels within the XY and colour tolerances, and, when not asked for,
    ''' white or grey pixels are not counted. retMatchedPct is the share of matching pixels. Unless
    ''' getPctOnly, retComparedImage shows image 2 with its differences marked on highlight boxes of
    ''' highlightRadiusPixels; it is Nothing for a full match with returnNothingIfMatch100pct.
    ''' </summary>
    Public Function ImageBytes_Compare_GetComparedImage_TEST(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgStrideABS As Integer, ByRef img1Bytes() As Byte, ByRef img2Bytes() As Byte, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Integer, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Integer, ByVal returnNothingIfMatch100pct As Boolean, ByVal tolerance_XYpixels As Integer, ByVal tolerance_ColorPct As Double, Optional ByVal compareWhitePixels As Boolean = True, Optional ByVal compareGrayPixels As Boolean = True, Optional ByVal getPctOnly As Boolean = False) As Boolean
        ' The outputs are reset first, so an early return leaves no image and 0 percent.
        retComparedImage = Nothing
        retMatchedPct = 0
        If imgWidth < 1 OrElse imgHeight < 1 Then Return False

        Dim imgBPP As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        ' 1bpp and 8bpp formats give fewer than three bytes per pixel and are read as three; only
        ' the 32bpp formats give four.
        Dim bytesPerPixel As Integer = imgBPP \ 8
        If bytesPerPixel < 3 Then bytesPerPixel = 3
        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20
        ' Same scaling as in the DC comparison: a tolerance of 5 percent gives 13 on the 0..255
        ' channel scale.
        Dim col_tol As Integer = CInt(tolerance_ColorPct * 256 / 100)

        Dim diffPoints As New List(Of Point)
        Dim pos As Integer
        Dim ig As Integer
        Dim isIgnored As Boolean
        For y As Integer = 0 To imgHeight - 1
            For x As Integer = 0 To imgWidth - 1
                ' Both images must share imgStrideABS and have the same size, since one offset
                ' indexes both buffers.
                pos = y * imgStrideABS + x * bytesPerPixel
                ' Only the three colour bytes are compared, so a difference in the alpha byte
                ' alone counts as a match.
                If img1Bytes(pos) = img2Bytes(pos) AndAlso img1Bytes(pos + 1) = img2Bytes(pos + 1) AndAlso img1Bytes(pos + 2) = img2Bytes(pos + 2) Then Continue For
                isIgnored = False
                If Not compareWhitePixels Then
                    ' With compareWhitePixels off, a pixel is skipped when it is pure white in
                    ' either image.
                    If (img1Bytes(pos) = 255 AndAlso img1Bytes(pos + 1) = 255 AndAlso img1Bytes(pos + 2) = 255) OrElse (img2Bytes(pos) = 255 AndAlso img2Bytes(pos + 1) = 255 AndAlso img2Bytes(pos + 2) = 255) Then isIgnored = True
                End If
                If Not compareGrayPixels Then
                    ' Grey here means three equal colour bytes, so black and white also count as
                    ' grey when compareGrayPixels is off.
                    If (img1Bytes(pos) = img1Bytes(pos + 1) AndAlso img1Bytes(pos + 1) = img1Bytes(pos + 2)) OrElse (img2Bytes(pos) = img2Bytes(pos + 1) AndAlso img2Bytes(pos + 1) = img2Bytes(pos + 2)) Then isIgnored = True
                End If
                For ig = 0 To rectCount - 1
                    If rectsIgnoreAreas(ig).Contains(x, y) Then isIgnored = True : Exit For
                Next
                ' The tolerance search runs only for pixels not already skipped and only when some
                ' tolerance is set.
                If Not isIgnored AndAlso (tolerance_XYpixels > 0 OrElse col_tol > 0) Then
                    If hdc_Compare_GetComparedImage_ComparePixelWithTolerance(img1Bytes, img2Bytes, imgStrideABS, imgStrideABS, x, y, imgWidth, imgHeight, col_tol, tolerance_XYpixels) = 0 Then isIgnored = True
                End If
                If Not isIgnored Then diffPoints.Add(New Point(x, y))
            Next
        Next

        Dim totalPxCount As Integer = imgWidth * imgHeight
        retMatchedPct = (totalPxCount - diffPoints.Count) / totalPxCount * 100
        ' With getPctOnly, no image is built and retComparedImage stays Nothing.
        If getPctOnly Then Return diffPoints.Count = 0
        ' A full match with returnNothingIfMatch100pct returns True with no image; without that
        ' flag a grey copy of image 2 is still produced.
        If diffPoints.Count = 0 AndAlso returnNothingIfMatch100pct Then Return True

        ' image 2 in grey, highlight boxes around each difference, then the differing pixels in
        ' image 2's own colours
        Dim outBytes(imgStrideABS * imgHeight - 1) As Byte
        For y As Integer = 0 To imgHeight - 1
            For x As Integer = 0 To imgWidth - 1
                pos = y * imgStrideABS + x * bytesPerPixel
                ' Every pixel becomes grey taken from image 2's green byte, and a fourth byte,
                ' when present, is set opaque.
                outBytes(pos) = img2Bytes(pos + 1) : outBytes(pos + 1) = img2Bytes(pos + 1) : outBytes(pos + 2) = img2Bytes(pos + 1)
                If bytesPerPixel = 4 Then outBytes(pos + 3) = 255
            Next
        Next
        ' Each difference draws its own full box, so neighbouring differences give overlapping
        ' boxes, and the work grows with the number of differences times the box area.
        For Each diffPt As Point In diffPoints
            ImageBytes_Compare_GetComparedImage_DrawHighlightOnBytes(outBytes, diffPt, bytesPerPixel * 8, imgStrideABS, highlightColor, highlightRadiusPixels)
        Next
        ' The differing pixels are copied back from image 2 after the boxes are drawn, so they
        ' stay visible on top of the highlights.
        For Each diffPt As Point In diffPoints
            pos = diffPt.Y * imgStrideABS + diffPt.X * bytesPerPixel
            Array.Copy(img2Bytes, pos, outBytes, pos, bytesPerPixel)
        Next
        ' Four bytes per pixel produce a 32bpp ARGB bitmap and three produce 24bpp, matching the
        ' layout of outBytes.
        Dim outBmp As New Bitmap(imgWidth, imgHeight, If(bytesPerPixel = 4, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb))
        Image_PutBytes(outBmp, outBytes)
        retComparedImage = outBmp
        ' True means no counted difference remained after ignore areas, skipped colours and
        ' tolerances.
        Return diffPoints.Count = 0
    End Function

    ''' <summary>
    ''' Fills a square of side twice hlRadiusPxls centred on centerPxl, through ImageBytes_DrawRect.
    ''' Because the array is passed ByVal, the caller's array is still shared, so in-place writes
    ''' reach the caller's buffer.
    ''' </summary>
    Public Sub ImageBytes_Compare_GetComparedImage_DrawHighlightOnBytes(ByVal imageBytes() As Byte, ByVal centerPxl As Point, ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal hlColor As Color, ByVal hlRadiusPxls As Integer)

        Dim bytesPerPix As Double = imgBPP / 8.0
        Dim imgWidthBytes As Integer = imgStrideABS / bytesPerPix
        ' Only the left and top edges are clipped here, by shrinking the box; the right and bottom
        ' edges go to ImageBytes_DrawRect unclipped.
        Dim boxHighlight As New Point(centerPxl.X - hlRadiusPxls, centerPxl.Y - hlRadiusPxls)
        Dim boxHighlightSize As New Size(hlRadiusPxls * 2, hlRadiusPxls * 2)


        If boxHighlight.X < 0 Then
            ' Example: centre (5,30) with radius 20 gives a left edge of -15, so the width drops
            ' from 40 to 25 and X becomes 0.
            boxHighlightSize.Width = boxHighlightSize.Width + boxHighlight.X
            boxHighlight.X = 0
        End If
        If boxHighlight.Y < 0 Then
            boxHighlightSize.Height = boxHighlightSize.Height + boxHighlight.Y
            boxHighlight.Y = 0
        End If

        ' VB's RGB packs red in the low byte, then green, then blue, so blue ends up in the
        ' highest of the three bytes.
        Dim iColor As Integer = RGB(hlColor.R, hlColor.G, hlColor.B)
        ImageBytes_DrawRect(imageBytes, boxHighlight.X, boxHighlight.Y, imgBPP, imgStrideABS, iColor, boxHighlightSize.Width, boxHighlightSize.Height)

    End Sub


End Module
