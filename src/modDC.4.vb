Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Partial Module modDC

#Region "Draw Paths"
    ''' <summary>
    ''' PolyBezierTo takes three points per curve (two control points and an end point) and starts
    ''' from the current position, so arrayPosCount should be a multiple of 3.
    ''' </summary>
    Public Sub hDC_Path_PolyBezierTo(ByVal imageDC As IntPtr, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer)

        'draws one or more Bezier curves
        'the endpoint of the last curve serves as the starting point for the next curve

        Dim i As Integer
        Dim bytePoint(0) As Byte
        Call UDT_InitPOINTAPI(bytePoint)
        Dim pointCount As Integer = arrayPosCount              'required
        ' There is one row per point. Each row holds 8 bytes: X, then Y, as 32-bit integers.
        Dim bytePoints(pointCount - 1, 7) As Byte             'array of POINTAPI - udts

        'convert the array of points to an array of bytes
        For i = 0 To pointCount - 1
            Call UDT_SetPOINTAPI(bytePoint, arrayPosX(i), arrayPosY(i))
            Call CopyBytes_FromPointAPItoBytes(bytePoints, i, bytePoint)
        Next i
        Dim draw As Integer
        'draw the figure
        draw = 1
        pointCount = arrayPosCount
        draw = PolyBezierTo_NoUDT(imageDC, bytePoints, pointCount)

    End Sub



    ''' <summary>
    ''' Maps in the order scale, rotate, translate. Example: unit point (1,0) with rx = 10, ry = 5,
    ''' phi = 0 and centre (100,50) becomes (110,50).
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3_MapToEllipse(ByRef curvePt As PointF, rx As Double, ry As Double, cosphi As Double,
                                                                sinphi As Double, centerX As Double, centerY As Double) As PointF
        'transform a point as if it were on a unit circle, so we can map it to the ellipse

        Dim x As Double
        Dim y As Double
        Dim xp As Double
        Dim yp As Double
        x = curvePt.X
        y = curvePt.Y
        x *= rx
        y *= ry
        xp = cosphi * x - sinphi * y
        yp = sinphi * x + cosphi * y
        hDC_Path_ArcToMultipleBezier3_MapToEllipse = New PointF(xp + centerX, yp + centerY)
        Exit Function
    End Function

    ''' <summary>
    ''' Returns one cubic Bezier approximating the unit-circle arc that starts at ang1 and sweeps
    ''' ang2 radians.
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3_ApproxUnitArc(ang1 As Double, ang2 As Double) As Curve3pts

        Dim tmpCurve As Curve3pts
        Dim a As Double


        'If 90 degree circular arc, use a constant

        'but for variable angle, derive the constant
        '           in general, a = 4/3 tan(sweepangle/4) =
        '                   = (1 - cosine(sweepangle/2))/ sine(sweepangle/2)
        '                   = (1 - cosine(cangle/2)) /  (sine(cangle/2)
        '       however that is a lovely simple formula, but did not work!
        '       the tan() version does work

        'just flip the sign, since the constant is used to create a trailing, rather than leading control point
        '   leading control point = pt1 + the constant*vector{-sin(ang1),cos(ang1}
        '   trailing control point = pt2 - the constant*vector{-sin(ang2),cos(ang2}
        a = 0.551915024494      'see above for derivation of this constant
        If Math.Abs(Math.Abs(ang2) - Tau / 4.0) > 0.0000001 Then a = 4.0 / 3.0 * Math.Tan(Math.Abs(ang2) / 4.0)
        ' a is the constant for a 90° segment, and other segment lengths step 6 produces use
        ' 4/3·tan(sweep/4). Its sign follows the sweep, so a negative sweep offsets the control points
        ' along the opposite tangent.
        If ang2 < 0 Then a *= -1

        'compute a Bezier estimate for the arc on a unit circle
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim x3 As Double
        Dim y3 As Double
        x1 = Math.Cos(ang1)
        y1 = Math.Sin(ang1)
        x2 = Math.Cos(ang1 + ang2)
        y2 = Math.Sin(ang1 + ang2)
        ' Control point 1 is start + a·(−sin ang1, cos ang1), the tangent at the start. Example
        ' with ang1 = 0, ang2 = π/2: pt1 = (1, 0.5519), pt2 = (0.5519, 1), pt3 = (0, 1).
        x3 = x1 - y1 * a
        y3 = y1 + x1 * a
        'control point 1
        tmpCurve.pt1 = New PointF(CSng(x3), CSng(y3))
        'control point 2
        x3 = x2 + y2 * a
        y3 = y2 - x2 * a
        tmpCurve.pt2 = New PointF(CSng(x3), CSng(y3))
        'final point
        x3 = x2
        y3 = y2
        tmpCurve.pt3 = New PointF(CSng(x3), CSng(y3))

        ' The start point is not stored. It is the current point, or the previous curve's pt3.
        Return tmpCurve

    End Function

    Private Function hDC_Path_ArcToMultipleBezier3_VectorAngle(ux As Double, uy As Double, vx As Double, vy As Double) As Double

        Dim ta As Double
        Dim tb As Double
        Dim tc As Double
        Dim td As Double
        'Computes the signed angle between two unit vectors, but subject to error condition
        '   and floating-point error which can push the result magnitude slightly above Pi.
        Dim sign As Double
        sign = 1
        ' Acos only yields [0, π], so the sign of the cross product's z component supplies the
        ' direction.
        If (ux * vy) - (uy * vx) < 0 Then sign = -1
        ta = Math.Sqrt(ux * ux + uy * uy)
        tb = Math.Sqrt(ux * ux + uy * uy)
        tc = (ux * vx) + (uy * vy)
        ' Rounding can push this cosine slightly outside [-1, 1], and Acos would then return NaN,
        ' so it is clamped.
        td = tc / (ta * tb)
        'error condition
        If td > 1 Then td = 1
        If td < -1 Then td = -1
        'returns angle in radians
        Return sign * Math.Acos(td)

    End Function

    Private Sub hDC_Path_ArcToMultipleBezier3_GetArcCenter(
        px As Double, py As Double, cx As Double, cy As Double, rx As Double, ry As Double,
        largeArcFlag As Integer,
        sweepFlag As Integer,
        sinphi As Double,
        cosphi As Double,
        pxp As Double,
        pyp As Double,
        ByRef retCenterX As Double, ByRef retCenterY As Double,
        ByRef retAng1 As Double, ByRef retAng2 As Double)

        Dim rxsq As Double
        Dim rysq As Double
        Dim pxpsq As Double
        Dim pypsq As Double

        Dim radicant As Double
        radicant = 0.0#


        'step 1 of the algorithm is already calculated before calling this sub, giving pxp and pyp
        'create the radical (inside the sqrt)
        '       according to flowchart F.6.5.2 of the svg 1.1 spec
        rxsq = rx ^ 2
        rysq = ry ^ 2
        pxpsq = pxp ^ 2
        pypsq = pyp ^ 2

        ' This is the numerator of the SVG centre formula, rx²·ry² − rx²·y'² − ry²·x'². When the
        ' caller has just scaled the radii up to span the endpoints, rounding can push it slightly
        ' below zero. Clamping it to 0 stops Sqrt from returning NaN and puts the centre on the
        ' chord midpoint.
        radicant = rxsq * rysq - rxsq * pypsq - rysq * pxpsq
        If radicant < 0 Then radicant = 0
        ' The denominator is zero only when pxp and pyp are both 0, and the caller returns before
        ' calling here in that case.
        radicant /= (rxsq * pypsq) + (rysq * pxpsq)
        'take the sqrt
        If largeArcFlag = sweepFlag Then
            radicant = Math.Sqrt(radicant) * -1
        Else
            radicant = Math.Sqrt(radicant)
        End If

        'calculate the transformed coords (still in prime (trans) coord system)
        Dim cxp As Double
        Dim cyp As Double
        ' This centre is still in the rotated (prime) frame. It is rotated back by phi and shifted
        ' by the endpoint midpoint below.
        cxp = radicant * rx / ry * pyp
        cyp = radicant * -ry / rx * pxp

        'translate back to get the center coords
        Dim cx2 As Double
        Dim cy2 As Double
        cx2 = cosphi * cxp - sinphi * cyp + (px + cx) / 2.0
        cy2 = sinphi * cxp + cosphi * cyp + (py + cy) / 2.0

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'calculate the two angles of the ellipse

        'step 4: equation of figure 5.1 for the angle start
        'step 5: equation of figure 5.2 for the sweep angle

        'vector 1
        Dim v1x As Double
        Dim v1y As Double
        v1x = (pxp - cxp) / rx
        v1y = (pyp - cyp) / ry
        'vector2
        Dim v2x As Double
        Dim v2y As Double
        v2x = (-pxp - cxp) / rx
        v2y = (-pyp - cyp) / ry
        'compute the angle start
        Dim angStartRads As Double
        ' The start angle is measured from the +x axis of the unit frame. By v1, (px,py) is
        ' treated as the arc's start point and (cx,cy) as its end.
        angStartRads = hDC_Path_ArcToMultipleBezier3_VectorAngle(1, 0, v1x, v1y)
        'compute the angle sweep
        Dim angSweepRads As Double
        angSweepRads = hDC_Path_ArcToMultipleBezier3_VectorAngle(v1x, v1y, v2x, v2y)
        'adjust, depending on sweep flag
        '   if 0 then the angle is negative, but if the difference > 0 then subtract 360
        If sweepFlag = 0 And angSweepRads > 0 Then angSweepRads -= Tau
        If sweepFlag = 1 And angSweepRads < 0 Then angSweepRads += Tau

        'done, return values
        retCenterX = cx2
        retCenterY = cy2
        retAng1 = angStartRads
        retAng2 = angSweepRads

    End Sub

    ''' <summary>
    ''' Flattens an angle arc through a scratch surface and returns its points. The scratch surface
    ''' is destroyed before returning, after the points have been copied.
    ''' </summary>
    Public Function hDC_Path_AngleArcToMultiplePoints(ByVal centerX1 As Integer, ByVal centerY1 As Integer, ByVal arcRadius As Integer, ByVal startAngle As Single, ByVal sweepAngle As Single) As Point()

        'flattens an angle arc and returns an array of points

        Dim hImageDC As IntPtr
        Dim ptArray() As Point = New Point(0) {}
        Dim numPoints As Integer
        Dim point As Integer

        'create a tempo DC
        ' make it slightly larger to avoid rounding error
        hImageDC = hDC_Create(centerX1 + (arcRadius * 3), centerY1 + (arcRadius * 3), 1, RGB(255, 255, 255), True)

        'draw to the tempo DC
        Call hDC_Path_MoveTo(hImageDC, 0, 0)
        Call hDC_Path_AngleArcTo(hImageDC, centerX1, centerY1, arcRadius, startAngle, sweepAngle)

        'get the points
        Call hDC_Path_FlattenAndGetPoints(hImageDC, ptArray, numPoints)

        'convert the points
        Dim imgPoints(numPoints - 1 - 1) As Point
        ' Index 0 holds the first flattened point, which comes from the move before the arc, and
        ' it is skipped. The result therefore holds numPoints − 1 points.
        For point = 1 To numPoints - 1
            imgPoints(point - 1) = ptArray(point)
        Next point

        'clean up
        Call hDC_Destroy(hImageDC)

        'return
        hDC_Path_AngleArcToMultiplePoints = imgPoints

    End Function

    ''' <summary>
    ''' pt1 and pt2 are control points and pt3 is the end point. The start comes from the preceding
    ''' point.
    ''' </summary>
    Private Structure Curve3pts
        Dim pt1 As PointF
        Dim pt2 As PointF
        Dim pt3 As PointF
    End Structure

    ''' <summary>
    ''' Converts an arc between two endpoints into cubic Beziers in drawing order. xAxisRotation is
    ''' in degrees and is converted to radians with Tau/360.
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3(px As Double, py As Double, cx As Double, cy As Double, rx As Double, ry As Double, Optional xAxisRotation As Double = 0, Optional largeArcFlag As Integer = 0, Optional sweepFlag As Integer = 0) As Curve3pts()

        'Return the array of points which stand in for cubic Bezier curves
        'implements the approximate circle method - which is basically "pulling out the sides of a square towards a circle"


        'step 1: all of this work is already done before this is called

        'step 2: compute new coordinates
        Dim sinphi As Double
        Dim cosphi As Double
        Dim pxp As Double
        Dim pyp As Double
        sinphi = Math.Sin(xAxisRotation * Tau / 360)
        cosphi = Math.Cos(xAxisRotation * Tau / 360)
        ' This is half the endpoint difference, rotated by −phi. Example: with phi = 0, start
        ' (0,0) and end (10,0), the result is pxp = −5 and pyp = 0.
        pxp = (cosphi * (px - cx)) / 2.0 + (sinphi * (py - cy)) / 2.0
        pyp = (-sinphi * (px - cx)) / 2.0 + (cosphi * (py - cy)) / 2.0

        'if the current point is the same as the ending point (error condition)
        '   or rx/ry is zero (not likely)
        '   no curve is calculated
        Dim retarray() As Curve3pts = New Curve3pts(0) {}
        Dim currCurve As Integer


        'reordered to return a point array

        currCurve = 0
        ' On this early exit the caller gets a one-element array holding an all-zero curve, so the
        ' result length is 1, not 0.
        If (pxp = 0 And pyp = 0) Or (rx = 0 Or ry = 0) Then Return retarray

        'step 3: ensure radii are large enough (and positive)
        rx = Math.Abs(rx)
        ry = Math.Abs(ry)
        Dim radiicord As Double
        ' This is the SVG radii check, λ = x'²/rx² + y'²/ry². Above 1, no ellipse with these radii
        ' reaches both endpoints, so both radii grow by √λ. Example: endpoints (0,0) and (10,0)
        ' with rx = ry = 2 give pxp = −5, λ = 6.25, and both radii become 5, exactly half the
        ' chord.
        radiicord = pxp ^ 2.0 / rx ^ 2.0 + pyp ^ 2.0 / ry ^ 2.0
        If radiicord > 1 Then
            rx *= Math.Sqrt(radiicord)
            ry *= Math.Sqrt(radiicord)
        End If


        'step 4: find the approximate arc center
        '       also compute the start and angle sweep, needed for later calculations
        'calculate the center
        Dim cxCenter As Double
        Dim cyCenter As Double
        Dim angStart As Double
        Dim angSweep As Double
        Call hDC_Path_ArcToMultipleBezier3_GetArcCenter(px, py, cx, cy, rx, ry, largeArcFlag, sweepFlag, sinphi, cosphi, pxp, pyp, cxCenter, cyCenter, angStart, angSweep)


        'step 6: divide the sweep angle into less-than 90 degree portions
        '       and create the start and end angles for them
        Dim abssweep As Double
        Dim numSegments As Double
        Dim endAngle As Double
        Dim path As Integer

        ' This is the sweep in quarter turns. Example: 200° gives 2.22, which becomes 3 segments
        ' of 66.7° each, so no segment exceeds 90°.
        abssweep = Math.Abs(angSweep) / (Tau / 4.0)
        ' Without this snap, a 90° sweep that came out a hair above 1 through rounding would be
        ' split into two segments.
        If Math.Abs(1.0 - abssweep) < 0.0000001 Then abssweep = 1.0
        ' There is always at least one segment, even when the sweep is 0.
        numSegments = Math.Max(Math.Ceiling(abssweep), 1.0)
        angSweep /= numSegments

        'C is current curve on the path
        'path is current segment, broken into fractions of circle
        For path = 0 To CInt(numSegments) - 1
            ' The array grows by one on each pass, so its final length equals numSegments.
            ReDim Preserve retarray(0 To currCurve)
            retarray(currCurve) = hDC_Path_ArcToMultipleBezier3_ApproxUnitArc(angStart, angSweep)
            ' Each segment starts where the previous one ended, so the curves chain end to start.
            angStart += angSweep
            currCurve += 1
        Next path

        'step 7: map to the ellipse and create the final array of curves

        Dim mappedCurve As Curve3pts
        Dim mappedPtF1 As PointF
        Dim mappedPtF2 As PointF
        Dim mappedPtF3 As PointF

        'now translate and rotate the points, final conversion
        For path = 0 To currCurve - 1
            ' The points are mapped in place from the unit circle to the rotated, translated
            ' ellipse.
            mappedPtF1 = hDC_Path_ArcToMultipleBezier3_MapToEllipse(retarray(path).pt1, rx, ry, cosphi, sinphi, cxCenter, cyCenter)
            mappedPtF2 = hDC_Path_ArcToMultipleBezier3_MapToEllipse(retarray(path).pt2, rx, ry, cosphi, sinphi, cxCenter, cyCenter)
            mappedPtF3 = hDC_Path_ArcToMultipleBezier3_MapToEllipse(retarray(path).pt3, rx, ry, cosphi, sinphi, cxCenter, cyCenter)
            retarray(path).pt1 = mappedPtF1
            retarray(path).pt2 = mappedPtF2
            retarray(path).pt3 = mappedPtF3
        Next path

        Return retarray

    End Function

    ''' <summary>
    ''' The corners may come in either order. The brush stays owned by the caller and is not deleted
    ''' here.
    ''' </summary>
    Public Sub hDC_DrawRect_WithBrush(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal hBrush As IntPtr)

        'draws a filled rectangle to the device context with the specified brush

        Dim swap As Integer
        Dim bytRect(0) As Byte
        Dim hRectBrush As IntPtr

        'swap the corner point values if necessary
        If X2 < X1 Then
            swap = X1
            X1 = X2
            X2 = swap
        End If
        If Y2 < Y1 Then
            swap = Y1
            Y1 = Y2
            Y2 = swap
        End If

        'fill the rectangle
        Call UDT_InitRECT(bytRect)
        ' FillRect excludes the right and bottom edges, so the +1 makes X2 and Y2 inclusive: X1 =
        ' 0 with X2 = 9 fills 10 pixels.
        Call UDT_SetRECT(bytRect, X1, Y1, X2 + 1, Y2 + 1)
        Call FillRect_NoUDT(imageDC, bytRect, hBrush)

    End Sub

    Public Sub hDC_DrawRect(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal rectColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        'draws a filled rectangle to the device context with the specified color

        Dim bytRect(0) As Byte
        Dim hRectBrush As IntPtr
        Dim swap As Integer

        'swap the corner point values if necessary
        If X2 < X1 Then
            swap = X1
            X1 = X2
            X2 = swap
        End If
        If Y2 < Y1 Then
            swap = Y1
            Y1 = Y2
            Y2 = swap
        End If

        If Not DrawTransparent Then
            'fill the specified rectangle
            Call UDT_InitRECT(bytRect)
            Call UDT_SetRECT(bytRect, X1, Y1, X2 + 1, Y2 + 1)
            hRectBrush = CreateSolidBrush(rectColor)
            Call FillRect_NoUDT(imageDC, bytRect, hRectBrush)
            ' FillRect takes the brush directly without selecting it, so it can be deleted
            ' straight away.
            Call DeleteObject(hRectBrush)

        Else 'If DrawTransparent Then
            Dim stretchWidth As Integer = (((X2 - X1) + 1) * FW_THIN)
            Dim stretchHeight As Integer = (((Y2 - Y1) + 1) * FW_THIN)
            Dim tempDC1 As IntPtr = hDC_Create(2, 2, 24, rectColor, True)
            ' A one-pixel source is stretched over the inclusive rectangle. For example, X1 = 10
            ' and X2 = 19 give a width of 10.
            Call StretchBlt(imageDC, X1, Y1, (X2 - X1) + 1, (Y2 - Y1) + 1, tempDC1, 0, 0, 1, 1, SRCCOPY)
            Call hDC_Destroy(tempDC1)

        End If

    End Sub

    Public Sub hDC_DrawCircle_WithBrushAndPen(ByVal imageDC As IntPtr, ByVal hBrush As IntPtr, ByVal hPen As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal circleRadius As Integer)

        'draws a filled circle to the device context with the specified brush and pen

        Dim hPenOrg As IntPtr
        Dim hBrushOrg As IntPtr
        Dim lngReturnValue As Integer

        'draw the specified ellipse
        hBrushOrg = SelectObject(imageDC, hBrush)
        hPenOrg = SelectObject(imageDC, hPen)
        X1 += 1     'offset one pixel to the right to match hDC_DrawLine (or it's displayed 1 pixel to the left)
        Y1 += 1     'offset one pixel down to match hDC_DrawLine (or it's displayed 1 pixel above)
        ' After the offset the bounding box spans twice the radius. Radius 5 at (20,20) gives
        ' (16,16)–(26,26).
        lngReturnValue = Ellipse(imageDC, X1 - circleRadius, Y1 - circleRadius, X1 + circleRadius, Y1 + circleRadius)
        Call SelectObject(imageDC, hBrushOrg)
        Call SelectObject(imageDC, hPenOrg)

    End Sub


    Public Sub hDC_DrawCircle(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal circleRadius As Integer, ByVal circleColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        'draws a filled circle to the device context with the specified color

        Dim hBrush As IntPtr
        Dim hPen As IntPtr
        Dim lngReturnValue As Integer
        Dim hPenOrg As IntPtr
        Dim hBrushOrg As IntPtr

        'create the brush, select the brush into the device context
        hBrush = hBrush_CreateSolidBrush(circleColor)
        ' The pen has the same colour as the brush, so the outline matches the fill.
        hPen = hPen_CreateSolidPen(1, circleColor)
        hBrushOrg = SelectObject(imageDC, hBrush)
        hPenOrg = SelectObject(imageDC, hPen)

        'draw the specified ellipse
        X1 += 1     'offset one pixel to the right to match hDC_DrawLine (or it's displayed 1 pixel to the left)
        Y1 += 1     'offset one pixel down to match hDC_DrawLine (or it's displayed 1 pixel above)
        lngReturnValue = Ellipse(imageDC, X1 - circleRadius, Y1 - circleRadius, X1 + circleRadius, Y1 + circleRadius)

        'de-select the brush (reselect the original brush), then delete
        Call SelectObject(imageDC, hBrushOrg)
        Call SelectObject(imageDC, hPenOrg)
        Call hBrush_Destroy(hBrush)
        Call hPen_Destroy(hPen)

    End Sub

    Public Sub hDC_DrawArc(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal arcRadius As Integer, ByVal startAngle As Single, ByVal sweepAngle As Single, ByVal hPen As IntPtr, ByVal hBrush As IntPtr)

        'draws an angle arc to the device context with the specified brush

        Dim hPenOrg As IntPtr
        Dim hBrushOrg As IntPtr

        'select the brush and pen into the device context
        hBrushOrg = SelectObject(imageDC, hBrush)
        hPenOrg = SelectObject(imageDC, hPen)

        'draw the specified figure to the selected dc
        Call AngleArc(imageDC, X1, Y1, arcRadius, startAngle, sweepAngle)

        'de-select the brush (reselect the original brush)
        Call SelectObject(imageDC, hBrushOrg)
        Call SelectObject(imageDC, hPenOrg)

    End Sub

    Public Sub hDC_DrawEllipseEX(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal hPen As IntPtr, ByVal hBrush As IntPtr)

        'draws a filled ellipse by using the specified brush & pen

        Dim hPenOrg As IntPtr
        Dim hBrushOrg As IntPtr

        'select the brush and pen into the device context
        hBrushOrg = SelectObject(imageDC, hBrush)
        hPenOrg = SelectObject(imageDC, hPen)

        'draw the specified figure to the selected dc
        Call Ellipse(imageDC, X1, Y1, X2, Y2)

        'de-select the brush (reselect the original brush)
        Call SelectObject(imageDC, hBrushOrg)
        Call SelectObject(imageDC, hPenOrg)

    End Sub

    Public Sub hDC_DrawEllipse(ByVal imageDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal ellipseColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        'draws a filled ellipse with the specified color

        Dim hBrush As IntPtr
        Dim hBrushOrg As IntPtr

        'create the brush, select the brush into the device context
        hBrush = hBrush_CreateSolidBrush(ellipseColor)
        ' Only the brush is replaced, so the outline uses whichever pen the context already holds.
        hBrushOrg = SelectObject(imageDC, hBrush)

        'draw the specified ellipse
        Call Ellipse(imageDC, X1, Y1, X2, Y2)

        'de-select the brush (reselect the original brush), then delete
        Call SelectObject(imageDC, hBrushOrg)
        Call hBrush_Destroy(hBrush)

    End Sub


#End Region

#Region "Utility Modules : Set Values"

    ''' <summary>
    ''' The field offsets follow BITMAPINFOHEADER: width 4, height 8, planes 12, bit count 14,
    ''' compression 16, image size 20, X and Y resolution 24 and 28, colours used 32. biSizeImage is
    ''' taken ByRef but never written.
    ''' </summary>
    Private Sub UDT_SetBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Integer, ByVal biHeight As Integer, ByVal biPlanes As Short, ByVal biBitCount As Short, ByVal biCompression As Integer, ByRef biSizeImage As Integer, ByVal biPelsPerMeterX As Integer, ByVal biPelsPerMeterY As Integer)

        'for true color bitmaps
        'initialize, then assign values to a pseudo UDT (a bytes array)
        Dim bytes4(3) As Byte
        Dim bytes2(1) As Byte
        Call UDT_InitBITMAPINFO_NoColorTable(udtBytes)

        'biWidth (long - 32 bit integer; 4 bytes)
        bytes4 = BitConverter.GetBytes(biWidth)
        Array.Copy(bytes4, 0, udtBytes, 4, 4)
        'biHeight
        bytes4 = BitConverter.GetBytes(biHeight)
        Array.Copy(bytes4, 0, udtBytes, 8, 4)
        'biPlanes (short - 16 bit integer; 2 bytes)
        bytes2 = BitConverter.GetBytes(biPlanes)
        Array.Copy(bytes2, 0, udtBytes, 12, 2)
        'biBitCount
        bytes2 = BitConverter.GetBytes(biBitCount)
        Array.Copy(bytes2, 0, udtBytes, 14, 2)
        'biCompression
        bytes4 = BitConverter.GetBytes(biCompression)
        Array.Copy(bytes4, 0, udtBytes, 16, 4)
        'biSizeImage
        bytes4 = BitConverter.GetBytes(biSizeImage)
        Array.Copy(bytes4, 0, udtBytes, 20, 4)
        'biPelsPerMeterX
        bytes4 = BitConverter.GetBytes(biPelsPerMeterX)
        Array.Copy(bytes4, 0, udtBytes, 24, 4)
        'biPelsPerMeterY
        bytes4 = BitConverter.GetBytes(biPelsPerMeterY)
        Array.Copy(bytes4, 0, udtBytes, 28, 4)

        'biClrUsed
        bytes4 = BitConverter.GetBytes(0)
        ' A colours-used value of 0 means no colour table. Byte 36 is left as initialised.
        Array.Copy(bytes4, 0, udtBytes, 32, 4)

    End Sub

    Private Sub UDT_SetBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Integer, ByVal biHeight As Integer, ByVal biPlanes As Short, ByVal biBitCount As Short, ByVal biCompression As Integer, ByRef biSizeImage As Integer, ByVal biPelsPerMeterX As Integer, ByVal biPelsPerMeterY As Integer, ByVal numColors As Integer, ByRef imgColorTable() As Integer)

        'for bitmaps with a color table
        'initialize, then assign values to a pseudo UDT (a bytes array)
        Dim bytes4(3) As Byte
        Dim bytes2(1) As Byte
        Dim R, G, B As Integer
        ' After initialising, every depth except 24 has its height forced negative, which makes
        ' the DIB top-down. 24-bit keeps the caller's sign.
        Call UDT_InitBITMAPINFO_WithColorTable(udtBytes, numColors)

        'correct for highest bit -> top-bottom DIB
        If biBitCount <> 24 Then biHeight = Math.Abs(biHeight) * -1

        'biSize (long - 32 bit integer; 4 bytes)
        bytes4 = BitConverter.GetBytes(40)
        Array.Copy(bytes4, 0, udtBytes, 0, 4)
        'biWidth (long - 32 bit integer; 4 bytes)
        bytes4 = BitConverter.GetBytes(biWidth)
        Array.Copy(bytes4, 0, udtBytes, 4, 4)
        'biHeight
        bytes4 = BitConverter.GetBytes(biHeight)
        Array.Copy(bytes4, 0, udtBytes, 8, 4)
        'biPlanes (short - 16 bit integer; 2 bytes)
        bytes2 = BitConverter.GetBytes(biPlanes)
        Array.Copy(bytes2, 0, udtBytes, 12, 2)
        'biBitCount
        bytes2 = BitConverter.GetBytes(biBitCount)
        Array.Copy(bytes2, 0, udtBytes, 14, 2)
        'biCompression
        bytes4 = BitConverter.GetBytes(biCompression)
        Array.Copy(bytes4, 0, udtBytes, 16, 4)
        'biSizeImage
        bytes4 = BitConverter.GetBytes(biSizeImage)
        Array.Copy(bytes4, 0, udtBytes, 20, 4)
        'biPelsPerMeterX
        bytes4 = BitConverter.GetBytes(biPelsPerMeterX)
        Array.Copy(bytes4, 0, udtBytes, 24, 4)
        'biPelsPerMeterY
        bytes4 = BitConverter.GetBytes(biPelsPerMeterY)
        Array.Copy(bytes4, 0, udtBytes, 28, 4)

        'biClrUsed
        bytes4 = BitConverter.GetBytes(numColors)
        ' numColors must not exceed imgColorTable's length or the table size the init allocated.
        Array.Copy(bytes4, 0, udtBytes, 32, 4)
        'biClrImportant
        bytes4 = BitConverter.GetBytes(numColors)
        Array.Copy(bytes4, 0, udtBytes, 36, 4)

        'create the color table
        Dim color As Integer
        For color = 0 To numColors - 1
            'extract the R-G-B values from a long
            Color_Long_2_RGB(imgColorTable(color), R, G, B)
            'now copy the new color to the RGB_QUAD structure
            udtBytes((40 + (color * 4)) + 0) = CByte(B)
            udtBytes((40 + (color * 4)) + 1) = CByte(G)
            udtBytes((40 + (color * 4)) + 2) = CByte(R)
        Next

    End Sub

    Private Sub UDT_SetLOGPALETTE(ByRef udtBytes() As Byte, ByVal colortableEntryCount As Short, ByVal palVersion As Short, ByRef imgColorTable() As Integer)

        'for LOGPALETTE
        'initialize, then assign values to a pseudo UDT (a bytes array)
        Dim bytes As Byte() = New Byte(1) {}
        Dim R, G, B As Integer
        Call UDT_InitLOGPALETTE(udtBytes, colortableEntryCount)

        'first define the header
        'palVersion (short; 2 bytes)
        bytes = BitConverter.GetBytes(palVersion)
        ' The header is 4 bytes, version then entry count. Each entry is 4 bytes starting at byte
        ' 4.
        Array.Copy(bytes, 0, udtBytes, 0, 2)

        'palNumEntries (short; 2 bytes)
        bytes = BitConverter.GetBytes(colortableEntryCount)
        Array.Copy(bytes, 0, udtBytes, 2, 2)

        'create the color table
        Dim color As Integer
        For color = 0 To colortableEntryCount - 1
            'extract the R-G-B values from a long
            Color_Long_2_RGB(imgColorTable(color), R, G, B)
            'now copy the new color to the RGB_QUAD structure
            udtBytes((4 + (color * 4)) + 0) = CByte(R)
            udtBytes((4 + (color * 4)) + 1) = CByte(G)
            udtBytes((4 + (color * 4)) + 2) = CByte(B)
        Next

    End Sub

    ''' <summary>
    ''' Layout: left, top, right and bottom at offsets 0, 4, 8 and 12. The array needs at least 16
    ''' bytes.
    ''' </summary>
    Private Sub UDT_SetRECT(ByRef udtBytes() As Byte, ByVal udtLeft As Integer, ByVal udtTop As Integer, ByVal udtRight As Integer, ByVal udtBottom As Integer)

        Dim bytes4(3) As Byte
        'left; the longs
        bytes4 = BitConverter.GetBytes(udtLeft)
        Array.Copy(bytes4, 0, udtBytes, 0, 4)
        'top
        bytes4 = BitConverter.GetBytes(udtTop)
        Array.Copy(bytes4, 0, udtBytes, 4, 4)
        'right
        bytes4 = BitConverter.GetBytes(udtRight)
        Array.Copy(bytes4, 0, udtBytes, 8, 4)
        'bottom
        bytes4 = BitConverter.GetBytes(udtBottom)
        Array.Copy(bytes4, 0, udtBytes, 12, 4)

    End Sub

    ''' <summary>
    ''' Layout: X at offset 0 and Y at offset 4, in 8 bytes.
    ''' </summary>
    Private Sub UDT_SetPOINTAPI(ByRef udtBytes() As Byte, ByVal udtX As Integer, ByVal udtY As Integer)

        Dim bytes4(3) As Byte
        'X; the longs
        bytes4 = BitConverter.GetBytes(udtX)
        Array.Copy(bytes4, 0, udtBytes, 0, 4)
        'Y
        bytes4 = BitConverter.GetBytes(udtY)
        Array.Copy(bytes4, 0, udtBytes, 4, 4)

    End Sub

    Private Sub UDT_SetDEVMODE(ByRef udtBytes() As Byte, ByVal udtBitsPerPixel As Integer)

        Dim bytes4(3) As Byte
        ' the total size = DEVMODE_UDTsize
        '   we are only changing number of colors, the following is most useful
        'dmBitsPerPel [int; 4 bytes]
        bytes4 = BitConverter.GetBytes(udtBitsPerPixel)
        ' Only the 4 bytes at NUMRESERVED change. Every other field keeps its value.
        Array.Copy(bytes4, 0, udtBytes, NUMRESERVED, 4)

    End Sub

#End Region

#Region "Process Images"

#Region "Process Images : Utilities"

#Region "Process Images : Utilities : Fonts + Pens + Rotation Setup"

    ''' <summary>
    ''' The name comparison is exact and case-sensitive, and the result defaults to False. Names
    ''' longer than 31 characters never match, because hFont_Create truncates them.
    ''' </summary>
    Public Function hDC_FontExists(ByVal hDC As IntPtr, ByVal fontName As String) As Boolean

        Dim hFont As IntPtr
        Dim bytLF(0) As Byte
        Dim lngRes As Integer
        Dim srvFontName As String
        Dim ignoreRotationDegrees As Integer
        Dim ignoreWeight As Integer
        Dim ignoreItalic As Boolean

        'create the font (it takes longer to lookup all installed fonts)
        '   actually 21 milliseconds to look them up vs. under a millisecond to create this font
        hFont = hFont_Create(fontName, 8, False, False, False, False, 0)

        'get the info pointed to by the handle data
        Call UDT_InitLOGFONT(bytLF)
        ' The temporary font is deleted only after its LOGFONT has been copied into bytLF.
        lngRes = GetObject_NoUDT(hFont, LOGFONT_UDTsize, bytLF)

        'destroy the temporary font
        Call hFont_Destroy(hFont)

        'parse the information
        srvFontName = ""
        ignoreRotationDegrees = 0
        ignoreWeight = 0
        ignoreItalic = False
        Call UDT_GetLOGFONT_Info(bytLF, srvFontName, ignoreRotationDegrees, ignoreWeight, ignoreItalic)

        'if the fonts match, return True
        If srvFontName = fontName Then hDC_FontExists = True

    End Function

    ''' <summary>
    ''' The caller owns the returned handle. Release it with hFont_Destroy once it is no longer
    ''' selected into a device context.
    ''' </summary>
    Public Function hFont_Create(ByVal ttfName As String, ByVal ttfSize As Integer, ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean, ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean, ByVal ttfRotationDegrees As Integer) As IntPtr

        ' A LOGFONT face name holds 32 characters including the terminating null.
        If Len(ttfName) > 31 Then
            ttfName = Left$(ttfName, 31)
        End If

        'set the true type font (TTF) attributes
        Dim tHeight As Integer
        Dim tWidth As Integer
        Dim tEsc As Integer
        Dim tOrientation As Integer
        Dim tWeight As Integer
        Dim tItalic As Boolean
        Dim tUline As Boolean
        Dim tStrikeThrough As Boolean
        Dim tCharSet As Integer
        Dim tOutputPrecision As Integer
        Dim tClipPrecision As Integer
        Dim tQuality As Integer
        Dim tPitchAndFamily As Integer
        Dim tFontName As String

        'set the true type font (TTF) attributes
        tHeight = ttfSize
        'set ttf bold
        If ttfBold Then tWeight = FW_BOLD Else tWeight = FW_NORMAL
        tWidth = 0                          'let the font mapper choose the width
        ' Escapement and orientation are in tenths of a degree, so 90 becomes 900. Both are set
        ' equal.
        tEsc = ttfRotationDegrees * 10      'escapement, in tenths of degrees
        tOrientation = ttfRotationDegrees * 10      'orientation, in tenths of degrees
        tItalic = ttfItalic
        tUline = ttfULine
        tStrikeThrough = ttfStrike
        'char, precision, ...
        tCharSet = 1
        tOutputPrecision = 0
        tClipPrecision = 0
        tQuality = 0
        tPitchAndFamily = 0
        'the ttf name
        tFontName = ttfName & vbNullChar

        'now create the font (return the handle to the font)
        Return CreateFont(tHeight, tWidth, tEsc, tOrientation, tWeight, tItalic, tUline, tStrikeThrough, tCharSet, tOutputPrecision, tClipPrecision, tQuality, tPitchAndFamily, tFontName)

    End Function

    Public Sub hFont_Destroy(ByRef hfont As IntPtr)

        Dim propertyIsCleared As Int32
        ' Because the handle is passed ByRef, it is zeroed here, and a repeated call does nothing.
        If hfont = IntPtr.Zero Then Exit Sub
        propertyIsCleared = DeleteObject(hfont)
        hfont = IntPtr.Zero

    End Sub

    Public Sub hPen_Destroy(ByRef hPen As IntPtr)

        Dim propertyIsCleared As Int32
        If hPen = IntPtr.Zero Then Exit Sub
        propertyIsCleared = DeleteObject(hPen)
        hPen = IntPtr.Zero

    End Sub

#End Region

#Region "Process Images: Utilities : Set Values"

    ''' <summary>
    ''' Layout: B is loByte bits 0–4, G is loByte bits 5–7 plus hiByte bits 0–1, and R is hiByte
    ''' bits 2–7. Each value is multiplied by 8, so 31 becomes 248. Example: lo = 31, hi = 124 gives
    ''' (248, 0, 248).
    ''' </summary>
    Public Sub Color_RGB15_2_RGB(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Integer, ByRef Gvalue As Integer, ByRef Bvalue As Integer)

        'a general formula, assumming values in range [0..31]
        'converts a byte pair [lo..hi] from RGB 15 to RGB Triple

        Dim coefG1, coefG2, coefG3 As Integer

        'R = B1 * 4/32
        'G = (((B2 * 4 + (B1 - B1 mod 32) / 32) mod 8) * 8/256)
        'B = B1 mod 32 * 8/256

        Bvalue = (loByte And 31)
        Rvalue = ((hiByte And 252) \ 4)
        ' This is loByte bits 5–7, the low three bits of G.
        coefG1 = (loByte - Bvalue) \ 32
        coefG2 = (hiByte And 3)
        Gvalue = (coefG2 * 8) + coefG1
        Bvalue = Bvalue * 8
        Gvalue = Gvalue * 8
        Rvalue = Rvalue * 8

    End Sub

    Public Sub Color_RGB15_2_RGB_Byte(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Byte, ByRef Gvalue As Byte, ByRef Bvalue As Byte)

        'a general formula, assumming values in range [0..31]
        'converts a byte pair [lo..hi] from RGB 15 to RGB Triple

        Dim coefG1, coefG2, coefG3 As Integer

        'R = B1 * 4/32
        'G = (((B2 * 4 + (B1 - B1 mod 32) / 32) mod 8) * 8/256)
        'B = B1 mod 32 * 8/256

        Bvalue = CByte(loByte And 31)
        Rvalue = CByte((hiByte And 252) \ 4)
        coefG1 = CByte(loByte - Bvalue) \ 32
        coefG2 = (hiByte And 3)
        Gvalue = CByte((coefG2 * 8) + coefG1)
        ' 8.2258064516129 is 255/31, so 31 maps to 255 rather than 248. CByte rounds to the
        ' nearest value, so 16 becomes 132. Bit 7 of hiByte must be clear. Otherwise R exceeds 31
        ' and CByte overflows.
        Bvalue = CByte(Bvalue * 8.2258064516129)
        Gvalue = CByte(Gvalue * 8.2258064516129)
        Rvalue = CByte(Rvalue * 8.2258064516129)

    End Sub

    ''' <summary>
    ''' Examples: RGB(255,0,0) gives (0, 1, 1), and RGB(0,0,255) gives (240, 1, 1).
    ''' </summary>
    Public Sub Color_RGB_2_HSV(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer, ByRef Hvalue As Double, ByRef sValue As Double, ByRef vValue As Double)

        'converts input RGB triplet R,G,B to H,S,V triplet

        'input RGB values double precision [0.0,255.0]
        'output values: Hue[0..360],Sat[0.0..1.0],Val[0.0..1.0]

        Dim rr, gg, Bb As Double
        Dim Vmax, Vmin, diff As Double

        'scale to [0.0,1.0]
        rr = Rvalue / 255.0#
        gg = Gvalue / 255.0#
        Bb = Bvalue / 255.0#

        'calculate the min and max of the RGB components
        Vmin = 255.0#
        Vmax = 0.0#
        diff = 0.0#
        If rr < Vmin Then Vmin = rr
        If rr > Vmax Then Vmax = rr
        If gg < Vmin Then Vmin = gg
        If gg > Vmax Then Vmax = gg
        If Bb < Vmin Then Vmin = Bb
        If Bb > Vmax Then Vmax = Bb
        'calculate the HSV Value component which is the max val
        vValue = Vmax                   'value range [0.0,1.0]
        'calculate the difference between max and min contribution
        diff = Vmax - Vmin

        'calc HSV Saturation component
        If (Vmax = 0.0#) Then
            'set S component to zero when V is very near zero
            Hvalue = -1.0#
            ' For black, Hvalue is −1, which marks an undefined hue. Test for it before using the
            ' hue as an angle.
            sValue = 0.0#

        Else
            'calculate the Saturation component
            sValue = (diff / Vmax)      'value range [0.0,1.0]

            'calculate the Hue component
            If (rr = Vmax) Then
                ' If several components tie for the maximum, the red branch wins. When R = G = B
                ' and they are nonzero, diff is 0 and this division yields NaN, which is replaced
                ' by the −1 undefined-hue marker below.
                Hvalue = (gg - Bb) / diff                          'sets Hue range [-1.0 - 1.0]
            ElseIf (gg = Vmax) Then
                Hvalue = (2.0# + ((Bb - rr) / diff))
            Else
                Hvalue = (4.0# + ((rr - gg) / diff))
            End If

            Hvalue = (Hvalue * 60.0#)       'set Hue range [-60 - 360]
            ' Example: RGB(255,0,255) gives −1, then −60, then 300. Pure blue gives 4, then 240.
            If (Hvalue < 0.0#) Then Hvalue = (Hvalue + 360.0#)        'correct range wrap-around
            If (diff = 0.0#) Then Hvalue = -1.0#
        End If

    End Sub

#End Region

#Region "Process Images: Utilities :  Get Values"

    ''' <summary>
    ''' The mask is DIB_TwoPowers(theBitNumber). theBitNumber is passed ByRef but never written.
    ''' </summary>
    Private Function INT32_GetBitAsBOOL(ByVal theNumber As Integer, ByRef theBitNumber As Integer) As Boolean

        Dim theBit As Integer
        theBit = theNumber And CInt(DIB_TwoPowers(theBitNumber))
        If (theBit = 0) Then
            INT32_GetBitAsBOOL = False
        Else
            INT32_GetBitAsBOOL = True
        End If

    End Function

    Private Sub UDT_GetLOGFONT_Info(ByRef udtBytes() As Byte, ByRef lfName As String, ByRef retHeight As Integer, ByRef retWeight As Integer, ByRef retItalic As Boolean)

        Dim i As Integer
        'extract, parse
        retHeight = UDT_4BytesToLONG(udtBytes(0), udtBytes(1), udtBytes(2), udtBytes(3), 32, False)
        retWeight = UDT_4BytesToLONG(udtBytes(16), udtBytes(17), udtBytes(18), udtBytes(19), 32, False)
        If udtBytes(20) = vbFalse Then retItalic = False Else retItalic = True
        'extract the font name
        lfName = ""
        For i = 0 To 32 - 1
            'get and skip the NULLs
            If udtBytes(CURVECAPS + i) = 0 Then Exit For
            lfName = lfName & Chr(udtBytes(CURVECAPS + i))
        Next

    End Sub

    Private Function BYTE_GetBitAsBOOL(ByVal theNumber As Byte, ByRef theBitNumber As Integer) As Boolean

        Dim theBit As Byte
        theBit = theNumber And CByte(DIB_TwoPowers(theBitNumber))
        If (theBit = 0) Then
            BYTE_GetBitAsBOOL = False
        Else
            BYTE_GetBitAsBOOL = True
        End If

    End Function

    Private Sub INT32_SetBitAsBOOL(ByRef theNumber As Integer, ByRef theBitNumber As Integer, ByVal theBitValue As Boolean)

        If (theBitValue = True) Then
            theNumber = theNumber Or CInt(DIB_TwoPowers(theBitNumber))
        Else
            ' −1 Xor mask keeps every bit except the masked one, so only that bit is cleared.
            theNumber = theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber)))
        End If

    End Sub

    Private Sub BYTE_SetBitAsBOOL(ByRef theNumber As Byte, ByRef theBitNumber As Integer, ByVal theBitValue As Boolean)

        If (theBitValue = True) Then
            theNumber = theNumber Or CByte(DIB_TwoPowers(theBitNumber))
        Else
            ' 255 Xor mask does the same thing for a byte.
            theNumber = theNumber And (255 Xor CByte(DIB_TwoPowers(theBitNumber)))
        End If

    End Sub

    Private Sub INT32_SetBitAsINT32(ByRef theNumber As Integer, ByRef theBitNumber As Integer, ByVal theBitValue As Integer)

        If (theBitValue <> 0) Then
            theNumber = theNumber Or CInt(DIB_TwoPowers(theBitNumber))
        Else
            theNumber = theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber)))
        End If

    End Sub

    Private Function INT32_GetBitAsINT32(ByVal theNumber As Integer, ByRef theBitNumber As Integer) As Integer

        If ((theNumber And CInt(DIB_TwoPowers(theBitNumber))) <> 0) Then
            INT32_GetBitAsINT32 = 1

        Else
            INT32_GetBitAsINT32 = 0

        End If

    End Function

    Private Sub INT32_ShiftBitsLeft(ByRef theNumber As Integer)

        Dim bitIsSet As Boolean
        ' Visual Basic integer arithmetic is overflow-checked by default, so plain doubling is
        ' done only below DIB_TwoPowers(30). The else branch masks before doubling.
        If theNumber < DIB_TwoPowers(30) Then
            theNumber = theNumber * 2
        Else
            'keep the lower bits, shift left 1 bit, then set the high bit
            theNumber = theNumber And CInt(DIB_TwoPowers(30) - 1)
            theNumber = (theNumber * 2) Or CInt(DIB_TwoPowers(31))
        End If

    End Sub

    Private Sub INT32_ShiftBitsRight(ByRef theNumber As Integer)

        ' For negative numbers Mod is negative, so this rounds toward zero. For example, −3
        ' becomes −1, where an arithmetic shift right by 1 gives −2.
        Dim bitIsSet As Boolean

        '(n - (n mod 2 ^X)) / 2^x = N right shift X bit
        theNumber = (theNumber - (theNumber Mod 2)) \ 2

    End Sub

    ''' <summary>
    ''' The rotation is normalised into 0..359 first. Values other than 0, 90, 180 and 270 match no
    ''' case and leave every output unchanged. So does anything below −360: −450 becomes −90, and
    ''' −90 Mod 360 stays −90.
    ''' </summary>
    Private Sub Rotation_GetDrawingSpecs(ByVal imgRotation As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef Xstart As Integer, ByRef Ystart As Integer, ByRef XdotInc As Integer, ByRef YdotInc As Integer, ByRef XlineInc As Integer, ByRef YlineInc As Integer)

        'used to draw to internal buffer as if the drawing was subject to a rotation

        'typically used to draw photo objects when using rotated photo coordinate systems (CCW only)
        '   all rotated objects are drawn relative to the root coordinate system
        '   if any object has a rotated parent, then it is also drawn rotated
        '   rotations are additive (ie, the rotation of this object is 90+ the parent rotation)
        '   points must be converted using the height/width for the specified rotation angle
        '   also, the lines are drawn in the opposite direction= from BR to TL

        'IBM rotates objects in a Counter-Clockwise (CCW) direction (cw shown for reference only)

        'input: rotation degrees=[0, 90, 180, 270] [in CW, same as CCW,
        '       use height and width as normally stored on image
        'returns: Xstart and Ystart = starting position
        '         Xinc and Yinc = the x and y increment values
        ' all must be set before before drawing operations begin
        If (imgRotation < 0) Then imgRotation = imgRotation + 360
        imgRotation = imgRotation Mod 360

        'valuues are in CW to match printed image on AFP viewers
        Select Case imgRotation
            Case 0  'No Rotation ( zeroInc = 0 )
                'start point: TL
                Xstart = 0                          'points move left to right
                Ystart = 0                          '          top to bottom
                XdotInc = 1                         'increments in dot dimension
                YdotInc = 0                         '               line dimension
                ' The line increment cancels the dot increments of one line. With width 100, X
                ' reaches 100 after a line, −100 brings it back to 0, and Y moves down by 1.
                XlineInc = -imgWidth                'move the start of the current line
                YlineInc = 1                        'to the start of the next line

            Case 90 'Rotation = 90 degrees CCW ( 3 * 90 )
                'start point: TR
                Xstart = imgHeight - 1              'points move top to bottom
                Ystart = 0                          '          right to left
                XdotInc = 0                         'increments in dot dimension
                YdotInc = 1                         '               line dimension
                XlineInc = -1                       'move the start of the current line
                YlineInc = -imgWidth                'to the start of the next line

            Case 180    'Rotation = 180 degrees CCW ( 2 *90 )
                'start point: BR
                Xstart = imgWidth - 1               'points move right to left
                Ystart = imgHeight - 1              '          bottom to top
                XdotInc = -1                        'increments in dot dimension
                YdotInc = 0                         '               line dimension
                XlineInc = imgWidth                 'move the start of the current line
                YlineInc = -1                       'to the start of the next line

            Case 270    'Rotation = 270 degrees CCW ( 1 * 90 )
                'start point: BL
                Xstart = 0                          'points move bottom to top
                Ystart = imgWidth - 1               '          left to right
                XdotInc = 0                         'increments in dot dimension
                YdotInc = -1                        '               line dimension
                XlineInc = 1                        'move the start of the current line
                YlineInc = imgWidth                 'to the start of the next line

        End Select


    End Sub

    ''' <summary>
    ''' This is the same table as Rotation_GetDrawingSpecs with the 90 and 270 cases swapped. The 0
    ''' and 180 cases are identical in both.
    ''' </summary>
    Private Sub Rotation_GetDrawingSpecs_CCW(ByVal imgRotation As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef Xstart As Integer, ByRef Ystart As Integer, ByRef XdotInc As Integer, ByRef YdotInc As Integer, ByRef XlineInc As Integer, ByRef YlineInc As Integer)

        'used to draw to internal buffer as if the drawing was subject to a rotation

        'typically used to draw photo objects when using rotated photo coordinate systems (CCW only)
        '   all rotated objects are drawn relative to the root coordinate system
        '   if any object has a rotated parent, then it is also drawn rotated
        '   rotations are additive (ie, the rotation of this object is 90+ the parent rotation)
        '   points must be converted using the height/width for the specified rotation angle
        '   also, the lines are drawn in the opposite direction= from BR to TL

        'IBM rotates objects in a Counter-Clockwise (CCW) direction (cw shown for reference only)

        'input: rotation degrees=[0, 90, 180, 270] [in CCW values,
        '       use height and width as normally stored on image
        'returns: Xstart and Ystart = starting position
        '         Xinc and Yinc = the x and y increment values
        ' all must be set before before drawing operations begin
        If (imgRotation < 0) Then imgRotation = imgRotation + 360
        imgRotation = imgRotation Mod 360

        Select Case imgRotation
            Case 0  'No Rotation ( zeroInc = 0 )
                'start point: TL
                Xstart = 0                          'points move left to right
                Ystart = 0                          '          top to bottom
                XdotInc = 1                         'increments in dot dimension
                YdotInc = 0                         '               line dimension
                XlineInc = -imgWidth                'move the start of the current line
                YlineInc = 1                        'to the start of the next line

            Case 90 'Rotation = 90 degrees CCW ( 3 * 90 )(or 270 degrees CW)
                'start point: BL
                Xstart = 0                          'points move bottom to top
                Ystart = imgWidth - 1               '          left to right
                XdotInc = 0                         'increments in dot dimension
                YdotInc = -1                        '               line dimension
                XlineInc = 1                        'move the start of the current line
                YlineInc = imgWidth                 'to the start of the next line

            Case 180    'Rotation = 180 degrees CCW ( 2 *90 )
                'start point: BR
                Xstart = imgWidth - 1               'points move right to left
                Ystart = imgHeight - 1              '          bottom to top
                XdotInc = -1                        'increments in dot dimension
                YdotInc = 0                         '               line dimension
                XlineInc = imgWidth                 'move the start of the current line
                YlineInc = -1                       'to the start of the next line

            Case 270    'Rotation = 270 degrees CCW ( 1 * 90 ) (or 90 degrees CW)
                'start point: TR
                Xstart = imgHeight - 1              'points move top to bottom
                Ystart = 0                          '          right to left
                XdotInc = 0                         'increments in dot dimension
                YdotInc = 1                         '               line dimension
                XlineInc = -1                       'move the start of the current line
                YlineInc = -imgWidth                'to the start of the next line

        End Select


    End Sub

    Public Sub hDC_SetStretchToGray(ByVal imageDC As IntPtr, Optional ByVal StretchToGray As Boolean = True)

        Dim bytePoint(0) As Byte
        Call UDT_InitPOINTAPI(bytePoint)

        'turn this on when using "half-toning"
        'half tones add detail (without changing resolution) to the image as compared to black and white only
        If StretchToGray = True Then
            ' After switching to HALFTONE, GDI requires the brush origin to be reset. bytePoint
            ' receives the previous origin.
            Call SetStretchBltMode(imageDC, STRETCH_HALFTONE)
            Call SetBrushOrgEx_NoUDT(imageDC, 0, 0, bytePoint)
        Else
            ' COLORONCOLOR is the same value as STRETCH_DELETESCANS.
            Call SetStretchBltMode(imageDC, COLORONCOLOR)
        End If

    End Sub


    ''' <summary>
    ''' ReDim replaces the caller's array with a new zero-filled one, and the old contents are
    ''' discarded.
    ''' </summary>
    Private Sub UDT_InitPOINTAPI(ByRef udtBytes() As Byte)

        'initialize a udt to empty zero values
        '   the udt is an eight byte array

        ReDim udtBytes(POINTAPI_UDTsize - 1)

    End Sub

    Private Sub UDT_InitSIZE(ByRef udtBytes() As Byte)

        'initialize a udt to empty zero values
        '   the udt is an eight byte array

        ReDim udtBytes(SIZE_UDTsize - 1)

    End Sub

    Private Sub UDT_InitRECT(ByRef udtBytes() As Byte)

        'initialize a udt to empty zero values
        '   the udt is a sixteen byte array

        ReDim udtBytes(RECT_UDTsize - 1)


    End Sub

    Private Sub UDT_InitDEVMODE(ByRef udtBytes() As Byte)

        'initialize a udt to empty zero values
        ReDim udtBytes(DEVMODE_UDTsize - 1)

    End Sub

#End Region

#Region "Process Images : Create"

#Region "Process Images : Create : Patterns"

    ''' <summary>
    ''' In the colour table, index 0 is white and index 1 is patForeColor, so 1-bits in the pattern
    ''' draw in the fore colour.
    ''' </summary>
    Public Function hBrush_CreatePatternBrush_1bit(ByVal patternStr As String, ByVal patWidth As Integer, ByVal patHeight As Integer, ByVal patForeColor As Integer, ByRef retDC As IntPtr) As IntPtr

        'This function returns a device-dependend bitmap1bit pattern brush

        'create a pattern DC
        Dim patternDC As IntPtr
        Dim ptrnColors(1) As Integer
        ptrnColors(0) = RGB(255, 255, 255)
        ptrnColors(1) = patForeColor
        'create a pattern DC
        patternDC = hDC_Create_WithColorTable(patWidth, patHeight, 1, ptrnColors, RGB(255, 255, 255))
        'draw the pattern to DC
        Call hDC_DrawImageDataS_Raster_BitString(patternDC, patternStr, patWidth, patHeight, 1, 0, 0, 0, ptrnColors, 0, RGB(255, 255, 255), False, True)

        'create the hBitmap with the pattern
        Dim patternBmp As IntPtr
        ' The brush is built from this DC's bitmap. The DC is handed back through retDC rather
        ' than destroyed here, so releasing it is left to the caller along with the brush.
        patternBmp = hDC_GetHBitMap(patternDC)
        'create and return the patter brush
        Dim patternBrush As IntPtr
        patternBrush = CreatePatternBrush(patternBmp)
        'return reference to pattern DC
        retDC = patternDC

        'return the pattern brush
        hBrush_CreatePatternBrush_1bit = patternBrush

    End Function

#End Region

#End Region

#End Region

#End Region

End Module
