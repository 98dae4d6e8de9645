' Draws linear barcodes as filled rectangles on a device context through hDC_DrawRect, for Code
' 128, Code 93 and Codabar, plus a crossed placeholder box for symbologies that are not drawn.
' Each drawing routine follows the same path: it replaces the 65535/255 sentinel parameters with
' defaults and converts inch sizes to device units. It then turns the data into a space-separated
' string of per-character width patterns and walks that string left to right, advancing an X
' position. Code 128 first converts the text into symbol values (start code, mode switches, data,
' check value, stop) through the ConvertAsciiToCodes helpers, which carry the current code set
' between calls. Every drawing routine reports the advance it used and the bar height back through
' retWidth and retHeight.
Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    Private Sub AFP2DC_DrawBBC_Code128(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        ' A value of 65535 in the height fields, or 255 in the module width, means no value was
        ' supplied, so built-in defaults replace it before any size is computed.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' The default module is six device units wide. At 300 dpi, (1/300)*6 inches times 300
        ' gives exactly 6 units for the narrow module.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = (1 / bddDPIx) * 6
        ' Sizes are rounded to whole device units. For example, the 0.3 inch default height at 300
        ' dpi gives CInt(90) = 90 units.
        Dim bcHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim barWidthNarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim barWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        ' Each entry is indexed by symbol value, and each digit is a bar or space width in narrow
        ' modules. Every entry alternates bar and space starting with a bar, and entry 106 is used
        ' as the stop pattern appended below.
        Dim bcLetters(106) As String
        bcLetters(0) = "212222"
        bcLetters(1) = "222122"
        bcLetters(2) = "222221"
        bcLetters(3) = "121223"
        bcLetters(4) = "121322"
        bcLetters(5) = "131222"
        bcLetters(6) = "122213"
        bcLetters(7) = "122312"
        bcLetters(8) = "132212"
        bcLetters(9) = "221213"
        bcLetters(10) = "221312"
        bcLetters(11) = "231212"
        bcLetters(12) = "112232"
        bcLetters(13) = "122132"
        bcLetters(14) = "122231"
        bcLetters(15) = "113222"
        bcLetters(16) = "123122"
        bcLetters(17) = "123221"
        bcLetters(18) = "223211"
        bcLetters(19) = "221132"
        bcLetters(20) = "221231"
        bcLetters(21) = "213212"
        bcLetters(22) = "223112"
        bcLetters(23) = "312131"
        bcLetters(24) = "311222"
        bcLetters(25) = "321122"
        bcLetters(26) = "321221"
        bcLetters(27) = "312212"
        bcLetters(28) = "322112"
        bcLetters(29) = "322211"
        bcLetters(30) = "212123"
        bcLetters(31) = "212321"
        bcLetters(32) = "232121"
        bcLetters(33) = "111323"
        bcLetters(34) = "131123"
        bcLetters(35) = "131321"
        bcLetters(36) = "112313"
        bcLetters(37) = "132113"
        bcLetters(38) = "132311"
        bcLetters(39) = "211313"
        bcLetters(40) = "231113"
        bcLetters(41) = "231311"
        bcLetters(42) = "112133"
        bcLetters(43) = "112331"
        bcLetters(44) = "132131"
        bcLetters(45) = "113123"
        bcLetters(46) = "113321"
        bcLetters(47) = "133121"
        bcLetters(48) = "313121"
        bcLetters(49) = "211331"
        bcLetters(50) = "231131"
        bcLetters(51) = "213113"
        bcLetters(52) = "213311"
        bcLetters(53) = "213131"
        bcLetters(54) = "311123"
        bcLetters(55) = "311321"
        bcLetters(56) = "331121"
        bcLetters(57) = "312113"
        bcLetters(58) = "312311"
        bcLetters(59) = "332111"
        bcLetters(60) = "314111"
        bcLetters(61) = "221411"
        bcLetters(62) = "431111"
        bcLetters(63) = "111224"
        bcLetters(64) = "111422"
        bcLetters(65) = "121124"
        bcLetters(66) = "121421"
        bcLetters(67) = "141122"
        bcLetters(68) = "141221"
        bcLetters(69) = "112214"
        bcLetters(70) = "112412"
        bcLetters(71) = "122114"
        bcLetters(72) = "122411"
        bcLetters(73) = "142112"
        bcLetters(74) = "142211"
        bcLetters(75) = "241211"
        bcLetters(76) = "221114"
        bcLetters(77) = "413111"
        bcLetters(78) = "241112"
        bcLetters(79) = "134111"
        bcLetters(80) = "111242"
        bcLetters(81) = "121142"
        bcLetters(82) = "121241"
        bcLetters(83) = "114212"
        bcLetters(84) = "124112"
        bcLetters(85) = "124211"
        bcLetters(86) = "411212"
        bcLetters(87) = "421112"
        bcLetters(88) = "421211"
        bcLetters(89) = "212141"
        bcLetters(90) = "214121"
        bcLetters(91) = "412121"
        bcLetters(92) = "111143"
        bcLetters(93) = "111341"
        bcLetters(94) = "131141"
        bcLetters(95) = "114113"
        bcLetters(96) = "114311"
        bcLetters(97) = "411113"
        bcLetters(98) = "411311"
        bcLetters(99) = "113141"
        bcLetters(100) = "114131"
        bcLetters(101) = "311141"
        bcLetters(102) = "411131"
        bcLetters(103) = "211412"
        bcLetters(104) = "211214"
        bcLetters(105) = "211232"
        bcLetters(106) = "2331112"
        Dim useModeA As Boolean = True
        ' Cases 2 to 4 have empty bodies, so only modifier 5 turns off code set A; every other
        ' value keeps it allowed.
        Select Case bddModifier
            Case 2
            Case 3
            Case 4
            Case 5
                useModeA = False
        End Select
        Dim bcCodes(0) As Integer
        Dim bcCodesLen As Integer
        ' The helper resizes and fills bcCodes itself, so the one-element array declared here is
        ' only a placeholder for the ByRef call.
        AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes(bdaBCdata, bcCodes, bcCodesLen, useModeA)
        ' The check value covers everything the converter produced, including the start code, and
        ' must be computed before the check value and stop code are appended.
        Dim chkDigit As Integer = AFP2DC_DrawBBC_Code128_GetCheckDigit(bcCodes, bcCodesLen)
        ' The converter leaves the array with 10001 slots, so this ReDim Preserve shrinks it to
        ' exactly bcCodesLen+1 slots. The check value then lands in the last one.
        ReDim Preserve bcCodes(bcCodesLen)
        bcCodes(bcCodesLen) = chkDigit
        bcCodesLen += 1

        ' The stop code is added after the check value so it is not part of the checksum.
        ReDim Preserve bcCodes(bcCodesLen)
        bcCodes(bcCodesLen) = 106
        bcCodesLen += 1

        Dim bcString As String = ""
        Dim bc As Integer = 0
        Dim cc As Integer = 0
        For cc = 0 To bcCodesLen - 1
            bc = bcCodes(cc)
            ' The trailing space after each pattern marks a symbol boundary for the drawing loop.
            ' Trim then removes the final space.
            bcString &= bcLetters(bc) & " "
        Next
        bcString = Trim(bcString)

        Dim actWidth As Double = 0
        Dim actPrintPos As Double = bddXpos
        Dim actPrintPosY As Double = bddYpos
        Dim inBar As Boolean = True
        ' Each digit advances the pen by digit times the narrow width and alternates between
        ' drawing a bar and leaving a space. Because every six-digit pattern has an even length,
        ' inBar is True again at the start of each following pattern.
        For cc = 1 To bcString.Length
            If Mid(bcString, cc, 1) = " " Then
                ' A boundary space adds no width here; it only gives a place for the optional red
                ' debug mark, which extends 30 units above and below the bars.
                actWidth = 0
                If showDebugMarks Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY - 30, (actPrintPos + 2) - 1, (actPrintPosY + bcHeight) + 30, RGB(255, 0, 0), False)
            Else
                ' For example, digit "3" with a 6-unit narrow width gives an 18-unit element.
                actWidth = Val(Mid(bcString, cc, 1)) * barWidthNarrow
                If inBar Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY, (actPrintPos + actWidth) - 1, actPrintPosY + bcHeight, bddColor, False)
                inBar = Not inBar
            End If
            actPrintPos += actWidth
        Next
        ' The returned width is the total horizontal advance from bddXpos. This includes the final
        ' bar of the seven-digit stop pattern.
        retWidth = actPrintPos - bddXpos
        retHeight = bcHeight
    End Sub

    ''' <summary>
    ''' Every value is multiplied by a weight, and the sum is taken modulo 103.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_Code128_GetCheckDigit(ByRef bcCodes() As Integer, bcCodesLength As Integer) As Integer
        Dim x As Integer
        Dim checksum As Integer = 0
        Dim Weight As Integer = 1
        For x = 0 To bcCodesLength - 1
            checksum += (bcCodes(x) * Weight)
            ' The weight only starts to rise after the first value, so the start code and the
            ' first data value both count once. For example, [104, 33, 34] gives 104 + 33 + 68 =
            ' 205, and 205 mod 103 = 102.
            If x > 0 Then Weight += 1
        Next
        Return checksum Mod 103
    End Function

    ''' <summary>
    ''' Only the digit characters add to the sum. Val returns 0 for letters and for the other
    ''' symbols that do not start a number, so they add nothing.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_Codabar_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        Dim x As Integer
        Dim checksum As Integer = 0
        Dim Weight As Integer = 1
        For x = 1 To bdaBCdata.Length
            checksum += CInt(Val(Mid(bdaBCdata, x, 1)))
        Next
        checksum = checksum Mod 16
        ' The result is the amount that brings the digit sum up to a multiple of 16. For example,
        ' "A123B" sums to 6, which gives 16 - 6 = 10.
        If checksum <> 0 Then checksum = 16 - checksum
        Return checksum
    End Function

    ''' <summary>
    ''' Each pass appends at most two codes, so the 10001-slot buffer is reused without growing. The
    ''' loop tests first, so empty data adds no codes.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes(ByVal bdaBCdata As String, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, ByVal allowModeA As Boolean)
        bcCodesLength = 0
        ' ReDim without Preserve throws away whatever array the caller passed in, so the caller
        ' always gets a fresh buffer.
        ReDim bcCodes(10000)
        Dim bcLen As Integer = bdaBCdata.Length
        ' An empty mode tells the next-characters helper to emit a start code first. The mode is
        ' then kept in this variable across all calls.
        Dim curMode As String = ""
        ' The position is 1-based to match Mid, and the helper moves it forward by one or two
        ' characters on each pass.
        Dim bcCodePos As Integer = 1
        Do While bcCodePos <= bcLen
            AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_DoNextChars(curMode, bdaBCdata, bcCodePos, bcCodes, bcCodesLength, allowModeA)
        Loop
    End Sub

    ''' <summary>
    ''' In code set A, characters below 32 map above the printable range: Asc 9 gives 73, while "A"
    ''' (65) gives 33. Any other mode subtracts 32 from every character, so "a" (97) gives 65.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(ByVal inpAsc As Integer, ByVal currMode As String) As Integer
        Dim outCode As Integer = -1
        If currMode = "A" Then
            If (inpAsc >= 32) Then
                outCode = inpAsc - 32
            Else
                outCode = inpAsc + 64
            End If
        Else
            outCode = inpAsc - 32
        End If
        Return outCode
    End Function

    ''' <summary>
    ''' Emits any start, mode-change or shift code needed for the character at currPos, then encodes
    ''' one character, or two digits in mode C. The mode blocks run in the order C, A, B, then
    ''' empty. A switch made in an earlier block is seen by the later ones, and the switch
    ''' conditions make the new block keep the mode it was switched to.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_DoNextChars(ByRef currMode As String, ByVal bdaBCdata As String, ByRef currPos As Integer, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, ByVal allowModeA As Boolean)
        Dim shiftCode As String = ""
        ' Mode C stays in use only while two digits remain. A single trailing digit fails the
        ' range test, because that test returns False past the end of the string.
        If currMode = "C" Then
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                'Stay in current mode
            ElseIf Asc(Mid(bdaBCdata, currPos, 1)) >= 32 Then
                'Next chars are not two digits and the char is 32 or higher
                '	Need to switch to B
                bcCodes(bcCodesLength) = 100  'Change to B
                bcCodesLength += 1
                currMode = "B"
            Else
                'Next chars are not two digits and the char is lower than 32
                ' Not code B
                If allowModeA = True Then
                    '	Need to switch to A
                    bcCodes(bcCodesLength) = 101  'Change to A
                    bcCodesLength += 1
                    currMode = "A"
                End If
            End If
        End If
        ' Code set A can encode only values up to 95. A higher character either latches to B, when
        ' it and the next character both lie in 96–127, or gets a one-character shift.
        If currMode = "A" Then
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                'Need to switch to C
                bcCodes(bcCodesLength) = 99  'Change to C
                bcCodesLength += 1
                currMode = "C"
            ElseIf Asc(Mid(bdaBCdata, currPos, 1)) <= 95 Then
                'Stay in current mode
            ElseIf String_AreBytesWithinRange(bdaBCdata, currPos, 2, 96, 127) = True Then
                'Need to switch to B
                bcCodes(bcCodesLength) = 100  'Change to B
                bcCodesLength += 1
                currMode = "B"
            Else
                'There is a shift in a code with a value of 96 or higher
                bcCodes(bcCodesLength) = 98  'Shift to B
                bcCodesLength += 1
                shiftCode = "B"
            End If
        End If
        ' In B, a control character below 32 latches to A when the next character is also in 0–32;
        ' otherwise it gets a one-character shift. With mode A disallowed, neither happens and the
        ' character stays in B.
        If currMode = "B" Then
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                'Need to switch to C
                bcCodes(bcCodesLength) = 99  'Change to C
                bcCodesLength += 1
                currMode = "C"
            ElseIf Asc(Mid(bdaBCdata, currPos, 1)) >= 32 Then
                'Stay in current mode
            ElseIf allowModeA = True Then
                If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 0, 32) = True Then
                    'Need to switch to A
                    bcCodes(bcCodesLength) = 101  'Change to A
                    bcCodesLength += 1
                    currMode = "A"
                Else
                    'There is a shift in a code with a value of lower than 32
                    bcCodes(bcCodesLength) = 98  'Shift to A
                    bcCodesLength += 1
                    shiftCode = "A"
                End If
            End If
        End If
        ' Only the first call reaches this block, because every branch below sets a mode that
        ' later calls keep.
        If currMode = "" Then
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                bcCodes(bcCodesLength) = 105  'Start C
                bcCodesLength += 1
                currMode = "C"
            ElseIf Asc(Mid(bdaBCdata, currPos, 1)) >= 32 Then
                bcCodes(bcCodesLength) = 104  'Start B
                bcCodesLength += 1
                currMode = "B"
            Else
                bcCodes(bcCodesLength) = 103  'Start A
                bcCodesLength += 1
                currMode = "A"
            End If
        End If
        ' Without a shift, the character is encoded in the current mode. With a shift, the shifted
        ' set is used for this one character only.
        If shiftCode = "" Then shiftCode = currMode

        Select Case shiftCode
            Case "A"
                Dim asciiCharCode As Integer = AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(Mid(bdaBCdata, currPos, 1)), shiftCode)
                bcCodes(bcCodesLength) = asciiCharCode
                bcCodesLength += 1
                currPos += 1
            Case "B"
                Dim asciiCharCode As Integer = AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(Mid(bdaBCdata, currPos, 1)), shiftCode)
                bcCodes(bcCodesLength) = asciiCharCode
                bcCodesLength += 1
                currPos += 1
            Case "C"
                ' Mode C packs two digits into one value. For example, "42" gives 42, and the
                ' position moves on by 2.
                Dim asciiCharCode As Integer = CInt(Val(Mid(bdaBCdata, currPos, 2)))
                bcCodes(bcCodesLength) = asciiCharCode
                bcCodesLength += 1
                currPos += 2
        End Select
    End Sub

    ''' <summary>
    ''' Works like String_AreBytesWithinRange but on a 0-based byte array with an explicit length.
    ''' Any index at or past byteArrayLen makes the test fail.
    ''' </summary>
    Private Function ArrayB_AreBytesWithinRange(ByRef byteArray() As Byte, byteArrayLen As Integer, startPos As Integer, numBytesToRead As Integer, valMin As Integer, valMax As Integer) As Boolean
        Dim x As Integer
        For x = startPos To (startPos + numBytesToRead) - 1
            ' If the range runs past the data, the test fails instead of reading beyond the array.
            If x > (byteArrayLen - 1) Then Return False
            If (byteArray(x) >= valMin) And (byteArray(x) <= valMax) Then
            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Uses 1-based positions, as Mid does. A count of 0 returns True, and a range that reaches
    ''' past the end returns False.
    ''' </summary>
    Private Function String_AreBytesWithinRange(ByVal inpString As String, startPos As Integer, numBytesToRead As Integer, valMin As Integer, valMax As Integer) As Boolean
        Dim x As Integer
        Dim inpLenth As Integer = inpString.Length
        For x = startPos To (startPos + numBytesToRead) - 1
            If x > inpLenth Then Return False
            If (Asc(Mid(inpString, x, 1)) >= valMin) And (Asc(Mid(inpString, x, 1)) <= valMax) Then
            Else
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub AFP2DC_DrawBBC_Code93(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' The Code 93 default is a fixed 0.013 inch module, which is CInt(3.9) = 4 units at 300
        ' dpi.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013 'Font version of AFP 0.75 mm (with factor 0.0174166667)
        Dim bcHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim barWidthNarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim barWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim cLen As Integer
        ' Each entry is nine modules, read as "1" for a bar module and "0" for a space module.
        ' Only the base characters are filled in at this point.
        Dim bcLetters(255) As String
        bcLetters(32) = "111010010"
        bcLetters(36) = "111001010"   '$
        bcLetters(37) = "110101110"   '%
        bcLetters(42) = "101011110"   '*
        bcLetters(43) = "101110110"   '+
        bcLetters(45) = "100101110"   '-
        bcLetters(46) = "111010100"   '.
        bcLetters(47) = "101101110"   '/
        bcLetters(48) = "100010100"
        bcLetters(49) = "101001000"
        bcLetters(50) = "101000100"
        bcLetters(51) = "101000010"
        bcLetters(52) = "100101000"
        bcLetters(53) = "100100100"
        bcLetters(54) = "100100010"
        bcLetters(55) = "101010000"
        bcLetters(56) = "100010010"
        bcLetters(57) = "100001010"  '9
        bcLetters(65) = "110101000"  'A
        bcLetters(66) = "110100100"  'B
        bcLetters(67) = "110100010"  'C
        bcLetters(68) = "110010100"
        bcLetters(69) = "110010010"
        bcLetters(70) = "110001010"
        bcLetters(71) = "101101000"
        bcLetters(72) = "101100100"  'H
        bcLetters(73) = "101100010"  'I
        bcLetters(74) = "100110100"
        bcLetters(75) = "100011010"
        bcLetters(76) = "101011000"  'L
        bcLetters(77) = "101001100"  'M
        bcLetters(78) = "101000110"  'N
        bcLetters(79) = "100101100"  'O
        bcLetters(80) = "100010110"  'P
        bcLetters(81) = "110110100"
        bcLetters(82) = "110110010"
        bcLetters(83) = "110101100"  'S
        bcLetters(84) = "110100110"  'T
        bcLetters(85) = "110010110"  'U
        bcLetters(86) = "110011010"
        bcLetters(87) = "101101100"  'W
        bcLetters(88) = "101100110"  'X
        bcLetters(89) = "100110110"  'Y
        bcLetters(90) = "100111010"  'Z

        Dim cCodeSymbC As Integer
        Dim cCodeSymbC_Chars As String = ""
        Dim cCodeSymbC_Bars As String = ""
        ' Both check calls run before GetExtendedCodes, so they see the table with only the base
        ' entries. The K calculation also takes the C result.
        AFP2DC_DrawBBC_Code93_GetCheckDigit_C(bdaBCdata, bcLetters, cCodeSymbC_Chars, cCodeSymbC, cCodeSymbC_Bars)
        Dim cCodeSymbK As Integer
        Dim cCodeSymbK_Chars As String = ""
        Dim cCodeSymbK_Bars As String = ""
        AFP2DC_DrawBBC_Code93_GetCheckDigit_K(bdaBCdata, bcLetters, cCodeSymbC, cCodeSymbK_Chars, cCodeSymbK, cCodeSymbK_Bars)
        ' This fills in two-pattern shift sequences for the other characters, and it overwrites
        ' some base entries such as 36, 37, 42, 43 and 47.
        AFP2DC_DrawBBC_Code93_GetExtendedCodes(bcLetters, False)
        Dim bcString As String = ""
        Dim ascValue As Integer = 0
        Dim x As Integer = 0
        cLen = bdaBCdata.Length
        For x = 1 To cLen
            ascValue = Asc(Mid(bdaBCdata, x, 1))
            ' A character with no table entry concatenates as an empty string, so it adds only a
            ' separator and draws nothing.
            bcString &= bcLetters(ascValue) & " "
        Next
        bcString = Trim(bcString)
        bcString &= " " & cCodeSymbC_Bars & " " & cCodeSymbK_Bars
        ' The same nine-module pattern is placed on both ends. A single "1" then adds one last
        ' narrow bar after it.
        bcString = "101011110 " & bcString & " 101011110 1" 'Add start/stop code and termination bar

        Dim actPrintPos As Double = bddXpos
        Dim actPrintPosY As Double = bddYpos
        cLen = bcString.Length
        ' Unlike the other routines, every non-space digit is one narrow module. A "1" draws a bar
        ' and a "0" leaves a gap, while spaces add no width.
        For x = 1 To cLen
            If Mid(bcString, x, 1) = " " Then
                If showDebugMarks Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY - 30, (actPrintPos + 2) - 1, (actPrintPosY + bcHeight) + 30, RGB(255, 0, 0), False)
            Else
                If Mid(bcString, x, 1) = "1" Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY, (actPrintPos + barWidthNarrow) - 1, actPrintPosY + bcHeight, bddColor, False)
                actPrintPos += barWidthNarrow
            End If
        Next
        retWidth = actPrintPos - bddXpos
        retHeight = bcHeight
    End Sub

    ''' <summary>
    ''' Builds the extended entries by putting a prefix pattern before a base letter pattern, so
    ''' each one is 18 modules long. Code 93 uses fixed prefixes, and the Code 39 path reads them
    ''' from the table instead.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code93_GetExtendedCodes(ByRef charBars() As String, isCode39 As Boolean)
        Dim code39c1 As String = "111011010"    '<ctrl>
        Dim code39c2 As String = "100100110"    '<shift>
        Dim code39c3 As String = "111010110"    '<space>
        Dim code39c4 As String = "100110010"
        ' The Code 39 prefixes must be read before the loops below, because those loops overwrite
        ' entries 36, 37, 43 and 47.
        If isCode39 Then
            code39c1 = charBars(37)    '<ctrl>
            code39c2 = charBars(36)    '<shift>
            code39c3 = charBars(47)    '<space>
            code39c4 = charBars(43)
        End If

        charBars(0) = code39c1 & charBars(85)
        Dim e As Integer
        For e = 0 To (90 - 65)
            charBars(1 + e) = code39c2 & charBars(65 + e)
        Next
        ' Values 27–31 take the first prefix followed by letters A–E (65–69).
        For e = 0 To (31 - 27)
            charBars(27 + e) = code39c1 & charBars(65 + e)
        Next
        For e = 0 To (43 - 32)
            charBars(33 + e) = code39c3 & charBars(65 + e)
        Next
        charBars(47) = code39c3 & charBars(79)
        charBars(58) = code39c3 & charBars(90)
        ' Each of these loops takes five consecutive letters, moving on by five each time. Here
        ' 59–63 use letters 70–74, then 91–95 use 75–79, and 123–127 use 80–84.
        For e = 0 To (63 - 59)
            charBars(59 + e) = code39c1 & charBars(65 + e + (90 - 85))
        Next
        charBars(64) = code39c1 & charBars(86)

        For e = 0 To (69 - 65)
            charBars(91 + e) = code39c1 & charBars(65 + e + (90 - 85) + (90 - 85))
        Next
        charBars(96) = code39c1 & charBars(87)
        ' Values 97–122 use the fourth prefix with A–Z, so "a" (97) becomes the prefix plus the
        ' pattern for "A".
        For e = 0 To (90 - 65)
            charBars(97 + e) = code39c4 & charBars(65 + e)
        Next

        For e = 0 To (69 - 65)
            charBars(123 + e) = code39c1 & charBars(65 + e + (90 - 85) + (90 - 85) + (90 - 85))
        Next
    End Sub

    ''' <summary>
    ''' Draws a placeholder instead of a symbol: a black box, a white inner box, and two diagonal
    ''' lines. The size stands in for the barcode's footprint.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Unsupported(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, draw2D As Boolean)
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.009
        Dim bcHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim barWidthNarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim barWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim actPrintPos As Double = bddXpos
        Dim actPrintPosY As Double = bddYpos
        Dim actWidth As Integer
        Dim actHeight As Integer
        ' A 2D placeholder is a fixed 0.24 inch square, which is 72 by 72 units at 300 dpi.
        If draw2D Then
            actWidth = bddDPIx * 0.24 '0.24 inch wide
            actHeight = bddDPIy * 0.24 '0.24 inch high
        Else
            ' A 1D placeholder assumes about ten characters per inch. For example, 20 characters
            ' at 300 dpi give 600 units, and the height is the bar height.
            actWidth = (bddDPIx * bdaBCdata.Length / 10) 'Use average 10 bytes per inch
            actHeight = bcHeight
        End If

        ' The white box starts 10% in from the left and top edges. Its right and bottom edges are
        ' pulled in by 20%.
        Dim actWidthEmpty As Double = actWidth * 0.1
        Dim actHeightEmpty As Double = actHeight * 0.1

        hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY, (actPrintPos + actWidth), actPrintPosY + actHeight, RGB(0, 0, 0), False)
        hDC_DrawRect(barcodeDC, actPrintPos + actWidthEmpty, actPrintPosY + actHeightEmpty, ((actPrintPos + actWidth) - actWidthEmpty * 2), (actPrintPosY + actHeight) - actHeightEmpty * 2, RGB(255, 255, 255), False)
        ' The two lines cross corner to corner, and barWidthNarrow is passed as the width
        ' argument.
        hDC_DrawLine(barcodeDC, actPrintPos, actPrintPosY, (actPrintPos + actWidth), (actPrintPosY + actHeight) - 1, barWidthNarrow, RGB(0, 0, 0))
        hDC_DrawLine(barcodeDC, (actPrintPos + actWidth), actPrintPosY, actPrintPos, (actPrintPosY + actHeight) - 1, barWidthNarrow, RGB(0, 0, 0))

        retWidth = actWidth
        retHeight = actHeight
    End Sub

    Private Sub AFP2DC_DrawBBC_Codabar(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' The Codabar default module is 0.007 inch. With the default ratio of 2.25 at 300 dpi,
        ' that gives a narrow width of CInt(2.1) = 2 and a wide width of CInt(4.725) = 5.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.007
        Dim bcHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim barWidthNarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim barWidthWide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Each entry has seven width digits, alternating bar and space starting with a bar. A "2"
        ' is drawn at the wide width. Lowercase and uppercase start/stop letters share patterns.
        Dim bcLetters(255) As String
        bcLetters(36) = "1122111"   '$
        bcLetters(42) = "1112122"   '*
        bcLetters(43) = "1121212"   '+
        bcLetters(45) = "1112211"   '-
        bcLetters(46) = "2121211"   '.
        bcLetters(47) = "2121112"   '/
        bcLetters(48) = "1111122"   '0
        bcLetters(49) = "1111221"   '1
        bcLetters(50) = "1112112"   '2
        bcLetters(51) = "2211111"   '3
        bcLetters(52) = "1121121"   '4
        bcLetters(53) = "2111121"   '5
        bcLetters(54) = "1211112"   '6
        bcLetters(55) = "1211211"   '7
        bcLetters(56) = "1221111"   '8
        bcLetters(57) = "2112111"   '9
        bcLetters(58) = "2111212"   ':
        bcLetters(97) = "1122121"   'a
        bcLetters(98) = "1212112"   'b
        bcLetters(99) = "1112122"   'c
        bcLetters(100) = "1112221"   'd
        bcLetters(101) = "1112221"   'e
        bcLetters(110) = "1212112"   'n
        bcLetters(116) = "1122121"   't
        bcLetters(65) = "1122121"   'A
        bcLetters(66) = "1212112"   'B
        bcLetters(67) = "1112122"    'C
        bcLetters(68) = "1112221"    'D
        bcLetters(69) = "1112221"   'E
        bcLetters(78) = "1212112"   'N
        bcLetters(84) = "1122121"   'T

        ' Only modifier 2 adds the check character, placed before the stop character.
        Select Case bddModifier
            Case 1
            Case 2
                ' The check character is looked up by position, so a value of 10 gives "-". It is
                ' inserted before the last character, and for empty data Math.Max keeps the index
                ' at 0.
                bdaBCdata = bdaBCdata.Insert(Math.Max(bdaBCdata.Length - 1, 0), Mid("0123456789-$:/.+", AFP2DC_DrawBBC_Codabar_GetCheckDigit(bdaBCdata) + 1, 1))
        End Select
        Dim bcString As String = ""
        Dim ascValue As Integer = 0
        Dim x As Integer = 0
        For x = 1 To bdaBCdata.Length
            ascValue = Asc(Mid(bdaBCdata, x, 1))
            ' Any character missing from the table, including "0" to "9" mapped elsewhere, would
            ' add just a separator; only the listed values produce bars.
            bcString &= bcLetters(ascValue) & " "
        Next
        bcString = Trim(bcString)

        Dim actWidth As Double = 0
        Dim actPrintPos As Double = bddXpos
        Dim actPrintPosY As Double = bddYpos
        Dim inBar As Boolean = True
        For x = 1 To bcString.Length
            If Mid(bcString, x, 1) = " " Then
                ' A space here is a narrow gap between characters. It resets inBar, so each
                ' character starts with a bar even though the patterns have an odd length.
                actWidth = barWidthNarrow
                inBar = True
                If showDebugMarks Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY - 30, (actPrintPos + 2) - 1, (actPrintPosY + bcHeight) + 30, RGB(255, 0, 0), False)
            Else
                actWidth = Val(Mid(bcString, x, 1)) * barWidthNarrow
                ' A wide element uses the rounded wide width instead of twice the narrow width.
                ' For example, that is 5 units rather than 4 at the defaults above.
                If Mid(bcString, x, 1) = "2" Then actWidth = barWidthWide
                If inBar Then hDC_DrawRect(barcodeDC, actPrintPos, actPrintPosY, (actPrintPos + actWidth) - 1, actPrintPosY + bcHeight, bddColor, False)
                inBar = Not inBar
            End If
            actPrintPos += actWidth
        Next
        ' The width includes the narrow gaps between characters but no gap after the last one.
        retWidth = actPrintPos - bddXpos
        retHeight = bcHeight
    End Sub

End Class
