' Draws Intelligent Mail four-state barcodes onto a device context and computes check characters
' for UPC-A, EAN-13, EAN-5, Code 93, Code 39, Royal Mail 4-State and MSI data. In the drawing
' routine, a string of bar-state letters (A, D, T, F) is turned into rectangles, one bar per
' letter, left to right from the given position. CharCodesToFDATs builds such a string from ten
' 13-bit character codes by pairing one bit from one code for the descender half with one bit from
' another code for the ascender half, through BitsToBars. The check-digit helpers keep no shared
' state, except that Code 93's K check must be given the value from its C check.
Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable


    '========================================================================================
    ' IBM IMB (Intelligent Mail Barcode, formerly USPS OneCode Solution Barcode)
    '
    Private Sub AFP2DC_DrawBBC_OneCodeIMB(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer,
            ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer,
            ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double,
            ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer,
            ByVal bddXpos As Integer, ByVal bddYpos As Integer,
            ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '---------------------------------------------------------------------------------
        Dim bddElementHeightDots As Double
        Dim bddModuleWidthDots As Double
        Dim bddWideLineWidth As Double
        ' &HFFFF (65535) acts as a "not specified" marker, so a height multiplier given that way
        ' falls back to 1.
        If bddElementHeightMult = &HFFFF Then
            bddElementHeightMult = 1
        End If
        ' An unspecified element height gets 0.15 inch and also resets the multiplier to 1.
        If bddElementHeight_Inches = &HFFFF Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.15
        End If
        ' A missing or zero ratio falls back to 2, which makes the distance from one bar to the
        ' next twice the bar width.
        If bddWideToNarrowRatio = &HFFFF Or bddWideToNarrowRatio = 0 Then
            bddWideToNarrowRatio = 2
        End If
        If bddModuleWidth_Inches = &HFF Then
            bddModuleWidth_Inches = 0.019
        End If
        bddModuleWidth_Inches = 0.021
        ' Inch sizes become whole dots through CInt rounding. For example, at 300 dpi, 0.15 in
        ' gives 45 dots, 0.021 in gives 6.3, so 6 dots, and the pitch is CInt(12.6) = 13 dots.
        bddElementHeightDots = CInt(bddElementHeight_Inches * bddDPIy)
        bddModuleWidthDots = CInt(bddModuleWidth_Inches * bddDPIx)
        bddWideLineWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Select Case bddModifier
            Case 0
                If Len(bdaBCdata) <> 20 Then
                End If
            Case 1
                If Len(bdaBCdata) <> 25 Then
                End If
            Case 2
                If Len(bdaBCdata) <> 29 Then
                End If
            Case 3
                If Len(bdaBCdata) <> 31 Then
                End If
        End Select
        '------------------
        Dim i As Integer
        Dim sFDATs As String = ""
        ' Trim drops leading and trailing spaces, so debug marks can appear only for spaces
        ' between bars.
        sFDATs = AFP2DC_DrawBBC_OneCodeIMB_GetFDAT(bdaBCdata)
        sFDATs = Trim(sFDATs)
        Dim curOneCodeFDATX As Double = 0.0
        Dim xFDATpos As Double = bddXpos
        Dim yFDATpos As Double = bddYpos
        Dim bAscender As Boolean = True
        ' Each character is one bar position. Characters other than a space or A, D, T or F draw
        ' nothing and do not move x.
        For i = 1 To sFDATs.Length
            Select Case Mid(sFDATs, i, 1)
                Case " "
                    ' A space draws a 2-dot red marker that reaches 30 dots above and below the
                    ' bar area. It does not advance x, so it never changes the returned width.
                    If showDebugMarks = True Then
                        modDC.hDC_DrawRect(barcodeDC, xFDATpos, yFDATpos - 30, xFDATpos + 2 - 1, yFDATpos + bddElementHeightDots + 30, RGB(255, 0, 0), False)
                    End If
                ' An ascender runs from the top to two thirds of the height, so with 45 dots it
                ' covers rows 0 to 30.
                Case "A" 'ASCENDER
                    modDC.hDC_DrawRect(barcodeDC, xFDATpos, yFDATpos, xFDATpos + bddModuleWidthDots - 1, yFDATpos + bddElementHeightDots * 2 / 3, bddColor, False)
                    ' x moves by the pitch, not by the bar width, which leaves the gap between
                    ' bars: with a 13-dot pitch and 6-dot bars, the gap is 7 dots.
                    xFDATpos += bddWideLineWidth
                ' A descender runs from one third of the height to the bottom, so with 45 dots it
                ' covers rows 15 to 45.
                Case "D" 'DESCENDER
                    modDC.hDC_DrawRect(barcodeDC, xFDATpos, yFDATpos + bddElementHeightDots * 1 / 3, xFDATpos + bddModuleWidthDots - 1, yFDATpos + bddElementHeightDots, bddColor, False)
                    xFDATpos += bddWideLineWidth
                ' A tracker covers only the middle third, so with 45 dots it covers rows 15 to 30.
                Case "T" 'TRACKER
                    modDC.hDC_DrawRect(barcodeDC, xFDATpos, yFDATpos + bddElementHeightDots * 1 / 3, xFDATpos + bddModuleWidthDots - 1, yFDATpos + bddElementHeightDots * 2 / 3, bddColor, False)
                    xFDATpos += bddWideLineWidth
                ' A full bar covers the whole height, from the top to the bottom.
                Case "F" 'FULL HEIGHT
                    modDC.hDC_DrawRect(barcodeDC, xFDATpos, yFDATpos, xFDATpos + bddModuleWidthDots - 1, yFDATpos + bddElementHeightDots, bddColor, False)
                    xFDATpos += bddWideLineWidth
            End Select
        Next i
        ' The width is the number of drawn bars times the pitch, including the gap after the last
        ' bar. For example, 65 bars at 13 dots give 845 dots. The height is always the full
        ' element height, whatever bar types appear.
        retWidth = xFDATpos - bddXpos
        retHeight = bddElementHeightDots
    End Sub

    ''' <summary>
    ''' Expects at least ten codes in charCodes, named A to J by index 0 to 9. It returns one bar
    ''' letter per BitsToBars call, in the fixed order below.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs(ByRef charCodes() As UShort) As String
        Dim retFDATs As String = ""
        Dim charBits(9) As String
        Dim i As Integer
        For i = 0 To 9
            ' Each code becomes a binary string, and Right keeps at most its 13 lowest characters,
            ' since BitsToBars addresses bits 0 to 12.
            charBits(i) = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(charCodes(i), False)
            charBits(i) = Right(charBits(i), 13)
        Next i
        '---------
        Dim ss(9) As String
        For i = 0 To 9
            ss(i) = Hex(charCodes(i))
        Next i
        Dim sss As String = ""
        '-----
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 2, "E", 3)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "B", 10, "A", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 12, "C", 8)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 5, "G", 11)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 9, "D", 1)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 1, "F", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 5, "B", 8)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 4, "J", 11)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 3, "I", 10)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 9, "H", 6)
        '-----
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 11, "B", 4)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 5, "C", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 10, "A", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 1, "G", 7)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 6, "E", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 3, "I", 6)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 4, "C", 7)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "B", 1, "J", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 10, "F", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 0, "D", 8)
        '-----
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 2, "A", 4)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 11, "B", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 8, "D", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 6, "H", 7)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 1, "E", 10)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "B", 12, "G", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 3, "I", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 8, "J", 7)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 6, "C", 10)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 4, "A", 5)
        '-----
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 4, "F", 7)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 11, "B", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 0, "J", 6)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 6, "E", 8)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 1, "D", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 9, "I", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 11, "G", 1)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 5, "H", 4)
        '-----
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 3, "B", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 7, "C", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "B", 3, "E", 1)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 10, "D", 5)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 7, "J", 4)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 11, "F", 6)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 8, "H", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 2, "I", 1)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 10, "D", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 3, "A", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 5, "C", 4)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 8, "B", 7)
        '----------
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 0, "E", 5)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 3, "A", 10)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 12, "J", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 11, "B", 6)
        '
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 8, "H", 9)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "F", 4, "A", 11)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "B", 5, "C", 2)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "J", 1, "E", 12)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "I", 3, "G", 6)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "H", 0, "D", 7)
        '
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "E", 7, "H", 5)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "A", 12, "B", 11)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "C", 9, "J", 0)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "G", 8, "F", 3)
        retFDATs += AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(charBits, "D", 10, "I", 2)
        '----------
        Return retFDATs
    End Function
    ''' <summary>
    ''' Builds one bar letter from two bits. The descender bit is taken from the code named by
    ''' bytePosStrD and the ascender bit from the code named by bytePosStrA.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(ByRef charsBits() As String, ByVal bytePosStrD As String, ByVal bitPosD As Integer, ByVal bytePosStrA As String, ByVal bitPosA As Integer) As String
        '- assume positions as letters
        Dim retFDATstr As String = ""
        Dim bbcFBAT As String = ""
        Dim bytePosD As Integer
        Dim bytePosA As Integer
        bytePosStrD = UCase(bytePosStrD)
        bytePosStrA = UCase(bytePosStrA)
        ' Only the first letter counts: for "H", 72 - 65 = 7, which is the eighth code. UCase lets
        ' lower-case letters work too, and an empty string makes Asc raise an exception.
        bytePosD = Asc(bytePosStrD) - Asc("A")
        bytePosA = Asc(bytePosStrA) - Asc("A")
        '
        bbcFBAT = Mid(charsBits(bytePosD), 13 - bitPosD, 1) & Mid(charsBits(bytePosA), 13 - bitPosA, 1)
        ' The first character is the descender bit and the second the ascender bit. No bits gives
        ' a tracker, only the ascender gives "A", only the descender gives "D", and both give a
        ' full bar.
        Select Case bbcFBAT
            Case "00" 'tracker
                retFDATstr += "T"
            Case "01" 'ascender
                retFDATstr += "A"
            Case "10" 'descender
                retFDATstr += "D"
            Case "11" 'full
                retFDATstr += "F"
        End Select
        Return retFDATstr
    End Function


    '========================================================================================
    ' UPC-A
    '
    Private Function AFP2DC_DrawBBC_UPC_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        Dim retCheckDigit As Integer
        Dim bOdd As Boolean = False
        Dim sumOdd As Integer
        Dim sumEven As Integer
        Dim sumTotal As Integer
        '
        Dim dDigit As Integer
        ' Counting starts at the leftmost character, which goes into sumOdd. Non-digits count as 0
        ' through Val but still take a position.
        For dDigit = 1 To bdaBCdata.Length
            If bOdd = True Then
                sumEven = sumEven + Val(Mid(bdaBCdata, dDigit, 1))
            Else
                sumOdd = sumOdd + Val(Mid(bdaBCdata, dDigit, 1))
            End If
            bOdd = Not bOdd
        Next dDigit
        sumOdd = sumOdd * 3
        '-
        sumTotal = sumOdd + sumEven
        ' A remainder of 0 stays 0; any other remainder r becomes 10 - r, so the result is always
        ' one digit.
        retCheckDigit = sumTotal Mod 10
        If retCheckDigit <> 0 Then
            retCheckDigit = 10 - retCheckDigit
        End If
        Return retCheckDigit
    End Function
    '========================================================================================
    ' EAN-13
    '
    Private Function AFP2DC_DrawBBC_EAN13_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        Dim retCheckDigit As Integer
        Dim bOdd As Boolean = False
        Dim sumOdd As Integer
        Dim sumEven As Integer
        Dim sumTotal As Integer
        '
        Dim dDigit As Integer
        For dDigit = bdaBCdata.Length To 1 Step -1
            If bOdd = True Then
                sumEven = sumEven + Val(Mid(bdaBCdata, dDigit, 1))
            Else
                sumOdd = sumOdd + Val(Mid(bdaBCdata, dDigit, 1))
            End If
            bOdd = Not bOdd
        Next dDigit
        sumOdd = sumOdd * 3
        sumEven = sumEven * 1
        '-
        sumTotal = sumOdd + sumEven
        retCheckDigit = sumTotal Mod 10
        If retCheckDigit <> 0 Then
            retCheckDigit = 10 - retCheckDigit
        End If
        Return retCheckDigit
    End Function
    '========================================================================================
    ' EAN-2, EAN-5 (Supplementals)
    '
    Private Function AFP2DC_DrawBBC_EAN5_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        Dim retCheckDigit As Integer
        Dim bOdd As Boolean = False
        Dim sumOdd As Integer
        Dim sumEven As Integer
        Dim sumTotal As Integer
        '
        Dim dDigit As Integer
        For dDigit = bdaBCdata.Length To 1 Step -1
            If bOdd = True Then
                sumEven = sumEven + Val(Mid(bdaBCdata, dDigit, 1))
            Else
                sumOdd = sumOdd + Val(Mid(bdaBCdata, dDigit, 1))
            End If
            bOdd = Not bOdd
        Next dDigit
        sumOdd = sumOdd * 3
        sumEven = sumEven * 9
        '-
        sumTotal = sumOdd + sumEven
        retCheckDigit = sumTotal Mod 10
        Return retCheckDigit
    End Function

    '========================================================================================
    ' Code93 (mod47)
    '
    Private Sub AFP2DC_DrawBBC_Code93_GetCheckDigit_C(ByVal bdaBCdata As String, ByRef charBars() As String, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '- setup charset
        Dim charset(46) As String
        Dim j As Integer
        For j = 0 To 9
            ' An Integer assigned to a String slot becomes "0" to "9".
            charset(j) = j
        Next j
        For j = 10 To 35
            ' Chr(55 + j) maps 10 to 35 onto "A" (65) through "Z" (90).
            charset(j) = Chr(55 + j)
        Next j
        charset(36) = "-"
        charset(37) = "."
        charset(38) = " "
        charset(39) = "$"
        charset(40) = "/"
        charset(41) = "+"
        charset(42) = "%"
        ' Slots 43 to 46 have no printable character. Their bars come from the fixed patterns
        ' chosen further below.
        charset(43) = ""
        charset(44) = ""
        charset(45) = ""
        charset(46) = ""
        '-
        Dim i As Integer
        Dim weight As Integer = 1
        Dim foundChar As Boolean = False
        Dim sum As Integer = 0
        ' Weights run 1, 2, 3 and so on from the rightmost character, and return to 1 after 20. A
        ' character not in the table adds nothing but still uses up a weight.
        For j = bdaBCdata.Length To 1 Step -1
            foundChar = False
            For i = 0 To charset.Length - 1
                If charset(i) = Mid(bdaBCdata, j, 1) Then
                    sum += i * weight
                    foundChar = True
                    Exit For
                End If
            Next i
            weight += 1
            If weight > 20 Then
                weight = 1
            End If
        Next j
        '-
        retCheckInt = sum Mod 47
        Dim WW As String = "100100110"
        Dim XX As String = "111011010"
        Dim YY As String = "111010110"
        Dim ZZ As String = "100110010"
        ' Values 0 to 42 look up bars in charBars by ASCII code, so charBars must reach at least
        ' index 90 ("Z").
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = charset(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            ' Values 43 to 46 return an empty character and one of the four fixed 9-character bar
            ' patterns.
            Case 43
                retCheckChar = ""
                retCheckBits = WW
            Case 44
                retCheckChar = ""
                retCheckBits = XX
            Case 45
                retCheckChar = ""
                retCheckBits = YY
            Case 46
                retCheckChar = ""
                retCheckBits = ZZ
        End Select
    End Sub
    ''' <summary>
    ''' Computes the Code 93 "K" check value. checkIntC must be the result of the C check, so that
    ''' routine has to run first. The lookup and outputs work as in the C routine.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code93_GetCheckDigit_K(ByVal bdaBCdata As String, ByRef charBars() As String, ByVal checkIntC As Integer, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '- setup charset
        Dim charset(46) As String
        Dim j As Integer
        For j = 0 To 9
            charset(j) = j
        Next j
        For j = 10 To 35
            charset(j) = Chr(55 + j)
        Next j
        charset(36) = "-"
        charset(37) = "."
        charset(38) = " "
        charset(39) = "$"
        charset(40) = "/"
        charset(41) = "+"
        charset(42) = "%"
        charset(43) = ""
        charset(44) = ""
        charset(45) = ""
        charset(46) = ""
        '-
        Dim i As Integer
        Dim weight As Integer = 2 'new start
        ' Starting the sum at the C value counts C at weight 1, as if it stood to the right of the
        ' data, so the data characters begin at weight 2.
        Dim sum As Integer = checkIntC
        For j = bdaBCdata.Length To 1 Step -1
            For i = 0 To charset.Length - 1
                If charset(i) = Mid(bdaBCdata, j, 1) Then
                    sum += i * weight
                    Exit For
                End If
            Next i
            ' The K weights return to 1 after 15, not after 20 as in the C check. For example,
            ' "AB" with C = 31 gives 31 + 11*2 + 10*3 = 83, and 83 mod 47 = 36, which is "-".
            weight += 1
            If weight > 15 Then
                weight = 1
            End If
        Next j
        '-
        retCheckInt = sum Mod 47
        Dim WW As String = "100100110"
        Dim XX As String = "111011010"
        Dim YY As String = "111010110"
        Dim ZZ As String = "100110010"
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = charset(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            Case 43
                retCheckChar = ""
                retCheckBits = WW
            Case 44
                retCheckChar = ""
                retCheckBits = XX
            Case 45
                retCheckChar = ""
                retCheckBits = YY
            Case 46
                retCheckChar = ""
                retCheckBits = ZZ
        End Select
    End Sub

    '========================================================================================
    ' Royal Mail 4-State (RM4SCC aka KIX)
    '
    Private Function AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar(ByVal tbmfBitString As String) As String
        '- get posbits for every tbmf char
        ' F = Full, T = Top, B = Bottom, M = Middle (tracker)
        Dim posbits(3) As Integer
        ' The weights for the four positions in a group are 4, 2, 1 and 0, so the fourth bar of
        ' each group never adds to either total.
        posbits(0) = 4 '2^2>2^1, 4 = 100 bin.
        posbits(1) = 2 '2^1>2^0, 2 = 010 bin.
        posbits(2) = 1 '2^0, 1 = 001 bin.
        posbits(3) = 0
        Dim totalNumB As Integer = 0
        Dim totalNumT As Integer = 0
        Dim i As Integer
        Dim j As Integer
        ' A length that is not a multiple of four leaves a short last group, whose missing
        ' positions read as empty and match no case.
        For i = 1 To tbmfBitString.Length Step 4
            For j = 0 To 3
                Select Case Mid(tbmfBitString, i + j, 1)
                    Case "T"
                        totalNumT = totalNumT + posbits(j)
                    Case "M"
                        'no nothing (indifferent state, we must ignore it!)
                    Case "B"
                        totalNumB = totalNumB + posbits(j)
                    Case "F"
                        totalNumT = totalNumT + posbits(j)
                        totalNumB = totalNumB + posbits(j)
                End Select
            Next j
        Next i
        ' The top total picks the table row and the bottom total the column. For example, "BBTT"
        ' gives top 1 + 0 = 1 and bottom 4 + 2 = 6, which is 0 mod 6, so the result is "5".
        totalNumT = totalNumT Mod 6
        totalNumB = totalNumB Mod 6
        Dim retCheckDigit As String = ""
        Select Case totalNumT
            Case 0
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "Z"
                    Case 1
                        retCheckDigit = "U"
                    Case 2
                        retCheckDigit = "V"
                    Case 3
                        retCheckDigit = "W"
                    Case 4
                        retCheckDigit = "X"
                    Case 5
                        retCheckDigit = "Y"
                End Select
            Case 1
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "5"
                    Case 1
                        retCheckDigit = "0"
                    Case 2
                        retCheckDigit = "1"
                    Case 3
                        retCheckDigit = "2"
                    Case 4
                        retCheckDigit = "3"
                    Case 5
                        retCheckDigit = "4"
                End Select
            Case 2
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "B"
                    Case 1
                        retCheckDigit = "6"
                    Case 2
                        retCheckDigit = "7"
                    Case 3
                        retCheckDigit = "8"
                    Case 4
                        retCheckDigit = "9"
                    Case 5
                        retCheckDigit = "A"
                End Select
            Case 3
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "H"
                    Case 1
                        retCheckDigit = "C"
                    Case 2
                        retCheckDigit = "D"
                    Case 3
                        retCheckDigit = "E"
                    Case 4
                        retCheckDigit = "F"
                    Case 5
                        retCheckDigit = "G"
                End Select
            Case 4
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "N"
                    Case 1
                        retCheckDigit = "I"
                    Case 2
                        retCheckDigit = "J"
                    Case 3
                        retCheckDigit = "K"
                    Case 4
                        retCheckDigit = "L"
                    Case 5
                        retCheckDigit = "M"
                End Select
            Case 5
                Select Case totalNumB
                    Case 0
                        retCheckDigit = "T"
                    Case 1
                        retCheckDigit = "O"
                    Case 2
                        retCheckDigit = "P"
                    Case 3
                        retCheckDigit = "Q"
                    Case 4
                        retCheckDigit = "R"
                    Case 5
                        retCheckDigit = "S"
                End Select
        End Select
        Return retCheckDigit
    End Function

    '========================================================================================
    ' MSI
    '
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(ByVal bdaBCdata As String) As Integer
        Dim baseNum As Integer = 10
        Dim retCheckDigit As Integer
        Dim bOdd As Boolean = True 'starts with first odd
        Dim sumOdd As Integer
        Dim sumEven As Integer
        Dim sumTotal As Integer
        '
        Dim tmpDigit As String = ""
        Dim dDigit As Integer
        For dDigit = bdaBCdata.Length To 1 Step -1
            If bOdd = True Then
                ' The doubled value is kept as a string so that a two-digit result such as "14"
                ' can be summed digit by digit. sumEven holds these doubled parts.
                tmpDigit = CInt(Val(Mid(bdaBCdata, dDigit, 1)) * 2)
                If Len(tmpDigit) = 2 Then
                    sumEven = sumEven + Val(Mid(tmpDigit, 1, 1))
                    sumEven = sumEven + Val(Mid(tmpDigit, 2, 1))
                Else
                    sumEven = sumEven + Val(Mid(tmpDigit, 1, 1))
                End If
            Else
                sumOdd = sumOdd + Val(Mid(bdaBCdata, dDigit, 1))
            End If
            bOdd = Not bOdd
        Next dDigit
        '-
        sumTotal = sumOdd + sumEven
        retCheckDigit = sumTotal Mod baseNum
        If retCheckDigit <> 0 Then
            retCheckDigit = baseNum - retCheckDigit
        End If
        Return retCheckDigit
    End Function

    ''' <summary>
    ''' Sums the table values of all characters with no weighting and takes the result mod 43. For
    ''' example, "AB" gives 10 + 11 = 21, which is "L". Characters not in the table add nothing.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code39_GetCheckDigit(ByVal bdaBCdata As String, ByRef charBars() As String, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '- setup charset
        Dim charset(46) As String
        Dim j As Integer
        For j = 0 To 9
            charset(j) = j
        Next j
        For j = 10 To 35
            charset(j) = Chr(55 + j)
        Next j
        charset(36) = "-"
        charset(37) = "."
        charset(38) = " "
        charset(39) = "$"
        charset(40) = "/"
        charset(41) = "+"
        charset(42) = "%"
        '-
        Dim i As Integer
        Dim weight As Integer = 1
        Dim foundChar As Boolean = False
        Dim sum As Integer = 0
        For j = bdaBCdata.Length To 1 Step -1
            foundChar = False
            For i = 0 To charset.Length - 1
                If charset(i) = Mid(bdaBCdata, j, 1) Then
                    sum += i
                    foundChar = True
                    Exit For
                End If
            Next i
            weight += 1
            If weight > 20 Then
                weight = 1
            End If
        Next j
        '-
        retCheckInt = sum Mod 43
        ' The index is always 0 to 42, all filled slots, and charBars is then looked up by the
        ' check character's ASCII code.
        retCheckChar = charset(retCheckInt)
        retCheckBits = charBars(Asc(retCheckChar))
    End Sub
    ''' <summary>
    ''' Weights cycle 2 to 7 from the rightmost digit, and the sum mod 11 is returned with no
    ''' complement, so the result can be 0 to 10. For example, "1234567" gives 14+18+20+20+18+14+2 =
    ''' 106, and 106 mod 11 = 7.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(ByVal bdaBCdata As String) As Integer
        Dim baseNum As Integer = 11
        Dim retCheckDigit As Integer
        Dim sum As Integer = 0
        Dim weight As Integer = 2
        Dim tmpDigit As String = ""
        '
        Dim dDigit As Integer
        For dDigit = bdaBCdata.Length To 1 Step -1
            sum += Val(Mid(bdaBCdata, dDigit, 1)) * weight
            weight += 1
            If weight > 7 Then
                weight = 2
            End If
        Next dDigit
        '-
        retCheckDigit = sum Mod baseNum
        Return retCheckDigit
    End Function

End Class
