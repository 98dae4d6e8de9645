' The renderer's parts that load under Mono: the bar code bounds (modBarcodes) and modDC.
Imports System.Collections.Generic
Imports System.Drawing

Public Class RenderTests

    <Fact>
    Public Sub BarCodeBounds_SpanAllBars_AndEmptyListIsZero()
        Dim bars As New List(Of RectangleF) From {New RectangleF(10, 5, 2, 30), New RectangleF(-4, 8, 3, 40), New RectangleF(20, 2, 1.5F, 20)}
        Dim pMin As PointF, pMax As PointF
        modBarcodes.BarCode_Rectangles_GetBounds(bars, pMin, pMax)
        Assert.Equal(New PointF(-4, 2), pMin)
        Assert.Equal(New PointF(21.5F, 48), pMax)

        modBarcodes.BarCode_Rectangles_GetBounds(New List(Of RectangleF), pMin, pMax)
        Assert.Equal(PointF.Empty, pMin)
        Assert.Equal(PointF.Empty, pMax)
    End Sub

    ' ---- modDC: geometry, black-and-white conversion, images decoded onto a memory DC ----

    <Fact>
    Public Sub RotatePointAroundPoint_PositiveClockwiseOrNot_OnYDownAxes()
        Dim x As Double, y As Double
        modDC.Rotation_RotatePointAroundPoint(110, 50, 90, x, y, 100, 50, True)
        Assert.Equal(100, x, 6) : Assert.Equal(60, y, 6)
        modDC.Rotation_RotatePointAroundPoint(110, 50, 90, x, y, 100, 50, False)
        Assert.Equal(100, x, 6) : Assert.Equal(40, y, 6)
        ' a bar rotated as a rectangle keeps its first corner as origin, so the size turns negative
        Dim r As RectangleF
        modDC.Rotation_RotateRectAroundPoint(New RectangleF(0, 0, 10, 2), 90, r, 0, 0, True)
        Assert.Equal(New RectangleF(0, 0, -2, 10), r)
    End Sub

    <Fact>
    Public Sub CoordinateTranslate_MapsWindowRangeToPixels_ReversedAndOffset()
        ' GOCA window -500..500 onto 0..100 pixels, and a y axis that runs upward
        Assert.Equal(75, modDC.Coordinate_Translate(250, -500, 500, 0, 100, 0))
        Assert.Equal(25, modDC.Coordinate_Translate(250, 500, -500, 0, 100, 0))
        Assert.Equal(85, modDC.Coordinate_Translate(250, -500, 500, 0, 100, 10))
        ' back from pixels onto a window whose top (500) is above its bottom (-500)
        Assert.Equal(0, modDC.Coordinate_Translate(50, 0, 101, 500, -500, 0))
    End Sub

    Private Shared Function GrayBitmap(levels As Byte(), w As Integer, h As Integer) As Bitmap
        ' one grey level per row
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format24bppRgb)
        For y = 0 To h - 1
            For x = 0 To w - 1
                bmp.SetPixel(x, y, Color.FromArgb(levels(y), levels(y), levels(y)))
            Next
        Next
        bmp.SetResolution(240, 240)
        Return bmp
    End Function

    <Fact>
    Public Sub BlackAndWhite1bit_KeepsBlackAndWhite_HalftonesGrey()
        Dim out As Image = Nothing
        Using bmp = GrayBitmap({0, 255, 128, 128, 128, 128}, 12, 6)
            modDC.Image_24bit_ToBlackAndWhite1bit(bmp, out)
        End Using
        Using bw = CType(out, Bitmap)
            Assert.Equal(Imaging.PixelFormat.Format1bppIndexed, bw.PixelFormat)
            Assert.Equal(240.0F, bw.HorizontalResolution)
            Dim whiteCount = 0
            For x = 0 To 11
                Assert.Equal(Color.Black.ToArgb, bw.GetPixel(x, 0).ToArgb)
                Assert.Equal(Color.White.ToArgb, bw.GetPixel(x, 1).ToArgb)
                For y = 2 To 5
                    If bw.GetPixel(x, y).ToArgb = Color.White.ToArgb Then whiteCount += 1
                Next
            Next
            ' mid grey over whole 4x4 dither cells: half the pixels white
            Assert.Equal(24, whiteCount)
        End Using

        ' 8-bit pixels packed to 1 bit, 10 x 2: each row from a new byte, or row after row
        Dim px As Byte() = {255, 0, 255, 0, 255, 0, 255, 0, 255, 255, 0, 0, 0, 0, 0, 0, 0, 0, 0, 255}
        Dim packed = CType(px.Clone(), Byte())
        modDC.ArrayB_8bitTo1bit(packed, 10, 2)
        Assert.Equal(New Byte() {&HAA, &HC0, 0, &H40}, packed)
        packed = CType(px.Clone(), Byte())
        modDC.ArrayB_8bitTo1bit(packed, 10, 2, 127, False)
        Assert.Equal(New Byte() {&HAA, &HC0, &H10}, packed)
    End Sub

    <Fact>
    Public Sub BlackAndWhite24bit_ThresholdsLuminance()
        Dim out As Image = Nothing
        Using bmp = GrayBitmap({127, 128}, 3, 2)
            modDC.Image_24bit_ToBlackAndWhite24bit(bmp, out, 128)
        End Using
        Using bw = CType(out, Bitmap)
            Assert.Equal(Imaging.PixelFormat.Format24bppRgb, bw.PixelFormat)
            Assert.Equal(Color.Black.ToArgb, bw.GetPixel(1, 0).ToArgb)
            Assert.Equal(Color.White.ToArgb, bw.GetPixel(1, 1).ToArgb)
        End Using
    End Sub

    ' The DC's pixels as text rows, "#" for black and "." for white.
    Private Shared Function DCrows(dc As IntPtr, w As Integer, h As Integer) As String()
        Dim rows(h - 1) As String
        For y = 0 To h - 1
            For x = 0 To w - 1
                rows(y) &= If(modDC.hDC_GetPixel(dc, x, y) = 0, "#", ".")
            Next
        Next
        Return rows
    End Function

    <Fact>
    Public Sub Group4_DecodesHorizontalAndVerticalModes_ToPixels()
        ' row 0: horizontal mode, white run 2 (0111) and black run 3 (10), then V0 to the end;
        ' row 1: V0 three times under the row above; then the end-of-block code
        Dim g4 = ArrayB_FromBitString("001 0111 10 1  1 1 1  000000000001 000000000001")
        Dim dc = modDC.hDC_Create(8, 3, 24, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Group4_NEW(dc, g4, 8, 3, 0, 0, 0, False, True, 0, False)
        Assert.Equal({"..###...", "..###...", "........"}, DCrows(dc, 8, 3))
        modDC.hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub Group4_PassMode_AndBitsReadRightToLeft()
        ' row 0 black 1..2 (horizontal: white 1 = 000111, black 2 = 11; V0); row 1 black 5..6: pass
        ' (0001) over the run above, VL3 (0000010), VL1 (010), V0. Each byte's bits are written
        ' reversed (fill order 2).
        Dim bits = "001 000111 11 1" & " 0001 0000010 010 1" & " 000000000001 000000000001"
        Dim msbFirst = ArrayB_FromBitString(bits)
        Dim lsbFirst(msbFirst.Length - 1) As Byte
        For i = 0 To msbFirst.Length - 1
            For b = 0 To 7
                If (msbFirst(i) And (1 << b)) <> 0 Then lsbFirst(i) = lsbFirst(i) Or CByte(128 >> b)
            Next
        Next
        Dim dc = modDC.hDC_Create(8, 2, 24, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Group4_NEW(dc, lsbFirst, 8, 2, 0, 0, 0, False, True, 0, True)
        Assert.Equal({".##.....", ".....##."}, DCrows(dc, 8, 2))
        modDC.hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub Raster_1bitRowsPaddedToByte_DrawnRotated()
        ' 3x2 raster, rows padded to 8 bits: 101 / 011
        Dim raster As Byte() = {&HA0, &H60}
        Dim colors = {RGB(255, 255, 255), 0}
        Dim dc = modDC.hDC_Create(3, 3, 24, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Raster(dc, raster, 2, 3, 2, 1, 0, 0, 0, colors, 8, RGB(255, 255, 255), False)
        Assert.Equal({"#.#", ".##", "..."}, DCrows(dc, 3, 3))
        modDC.hDC_Destroy(dc)
        ' turned 90 degrees clockwise the 3x2 raster stands 2 wide and 3 high
        dc = modDC.hDC_Create(3, 3, 24, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Raster(dc, raster, 2, 3, 2, 1, 0, 0, 90, colors, 8, RGB(255, 255, 255), False)
        Assert.Equal({".#.", "#..", "##."}, DCrows(dc, 3, 3))
        modDC.hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub Raster_ResumesOnSameDC_WhereThePreviousRowsEnded()
        ' two calls of one row each, as GOCA image data comes; the second goes on at row 1
        Dim colors = {RGB(255, 255, 255), 0}
        Dim dc = modDC.hDC_Create(4, 2, 24, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Raster(dc, {&H80}, 1, 4, 2, 1, 0, 0, 0, colors, 0, RGB(255, 255, 255), True)
        modDC.hDC_DrawImageBytes_Raster(dc, {&H10}, 1, 4, 2, 1, 0, 0, 0, colors, 0, RGB(255, 255, 255), True)
        Assert.Equal({"#...", "...#"}, DCrows(dc, 4, 2))
        modDC.hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub RL4_RunsAlternateFromWhite_AndAFullRowMovesOn()
        ' row 0: white 2 (0001), black 3 (0010), white 3 (0010); row 1: white 1 (0000), black 7 (0110)
        Dim rl4 = ArrayB_FromBitString("0001 0010 0010  0000 0110 0000")
        Dim dc = modDC.hDC_Create(8, 2, 24, RGB(255, 255, 255), True)
        Dim rl4Data As String = ""
        For Each b In rl4
            rl4Data &= Chr(b)
        Next
        modDC.hDC_DrawImageDataS_RL4(dc, rl4Data, 8, 2, 0, 0, 0, False, 0, False)
        Assert.Equal({"..###...", ".#######"}, DCrows(dc, 8, 2))
        modDC.hDC_Destroy(dc)
    End Sub

End Class
