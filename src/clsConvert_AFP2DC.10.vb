' Provides barcode helpers for the AFP converter: two lookups that translate between Data Matrix
' data-codeword counts and symbol dimensions, a Code 39 renderer that draws bars as rectangles on
' a device context, a Data Matrix renderer that draws a DataMatrix.net bitmap, and a second Data
' Matrix routine that builds codewords and runs them through finite-field helpers. The drawing
' routines share one parameter list. Physical sizes arrive in inches and are multiplied by the DPI
' to get pixels. Sentinel values (65535, or 255 for module width) are replaced by defaults. Each
' routine reports the drawn extent through retWidth and retHeight so the caller can place the
' result.
Imports System
Imports System.Math
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports DataMatrix.net

Partial Class clsConvert_AFP2DC
    Implements IDisposable

#Region "Barcode Resources"
#Region "GeneralCode"
    ''' <summary>
    ''' Picks the smallest square symbol in the ladder whose data capacity is at least numCodeWords,
    ''' writes its side length into both ByRef outputs and returns it as "WxH". For example, 20
    ''' codewords exceeds 18 but fits 22, so the result is 20 and "20x20".
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetAutoSize(numCodeWords As Integer, ByRef AutoSize_X As Integer, ByRef AutoSize_Y As Integer) As String
        ' Zero codewords gives 0 for both outputs, so the result is "0x0".
        If numCodeWords = 0 Then
            AutoSize_X = 0
            AutoSize_Y = 0
        Else
            ' Above 1558 no branch matches, so AutoSize_X and AutoSize_Y keep whatever values the
            ' caller passed in, and those values are returned.
            If numCodeWords <= 3 Then
                AutoSize_X = 10
                AutoSize_Y = 10
            ElseIf numCodeWords <= 5 Then
                AutoSize_X = 12
                AutoSize_Y = 12
            ElseIf numCodeWords <= 8 Then
                AutoSize_X = 14
                AutoSize_Y = 14
            ElseIf numCodeWords <= 12 Then
                AutoSize_X = 16
                AutoSize_Y = 16
            ElseIf numCodeWords <= 18 Then
                AutoSize_X = 18
                AutoSize_Y = 18
            ElseIf numCodeWords <= 22 Then
                AutoSize_X = 20
                AutoSize_Y = 20
            ElseIf numCodeWords <= 30 Then
                AutoSize_X = 22
                AutoSize_Y = 22
            ElseIf numCodeWords <= 36 Then
                AutoSize_X = 24
                AutoSize_Y = 24
            ElseIf numCodeWords <= 44 Then
                AutoSize_X = 26
                AutoSize_Y = 26
            ElseIf numCodeWords <= 62 Then
                AutoSize_X = 32
                AutoSize_Y = 32
            ElseIf numCodeWords <= 86 Then
                AutoSize_X = 36
                AutoSize_Y = 36
            ElseIf numCodeWords <= 114 Then
                AutoSize_X = 40
                AutoSize_Y = 40
            ElseIf numCodeWords <= 144 Then
                AutoSize_X = 44
                AutoSize_Y = 44
            ElseIf numCodeWords <= 174 Then
                AutoSize_X = 48
                AutoSize_Y = 48
            ElseIf numCodeWords <= 204 Then
                AutoSize_X = 52
                AutoSize_Y = 52
            ElseIf numCodeWords <= 280 Then
                AutoSize_X = 64
                AutoSize_Y = 64
            ElseIf numCodeWords <= 368 Then
                AutoSize_X = 72
                AutoSize_Y = 72
            ElseIf numCodeWords <= 456 Then
                AutoSize_X = 80
                AutoSize_Y = 80
            ElseIf numCodeWords <= 576 Then
                AutoSize_X = 88
                AutoSize_Y = 88
            ElseIf numCodeWords <= 696 Then
                AutoSize_X = 96
                AutoSize_Y = 96
            ElseIf numCodeWords <= 816 Then
                AutoSize_X = 104
                AutoSize_Y = 104
            ElseIf numCodeWords <= 1050 Then
                AutoSize_X = 120
                AutoSize_Y = 120
            ElseIf numCodeWords <= 1304 Then
                AutoSize_X = 132
                AutoSize_Y = 132
            ElseIf numCodeWords <= 1558 Then
                AutoSize_X = 144
                AutoSize_Y = 144
            End If
        End If
        ' The "WxH" text has the same form as the keys in
        ' AFP2DC_DrawBBC_DataMatrix_GetDataCodeWordCount, so the two functions can round-trip a
        ' square size.
        Return AutoSize_X & "x" & AutoSize_Y
    End Function
    ''' <summary>
    ''' Reverse lookup from a "WxH" box size to its data-codeword capacity. It includes the six
    ''' rectangular sizes that the auto-size ladder never produces, for example "36x16" gives 32. An
    ''' unlisted string falls through the Select and returns 0.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetDataCodeWordCount(boxSize As String) As Integer
        Dim retCount As Integer
        Select Case boxSize
            Case "10x10"
                retCount = 3
            Case "12x12"
                retCount = 5
            Case "14x14"
                retCount = 8
            Case "16x16"
                retCount = 12
            Case "18x18"
                retCount = 18
            Case "20x20"
                retCount = 22
            Case "22x22"
                retCount = 30
            Case "24x24"
                retCount = 36
            Case "26x26"
                retCount = 44
            Case "32x32"
                retCount = 62
            Case "36x36"
                retCount = 86
            Case "40x40"
                retCount = 114
            Case "44x44"
                retCount = 144
            Case "48x48"
                retCount = 174
            Case "52x52"
                retCount = 204
            Case "64x64"
                retCount = 280
            Case "72x72"
                retCount = 368
            Case "80x80"
                retCount = 456
            Case "88x88"
                retCount = 576
            Case "96x96"
                retCount = 696
            Case "104x104"
                retCount = 816
            Case "120x120"
                retCount = 1050
            Case "132x132"
                retCount = 1304
            Case "144x144"
                retCount = 1558
            Case "18x8"
                retCount = 5
            Case "32x8"
                retCount = 10
            Case "26x12"
                retCount = 16
            Case "36x12"
                retCount = 22
            Case "36x16"
                retCount = 32
            Case "48x16"
                retCount = 49
        End Select
        Return retCount
    End Function
    ''' <summary>
    ''' Draws a Code 39 symbol at (bddXpos, bddYpos) and returns its pixel width and height. Each
    ''' character becomes a 12-digit pattern. The characters are joined with single-space gaps,
    ''' wrapped in start/stop patterns, and walked digit by digit, so each bar becomes one filled
    ''' rectangle.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code39(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)
        ' 65535 in the height fields selects a 0.3 inch bar height with a multiplier of 1, and
        ' 65535 in the ratio selects 2.25.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' A module width of 255 ends up as 0.013 inch.
        If bddModuleWidth_Inches = 255 Then
            bddModuleWidth_Inches = (1 / bddDPIx) * 6 / 2
            bddModuleWidth_Inches = 0.013
        End If
        ' Inches become whole pixels. At 300 DPI the defaults give a height of CInt(90) = 90, a
        ' narrow module of CInt(3.9) = 4 and a wide module of CInt(8.775) = 9.
        Dim mElementHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim mModuleWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim mModuleWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        ' The table is indexed by character code. In each pattern a 1 is a bar module and a 0 is a
        ' space module, and the drawing loop reads "11" as a wide bar and "00" as a wide space.
        Dim barcodes(0 To 255) As String
        barcodes(32) = "100110101101" ' Blank
        barcodes(36) = "100100100101" ' $
        barcodes(37) = "101001001001" ' %
        barcodes(42) = "100101101101" ' *
        barcodes(43) = "100101001001" ' +
        barcodes(45) = "100101011011" ' -
        barcodes(46) = "110010101101" ' .
        barcodes(47) = "100100101001" ' /
        barcodes(48) = "101001101101" ' 0
        barcodes(49) = "110100101011" ' 1
        barcodes(50) = "101100101011" ' 2
        barcodes(51) = "110110010101" ' 3
        barcodes(52) = "101001101011" ' 4
        barcodes(53) = "110100110101" ' 5
        barcodes(54) = "101100110101" ' 6
        barcodes(55) = "101001011011" ' 7
        barcodes(56) = "110100101101" ' 8
        barcodes(57) = "101100101101" ' 9
        barcodes(65) = "110101001011" ' A
        barcodes(66) = "101101001011" ' B
        barcodes(67) = "110110100101" ' C
        barcodes(68) = "101011001011" ' D
        barcodes(69) = "110101100101" ' E
        barcodes(70) = "101101100101" ' F
        barcodes(71) = "101010011011" ' G
        barcodes(72) = "110101001101" ' H
        barcodes(73) = "101101001101" ' I
        barcodes(74) = "101011001101" ' J
        barcodes(75) = "110101010011" ' K
        barcodes(76) = "101101010011" ' L
        barcodes(77) = "110110101001" ' M
        barcodes(78) = "101011010011" ' N
        barcodes(79) = "110101101001" ' O
        barcodes(80) = "101101101001" ' P
        barcodes(81) = "101010110011" ' Q
        barcodes(82) = "110101011001" ' R
        barcodes(83) = "101101011001" ' S
        barcodes(84) = "101011011001" ' T
        barcodes(85) = "110010101011" ' U
        barcodes(86) = "100110101011" ' V
        barcodes(87) = "110011010101" ' W
        barcodes(88) = "100101101011" ' X
        barcodes(89) = "110010110101" ' Y
        barcodes(90) = "100110110101" ' Z

        Dim pos1 As Integer
        Dim tempVal As String = ""
        Dim checkDigit As String = ""
        ' Modifier 2 asks the check-digit helper for a check pattern, which is appended after the
        ' data below. Other modifier values add none.
        If bddModifier = 2 Then
            AFP2DC_DrawBBC_Code39_GetCheckDigit(bdaBCdata, barcodes, tempVal, pos1, checkDigit)
        End If
        ' The table is passed to this helper before any character is looked up, so the encoding
        ' loop sees whatever entries it leaves in place.
        AFP2DC_DrawBBC_Code93_GetExtendedCodes(barcodes, True)
        Dim tempStr As String = ""
        Dim J As Integer = 0
        Dim K As Integer = 0
        ' A character with no table entry adds only its separating space, so it produces a narrow
        ' gap and no bars.
        For K = 1 To bdaBCdata.Length
            J = Asc(Mid(bdaBCdata, K, 1))
            tempStr = tempStr & barcodes(J) & " "
        Next
        tempStr = Trim(tempStr)
        ' The check pattern sits after the data and before the stop pattern.
        If checkDigit <> "" Then tempStr = tempStr & " " & checkDigit

        ' The start and stop pattern is identical to the "*" entry, and each is separated from the
        ' data by a single space.
        tempStr = "100101101101" & " " & tempStr & " " & "100101101101"
        Dim mWide As Double = 0
        Dim mXpos As Double = bddXpos
        Dim mYpos As Double = bddYpos
        ' Digits are consumed greedily in pairs. When two equal digits match, K is advanced once
        ' more, so in "100101101101" the "00" at digits 2 and 3 becomes one wide space and the
        ' "11" at digits 6 and 7 one wide bar.
        For K = 1 To tempStr.Length
            If Mid(tempStr, K, 2) = "11" Then
                mWide = mModuleWidthWide
                ' The right edge is one pixel short of the next x position, so adjacent elements
                ' never overlap.
                modDC.hDC_DrawRect(barcodeDC, CInt(mXpos), CInt(mYpos), CInt(mXpos + mWide) - 1, CInt(mYpos + mElementHeight), bddColor, False)
                K += 1
            ElseIf Mid(tempStr, K, 2) = "00" Then
                mWide = mModuleWidthWide
                K += 1
            ElseIf Mid(tempStr, K, 1) = "1" Then
                mWide = mModuleWidth
                modDC.hDC_DrawRect(barcodeDC, CInt(mXpos), CInt(mYpos), CInt(mXpos + mWide) - 1, CInt(mYpos + mElementHeight), bddColor, False)
            ElseIf Mid(tempStr, K, 1) = "0" Then
                mWide = mModuleWidth
            Else
                ' A space between patterns advances by one narrow module as the inter-character
                ' gap. With debug marks on, a 2-pixel red marker is drawn there, reaching 30
                ' pixels above and below the bars.
                If Mid(tempStr, K, 1) = " " Then
                    mWide = mModuleWidth
                    If showDebugMarks Then modDC.hDC_DrawRect(barcodeDC, CInt(mXpos), CInt(mYpos) - 30, CInt(mXpos + 2) - 1, CInt(mYpos + mElementHeight) + 30, RGB(255, 0, 0), False)
                End If
            End If
            mXpos += mWide
        Next
        ' The width counts every element walked, including gaps and the start and stop patterns.
        ' The height is the rounded bar height alone.
        retWidth = CInt(mXpos - bddXpos)
        retHeight = CInt(mElementHeight)
    End Sub
    ''' <summary>
    ''' Encodes bdaBCdata with the DataMatrix.net encoder and draws the resulting bitmap unscaled at
    ''' (bddXpos, bddYpos). With doSizeTestOnly it skips encoding and only estimates the extent from
    ''' symbolSize and the module size.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_DataMatrix_DLL(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean, symbolSize As Size, Optional dmtxNumRegions As Integer = 1, Optional doSizeTestOnly As Boolean = False)
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.03

        Dim options As New DmtxImageEncoderOptions
        ' Rounds the module size up to whole pixels. At 240 DPI, 0.03 inch is 7.2, so CInt gives
        ' 7, which is below 7.2 and is raised to 8. At 300 DPI, 9.0 stays 9.
        options.ModuleSize = CInt(bddModuleWidth_Inches * bddDPIx)
        If options.ModuleSize < bddModuleWidth_Inches * bddDPIx Then options.ModuleSize += 1

        If doSizeTestOnly Then
            ' The estimate is module size times (symbol modules + 1). For a 24x24 symbol with
            ' 8-pixel modules that is 200 pixels, mirroring the one-module allowance added to the
            ' bitmap size after a real draw.
            retWidth = options.ModuleSize * 1 * (symbolSize.Width + 1)
            retHeight = options.ModuleSize * 1 * (symbolSize.Height + 1)
        Else
            options.MarginSize = 0

            ' Square auto-sizing is the fallback. Any symbolSize not matched by the checks below
            ' keeps it, and the encoder chooses the size.
            options.SizeIdx = DmtxSymbolSize.DmtxSymbolSquareAuto
            If symbolSize.Width = 104 And symbolSize.Height = 104 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol104x104
            If symbolSize.Width = 10 And symbolSize.Height = 10 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol10x10
            If symbolSize.Width = 120 And symbolSize.Height = 120 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol120x120
            If symbolSize.Width = 12 And symbolSize.Height = 12 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol12x12
            ' Rectangular enum names list height first, so a width of 26 and a height of 12 select
            ' the 12x26 member.
            If symbolSize.Width = 26 And symbolSize.Height = 12 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol12x26
            If symbolSize.Width = 36 And symbolSize.Height = 12 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol12x36
            If symbolSize.Width = 132 And symbolSize.Height = 132 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol132x132
            If symbolSize.Width = 144 And symbolSize.Height = 144 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol144x144
            If symbolSize.Width = 14 And symbolSize.Height = 14 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol14x14
            If symbolSize.Width = 16 And symbolSize.Height = 16 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol16x16
            If symbolSize.Width = 36 And symbolSize.Height = 16 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol16x36
            If symbolSize.Width = 48 And symbolSize.Height = 16 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol16x48
            If symbolSize.Width = 18 And symbolSize.Height = 18 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol18x18
            If symbolSize.Width = 20 And symbolSize.Height = 20 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol20x20
            If symbolSize.Width = 22 And symbolSize.Height = 22 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol22x22
            If symbolSize.Width = 24 And symbolSize.Height = 24 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol24x24
            If symbolSize.Width = 26 And symbolSize.Height = 26 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol26x26
            If symbolSize.Width = 32 And symbolSize.Height = 32 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol32x32
            If symbolSize.Width = 36 And symbolSize.Height = 36 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol36x36
            If symbolSize.Width = 40 And symbolSize.Height = 40 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol40x40
            If symbolSize.Width = 44 And symbolSize.Height = 44 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol44x44
            If symbolSize.Width = 48 And symbolSize.Height = 48 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol48x48
            If symbolSize.Width = 52 And symbolSize.Height = 52 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol52x52
            If symbolSize.Width = 64 And symbolSize.Height = 64 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol64x64
            If symbolSize.Width = 72 And symbolSize.Height = 72 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol72x72
            If symbolSize.Width = 80 And symbolSize.Height = 80 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol80x80
            If symbolSize.Width = 88 And symbolSize.Height = 88 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol88x88
            If symbolSize.Width = 18 And symbolSize.Height = 8 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol8x18
            If symbolSize.Width = 32 And symbolSize.Height = 8 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol8x32
            If symbolSize.Width = 96 And symbolSize.Height = 96 Then options.SizeIdx = DmtxSymbolSize.DmtxSymbol96x96

            Dim encoder As New DmtxImageEncoder
            Dim dataMatrixBmp As Bitmap = Nothing

            ' Any exception from the encoder, such as data that does not fit the forced size,
            ' draws the unsupported-barcode output with the same parameters and debug marks on.
            ' That call sets retWidth and retHeight, and the method then returns.
            Try
                dataMatrixBmp = encoder.EncodeImage(bdaBCdata, options)
            Catch ex As Exception
                AFP2DC_DrawBBC_Unsupported(barcodeDC, bdaBCdata, bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, bddModifier, bddXpos, bddYpos, retWidth, retHeight, True)
                Return
            End Try

            ' Draw the bitmap to the canvas
            modDC.hDC_DrawImageObjectUnscaled(barcodeDC, dataMatrixBmp, bddXpos, bddYpos)
            ' Margin size is 0, so one module is added to the bitmap dimensions to give the
            ' reported extent.
            retWidth = dataMatrixBmp.Width + options.ModuleSize
            retHeight = dataMatrixBmp.Height + options.ModuleSize
            ' The bitmap is only needed for the draw call above and is disposed right after the
            ' size is read from it.
            dataMatrixBmp.Dispose()
            dataMatrixBmp = Nothing
            options = Nothing
            encoder = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Applies the same sentinel defaults as the Code 39 routine, with 0.03 inch as the default
    ''' module size. It converts the data into codewords, then combines the first codeword with
    ''' fixed constants through the Galois helpers, accumulating the results into z1.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_DataMatrix(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)
        bdaBCdata = "123456"
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then
            bddModuleWidth_Inches = 0.03
        End If
        Dim mElementHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim mModuleWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim mModuleWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim codeWordStr As String = ""
        Dim dataLenAscii As Integer
        Dim dataLenC40 As String = ""
        ' The helper returns the codewords as a string holding one character per codeword, and it
        ' also fills dataLenC40 by reference.
        codeWordStr = AFP2DC_DrawBBC_DataMatrix_StringToCodeWords(bdaBCdata, dataLenC40)
        dataLenAscii = Len(codeWordStr)
        ' The array is zero-based and has one slot per codeword character, so dataLenAscii is also
        ' the codeword count.
        Dim asciCodeWords(0 To dataLenAscii - 1) As Integer
        Dim I As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim m As Integer
        Dim m1 As Integer
        Dim t As Integer
        Dim g As Byte
        Dim z1 As Integer
        ' Each character's code becomes its integer codeword value, for example a character with
        ' code 50 stores 50.
        For I = 1 To dataLenAscii
            asciCodeWords(I - 1) = Asc(Mid(codeWordStr, I, 1))
        Next
        I = I
        g = CByte(asciCodeWords(0))
        x = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(g, 5, 301)
        x = AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(CByte(x), 1, 301)
        y = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(g, 4, 301)
        y = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(g, 62, 301)
        z = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(g, 3, 301)
        z = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(g, 111, 301)
        m = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(g, 2, 301)
        m = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(g, 15, 301)
        m1 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(g, 1, 301)
        m1 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(g, 48, 301)
        t = 228
        ' z1 starts at 0 and each of the six terms is folded in through the Galois add helper, in
        ' the order x, y, z, m, m1 and then the constant t.
        z1 = 0
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, x)
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, y)
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, z)
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, m)
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, m1)
        z1 = AFP2DC_DrawBBC_DataMatrix_Galois_Add(z1, t)

    End Sub
#End Region
#End Region
End Class
