' Renders barcode symbols as filled rectangles on a device context through hDC_DrawRect, plus a
' weighted modulo-11 check-digit helper. The two 2-of-5 drawers expand each digit into a five-bit
' wide/narrow pattern. One draws every bit as a bar with a fixed narrow gap; the other alternates
' bars and spaces. The two 2-digit supplement drawers encode digits as module run lengths and can
' first draw a full UPC or EAN symbol beside them, using its returned size to place themselves.
' Every drawer replaces sentinel sizes with defaults, converts inches to device pixels, and
' reports the drawn width and height through ByRef arguments.
Imports DataMatrix.net
Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    ''' <summary>
    ''' Returns the plain remainder of a weighted digit sum divided by 11, so the result ranges from
    ''' 0 to 10. For "12", digit 2 gets weight 2 and digit 1 gets weight 3, giving 7 Mod 11 = 7.
    ''' Empty data skips the loop and yields 0.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(ByVal bdaBCdata As String) As Integer
        Dim C As Integer
        Dim R As Integer
        Dim Sum As Integer
        Const Max As Integer = 9
        Dim Weight As Integer
        Dim c_str As String
        Dim i As Integer
        Sum = 0
        Weight = 2 ' the weight will start at 2 and will ascend to 9 (max)
        c_str = ""

        ' Walks from the rightmost character to the left, so the weight sequence is anchored at
        ' the end of the data. Val turns any non-digit character into 0, so it adds nothing to the
        ' sum.
        For i = bdaBCdata.Length To 1 Step -1
            Sum = Sum + CInt(Val(Mid(bdaBCdata, i, 1)) * Weight)
            Weight = Weight + 1
            If Weight > Max Then Weight = 2 ' Reset the weight to 2
        Next i

        '/* Modulo 11 check */
        C = 11
        ' The remainder itself is returned; it is not subtracted from 11.
        R = Sum Mod C 'remainder
        Return R ' Return the check digit
    End Function

    ''' <summary>
    ''' Draws each digit as five bars that are all the same colour. A "0" bit is a narrow bar and a
    ''' "1" bit is a wide bar, and every bar is followed by one narrow gap. The spaces between digit
    ''' patterns draw nothing and do not move x.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_2of5ind(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        ' 65535 in the height, multiplier or ratio and 255 in the module width act as "use
        ' default" markers. They fall back to 0.24 in tall, a 3:1 ratio and a 0.01 in module.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.24
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 3
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.01

        ' Inches become whole device pixels through CInt, which rounds. At 300 DPI with the
        ' defaults, the narrow element is 3 px, the wide element is 9 px and the height is 72 px.
        Dim bddHeight_calc As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddNarrowWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddWideWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        ' Indexed by character code, so only '0' to '9' have patterns. Any other character looks
        ' up Nothing, which concatenates as an empty string, so that character is silently dropped
        ' from the symbol.
        Dim descriptor(255) As String
        Dim i As Integer
        descriptor(Asc("0")) = "00110"
        descriptor(Asc("1")) = "10001"
        descriptor(Asc("2")) = "01001"
        descriptor(Asc("3")) = "11000"
        descriptor(Asc("4")) = "00101"
        descriptor(Asc("5")) = "10100"
        descriptor(Asc("6")) = "01100"
        descriptor(Asc("7")) = "00011"
        descriptor(Asc("8")) = "10010"
        descriptor(Asc("9")) = "01010"
        i = 0

        ' Only modifier 2 changes the data: it appends the digit returned by
        ' AFP2DC_DrawBBC_UPC_GetCheckDigit before encoding. Modifiers 0, 1 and any other value
        ' encode the data as given.
        Select Case bddModifier
            Case 0 'none
            Case 1 'none
            Case 2
                Dim checkdigit As Integer
                checkdigit = Me.AFP2DC_DrawBBC_UPC_GetCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & checkdigit
        End Select

        Dim binaryData As String
        binaryData = "" 'output for debug
        Dim tempVal As Integer
        tempVal = 0 'num value of character
        For i = 1 To bdaBCdata.Length
            tempVal = Asc(Mid(bdaBCdata, i, 1))
            binaryData = binaryData & descriptor(tempVal) & " "
        Next
        binaryData = Trim(binaryData)
        ' Trim removes the trailing separator before the start pattern (wide, wide, narrow) and
        ' the stop pattern (wide, narrow, wide) are wrapped around the digits.
        binaryData = "110 " & binaryData & " 101" ' start and stop patterns
        Dim xWholeLen As Double
        Dim x As Double
        Dim y As Double
        Dim b As Boolean
        xWholeLen = 0 'width of current element
        x = bddXpos
        y = bddYpos
        b = True
        ' The x position only advances on "0" and "1". With the defaults at 300 DPI, a digit with
        ' two wide bits takes 3×(3+3) + 2×(9+3) = 42 px.
        For i = 1 To binaryData.Length
            Select Case Mid(binaryData, i, 1)
                ' The separator only marks a red debug line; it adds no width, so digit patterns
                ' sit directly next to each other.
                Case " "
                    If showDebugMarks = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + bddHeight_calc) + 30, RGB(255, 0, 0))
                    End If
                Case "0"
                    hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddNarrowWidth_calc) - 1, CInt(y + bddHeight_calc), bddColor)
                    x = x + bddNarrowWidth_calc
                    x = x + bddNarrowWidth_calc
                Case "1"
                    hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddWideWidth_calc) - 1, CInt(y + bddHeight_calc), bddColor)
                    x = x + bddWideWidth_calc
                    x = x + bddNarrowWidth_calc
            End Select
        Next

        ' Includes the narrow gap that follows the last stop bar. The height is the element height
        ' only, since the multiplier is not applied here.
        retWidth = x - bddXpos
        retHeight = CInt(bddHeight_calc)
    End Sub


    ''' <summary>
    ''' Uses the same digit table as the drawer above, but reads each five-bit pattern as
    ''' alternating bar, space, bar, space, bar, with each element narrow or wide. Digit patterns
    ''' are separated by one narrow space.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_2of5mat(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.24
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 3
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.01

        Dim bddHeight_calc As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddNarrowWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddWideWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim descriptor(255) As String
        Dim i As Integer
        descriptor(Asc("0")) = "00110"
        descriptor(Asc("1")) = "10001"
        descriptor(Asc("2")) = "01001"
        descriptor(Asc("3")) = "11000"
        descriptor(Asc("4")) = "00101"
        descriptor(Asc("5")) = "10100"
        descriptor(Asc("6")) = "01100"
        descriptor(Asc("7")) = "00011"
        descriptor(Asc("8")) = "10010"
        descriptor(Asc("9")) = "01010"
        i = 0

        Select Case bddModifier
            Case 0 'none
            Case 1 'none
            Case 2
                Dim checkdigit As Integer
                checkdigit = Me.AFP2DC_DrawBBC_UPC_GetCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & checkdigit
        End Select

        Dim binaryData As String
        binaryData = "" 'output for debug
        Dim tempVal As Integer
        tempVal = 0 'num value of character
        For i = 1 To bdaBCdata.Length
            tempVal = Asc(Mid(bdaBCdata, i, 1))
            binaryData = binaryData & descriptor(tempVal) & " "
        Next
        binaryData = Trim(binaryData)
        ' "10000" reads as wide bar, narrow space, narrow bar, narrow space, narrow bar. It is
        ' used both as the start pattern and as the stop pattern.
        binaryData = "10000 " & binaryData & " 10000" ' start and stop patterns
        Dim xWholeLen As Double
        Dim x As Double
        Dim y As Double
        Dim b As Boolean
        xWholeLen = 0 'width of current element
        x = bddXpos
        y = bddYpos
        ' b is True when the next element is a bar. It starts True and is reset by every
        ' separator, so each pattern begins with a bar whatever came before.
        b = True
        For i = 1 To binaryData.Length
            Select Case Mid(binaryData, i, 1)
                ' The separator is the inter-character gap of one narrow width. The debug mark is
                ' drawn after the advance, at the start of the next pattern.
                Case " "
                    x = x + bddNarrowWidth_calc
                    If showDebugMarks = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + bddHeight_calc) + 30, RGB(255, 0, 0))
                    End If
                    b = True
                ' Spaces are never drawn but still advance x by their narrow or wide width.
                ' Toggling b after every element keeps the bar/space alternation within the
                ' pattern.
                Case "0"
                    If b = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddNarrowWidth_calc) - 1, CInt(y + bddHeight_calc), bddColor)
                    End If
                    x = x + bddNarrowWidth_calc
                    b = Not (b)
                Case "1"
                    If b = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddWideWidth_calc) - 1, CInt(y + bddHeight_calc), bddColor)
                    End If
                    x = x + bddWideWidth_calc
                    b = Not (b)
            End Select
        Next

        ' Each pattern has five elements and ends on a bar, so the width stops exactly at the
        ' right edge of the final stop bar.
        retWidth = x - bddXpos
        retHeight = CInt(bddHeight_calc)
    End Sub


    ''' <summary>
    ''' Draws a 2-digit supplement for UPC symbols, with defaults of 0.6 in height, 0.013 in module
    ''' and a 2.25 ratio. Modifier 1 first draws a UPC-A symbol from characters 1 to 11 and takes
    ''' characters 12 to 13 as the supplement. Modifier 2 first draws a UPC-E symbol from characters
    ''' 1 to 10 and takes characters 11 to 12. Any other modifier draws only the supplement, from
    ''' the data as given.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_UPC2(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.6
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        Dim bddHeight_calc As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddNarrowWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddWideWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim i As Integer
        i = 0

        Dim supp2_width As Integer
        Dim supp2_height As Integer
        supp2_width = 0
        supp2_height = 0

        ' The defaults are already resolved at this point, so the main symbol receives concrete
        ' sizes instead of sentinel values. It is drawn with modifier 0, and its width and height
        ' come back in supp2_width and supp2_height.
        Select Case bddModifier
            Case 0 'none
            Case 1
                Call AFP2DC_DrawBBC_UPCA(barcodeDC, Left(bdaBCdata, 11), bddWidth, bddHeight,
                                 bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches,
                                 bddElementHeight_Inches,
                                 bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, supp2_width, supp2_height, showDebugMarks)
                bdaBCdata = Mid(bdaBCdata, 12, 2)
                ' The supplement starts three narrow modules after the main symbol. For example, a
                ' 400 px main symbol with 4 px modules puts the supplement at bddXpos + 412.
                supp2_width = supp2_width + bddNarrowWidth_calc * 3
                bddXpos = bddXpos + supp2_width
                ' Vertically centres the supplement against the main symbol. If the main symbol
                ' reported 230 px and the supplement is 180 px, y moves down by 115 − 90 = 25.
                bddYpos = CInt(bddYpos + (supp2_height / 2) - (bddHeight_calc / 2))
            Case 2
                Call AFP2DC_DrawBBC_UPCE(barcodeDC, Left(bdaBCdata, 10), bddWidth, bddHeight,
                                 bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches,
                                 bddElementHeight_Inches,
                                 bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, supp2_width, supp2_height, showDebugMarks)
                bdaBCdata = Mid(bdaBCdata, 11, 2)
                supp2_width = supp2_width + bddNarrowWidth_calc * 3
                bddXpos = bddXpos + supp2_width
                bddYpos = CInt(bddYpos + (supp2_height / 2) - (bddHeight_calc / 2))
        End Select

        ' Each entry lists four run widths in modules, space first, and each entry totals 7
        ' modules. codeC and codeD hold the two alternative patterns for each digit.
        Dim codeC(255) As String
        Dim codeD(255) As String
        'set up variables for 2 digit EAN
        codeC(Asc("0")) = "3211"
        codeC(Asc("1")) = "2221"
        codeC(Asc("2")) = "2122"
        codeC(Asc("3")) = "1411"
        codeC(Asc("4")) = "1132"
        codeC(Asc("5")) = "1231"
        codeC(Asc("6")) = "1114"
        codeC(Asc("7")) = "1312"
        codeC(Asc("8")) = "1213"
        codeC(Asc("9")) = "3112"
        codeD(Asc("0")) = "1123"
        codeD(Asc("1")) = "1222"
        codeD(Asc("2")) = "2212"
        codeD(Asc("3")) = "1141"
        codeD(Asc("4")) = "2311"
        codeD(Asc("5")) = "1321"
        codeD(Asc("6")) = "4111"
        codeD(Asc("7")) = "2131"
        codeD(Asc("8")) = "3121"
        codeD(Asc("9")) = "2113"

        Dim binaryData As String
        ' The leading "1" is a one-module space, because b starts False. "112" then draws a
        ' 1-module bar, a 1-module space and a 2-module bar.
        binaryData = "1112 " 'show quiet (skip from start to first end) then start
        Dim tempVal As Integer
        tempVal = 0 'num value of character
        ' The numeric value Mod 4 chooses which table each digit uses: 0 gives C,C, 1 gives C,D, 2
        ' gives D,C and 3 gives D,D. For "05", 5 Mod 4 = 1, so 0 comes from codeC and 5 from
        ' codeD. Data shorter than two characters makes Asc receive an empty string, which raises
        ' an error.
        Select Case CInt(Val(bdaBCdata)) Mod 4
            Case 0
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeC(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeC(tempVal)
            Case 1
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeC(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeD(tempVal)
            Case 2
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeD(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeC(tempVal)
            Case 3
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeD(tempVal) & " "
                ' "11" is the one-module space plus one-module bar between the digits. It follows
                ' the separator directly, so it starts on a space.
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeD(tempVal)
        End Select
        binaryData = Trim(binaryData)
        Dim bddWidthModifier As Double
        Dim xTotalLen As Double
        Dim xWholeLen As Double
        Dim x As Double
        Dim y As Double
        Dim b As Boolean
        bddWidthModifier = 0
        xTotalLen = 0 'x total length calculation
        xWholeLen = 0 'width of current element
        x = bddXpos
        y = bddYpos
        ' Each digit in the string is a run width in narrow modules. Elements alternate space and
        ' bar starting with a space, and every separator restarts the alternation on a space.
        b = False

        For i = 1 To binaryData.Length
            Select Case Mid(binaryData, i, 1)
                Case " "
                    bddWidthModifier = 0
                    b = False
                    If showDebugMarks = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + bddHeight_calc) + 30, RGB(255, 0, 0))
                    End If
                Case Else
                    ' Val of the digit times the narrow pixel width gives the element width. At
                    ' 300 DPI, 0.013 in rounds to 4 px, so the 21 modules of 5 + 7 + 2 + 7 come to
                    ' 84 px.
                    bddWidthModifier = Val(Mid(binaryData, i, 1)) * bddNarrowWidth_calc
                    If b = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddWidthModifier) - 1, CInt(y + bddHeight_calc), bddColor)
                    End If
                    b = Not (b)
                    x = x + bddWidthModifier
            End Select
        Next

        ' supp2_width already holds the main symbol width plus the three-module gap, because
        ' bddXpos was shifted by it. The sum is therefore the combined width measured from the
        ' original x.
        retWidth = CInt(x - bddXpos) + supp2_width
        retHeight = CInt(bddHeight_calc) + supp2_height
        ' When a main symbol was drawn, its height replaces the summed height. When only the
        ' supplement was drawn, supp2_height is 0 and the supplement height stands.
        If supp2_height <> 0 Then
            retHeight = supp2_height 'set this value to prevent clipping of shorter companion codes
        End If

    End Sub

    ''' <summary>
    ''' Same 2-digit supplement encoding as the UPC version, but for EAN. Modifier 1 first draws an
    ''' EAN-13 symbol from characters 1 to 12 and takes characters 13 to 14 as the supplement. Every
    ''' other modifier draws the supplement alone.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN2(ByVal barcodeDC As IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.6
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        Dim bddHeight_calc As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddNarrowWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddWideWidth_calc As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim i As Integer
        i = 0

        Dim supp2_width As Integer
        Dim supp2_height As Integer
        supp2_width = 0
        supp2_height = 0

        Select Case bddModifier
            Case 0 'none
            Case 1
                ' The EAN-13 symbol is drawn first with modifier 0. Its reported size then sets
                ' the gap and the vertical centring exactly as in the UPC supplement.
                Call AFP2DC_DrawBBC_EAN13(barcodeDC, Left(bdaBCdata, 12), bddWidth, bddHeight,
                                 bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches,
                                 bddElementHeight_Inches,
                                 bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, supp2_width, supp2_height, showDebugMarks)
                bdaBCdata = Mid(bdaBCdata, 13, 2)
                supp2_width = supp2_width + bddNarrowWidth_calc * 3
                bddXpos = bddXpos + supp2_width
                bddYpos = CInt(bddYpos + (supp2_height / 2) - (bddHeight_calc / 2))
        End Select

        Dim codeC(255) As String
        Dim codeD(255) As String
        'set up variables for 2 digit EAN
        codeC(Asc("0")) = "3211"
        codeC(Asc("1")) = "2221"
        codeC(Asc("2")) = "2122"
        codeC(Asc("3")) = "1411"
        codeC(Asc("4")) = "1132"
        codeC(Asc("5")) = "1231"
        codeC(Asc("6")) = "1114"
        codeC(Asc("7")) = "1312"
        codeC(Asc("8")) = "1213"
        codeC(Asc("9")) = "3112"
        codeD(Asc("0")) = "1123"
        codeD(Asc("1")) = "1222"
        codeD(Asc("2")) = "2212"
        codeD(Asc("3")) = "1141"
        codeD(Asc("4")) = "2311"
        codeD(Asc("5")) = "1321"
        codeD(Asc("6")) = "4111"
        codeD(Asc("7")) = "2131"
        codeD(Asc("8")) = "3121"
        codeD(Asc("9")) = "2113"

        Dim binaryData As String
        binaryData = "1112 " 'show quiet (skip from start to first end) then start
        Dim tempVal As Integer
        tempVal = 0 'num value of character
        ' The table choice follows the same Mod 4 rule. For example, "12" gives 12 Mod 4 = 0, so
        ' both digits come from codeC.
        Select Case CInt(Val(bdaBCdata)) Mod 4
            Case 0
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeC(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeC(tempVal)
            Case 1
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeC(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeD(tempVal)
            Case 2
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeD(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeC(tempVal)
            Case 3
                tempVal = Asc(Mid(bdaBCdata, 1, 1))
                binaryData = binaryData & codeD(tempVal) & " "
                binaryData = binaryData & "11"
                tempVal = Asc(Mid(bdaBCdata, 2, 1))
                binaryData = binaryData & codeD(tempVal)
        End Select
        binaryData = Trim(binaryData)
        Dim bddWidthModifier As Double
        Dim xTotalLen As Double
        Dim xWholeLen As Double
        Dim x As Double
        Dim y As Double
        Dim b As Boolean
        bddWidthModifier = 0
        xTotalLen = 0 'x total length calculation
        xWholeLen = 0 'width of current element
        x = bddXpos
        y = bddYpos
        b = False

        For i = 1 To binaryData.Length
            Select Case Mid(binaryData, i, 1)
                Case " "
                    bddWidthModifier = 0
                    b = False
                    If showDebugMarks = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + bddHeight_calc) + 30, RGB(255, 0, 0))
                    End If
                Case Else
                    bddWidthModifier = Val(Mid(binaryData, i, 1)) * bddNarrowWidth_calc
                    If b = True Then
                        hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + bddWidthModifier) - 1, CInt(y + bddHeight_calc), bddColor)
                    End If
                    b = Not (b)
                    x = x + bddWidthModifier
            End Select
        Next
        ' The combined width covers the main symbol, the three-module gap and the supplement. When
        ' an EAN-13 was drawn, the height is taken from it alone.
        retWidth = CInt(x - bddXpos) + supp2_width
        retHeight = CInt(bddHeight_calc) + supp2_height
        If supp2_height <> 0 Then
            retHeight = supp2_height 'set this value to prevent clipping of shorter companion codes
        End If
    End Sub

End Class
