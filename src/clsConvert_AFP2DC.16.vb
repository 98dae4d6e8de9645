' Draws five-digit add-on bar codes onto a device context, either alone or to the right of a main
' symbol drawn first by the EAN-13, UPC-A or UPC-E routines of the same class. Each routine
' replaces sentinel parameter values with defaults and converts inch sizes to whole pixels using
' the DPI. It then picks a parity pattern for the five digits from
' AFP2DC_DrawBBC_EAN5_GetCheckDigit and builds that pattern as a string of module-width digits and
' spaces. The string is walked left to right, so widths alternate between gaps and rectangles
' filled by hDC_DrawRect. The combined width and height come back through retWidth and retHeight
' so the caller can size a bounding box.
Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable


    ''' <summary>
    ''' Renders an EAN five-digit add-on at bddXpos, bddYpos. With bddModifier 1 the data holds 12
    ''' main digits followed by the add-on: the first 12 go to AFP2DC_DrawBBC_EAN13 and the add-on
    ''' is placed after that symbol. With any other modifier, the first five characters of bdaBCdata
    ''' are drawn alone. bddWidth, bddHeight, bddElementHeightMult and bddWideToNarrowRatio affect
    ''' the drawing only through that EAN-13 call.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN5(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer,
                         bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer,
                         bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        ' Two unit widths, a one-module gap then a one-module bar, placed between adjacent digit
        ' characters.
        Const BCspace As String = "11"

        ' 65535 means "not specified" for the height multiplier, height and ratio, and 255 plays
        ' the same role for module width. The defaults are 1, 0.6 inch, 2.25 and 0.013 inch.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' An unspecified height also forces the multiplier back to 1, overriding any value passed
        ' for it.
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.6
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        ' Sizes are rounded to whole pixels once here, so every module in the symbol has the same
        ' width. For example, the defaults at 300 DPI give a height of 180 and a module of
        ' CInt(3.9) = 4.
        Dim EAN5_height As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim EAN5_module As Double = CInt(bddModuleWidth_Inches * bddDPIx)                'width of narrow bar
        Dim EAN5_modWide As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)     'width of WIDE bar

        ' Stay zero unless a main symbol is drawn. After that they carry that symbol's width (plus
        ' the gap) and its height, and both feed the returned size.
        Dim retXshift As Integer = 0
        Dim retYshift As Integer = 0

        Select Case bddModifier
            Case 0
            Case 1  'number system 5 add
                ' The main symbol is drawn at the original position with modifier 0. The code
                ' below treats the values left in retXshift and retYshift as that symbol's width
                ' and height.
                AFP2DC_DrawBBC_EAN13(barcodeDC, Left(bdaBCdata, 12), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, retXshift, retYshift, showDebugMarks)
                ' Characters 13 to 17 are the add-on. The per-digit Asc calls below need five
                ' characters here, because Asc of the empty string that Mid returns past the end
                ' raises an error.
                bdaBCdata = Mid(bdaBCdata, 13, 5)
                ' Three modules of clearance after the main symbol. For example, a 380 px main
                ' symbol with 4 px modules gives 380 + 12 = 392.
                retXshift = retXshift + (EAN5_module * 3)
                bddXpos += retXshift
                ' Centres the add-on vertically against the main symbol: with a 300 px main height
                ' and a 180 px add-on the y moves down by 150 - 90 = 60. The Double result is
                ' converted back into the Integer bddYpos.
                bddYpos += (retYshift / 2) - (EAN5_height / 2)
        End Select

        'Elements are indexed by the character code of the digit ("0" = 48 ... "9" = 57)
        Dim eanElements(255) As String
        ' Each entry is four module widths, read as gap, bar, gap, bar, and each sums to seven
        ' modules. The array has 256 slots so character codes up to 255 can index it; unset slots
        ' are Nothing, which concatenates as an empty string.
        eanElements(48) = "3211"
        eanElements(49) = "2221"
        eanElements(50) = "2122"
        eanElements(51) = "1411"
        eanElements(52) = "1132"
        eanElements(53) = "1231"
        eanElements(54) = "1114"
        eanElements(55) = "1312"
        eanElements(56) = "1213"
        eanElements(57) = "3112"

        ' The second parity set: each entry is the matching eanElements entry with its digits in
        ' reverse order, so it is also seven modules wide.
        Dim ES_Elements(255) As String
        ES_Elements(48) = "1123"
        ES_Elements(49) = "1222"
        ES_Elements(50) = "2212"
        ES_Elements(51) = "1141"
        ES_Elements(52) = "2311"
        ES_Elements(53) = "1321"
        ES_Elements(54) = "4111"
        ES_Elements(55) = "2131"
        ES_Elements(56) = "3121"
        ES_Elements(57) = "2113"

        'Use 11 for separator for all parts of bar code
        'Transform the first 5 digits into bar code characters
        Dim BCstartChar As String = "1112 "
        ' The start pattern 1112 draws gap 1, bar 1, gap 1, bar 2; the trailing space closes it
        ' before the first digit.
        Dim BCsection As String = BCstartChar

        Dim tmp_asc As Integer = 0
        Dim loopPos As Integer = 0
        ' The value from AFP2DC_DrawBBC_EAN5_GetCheckDigit chooses which positions use
        ' ES_Elements. Every case puts ES_Elements at exactly two of the five positions, with a
        ' different pair per case, and the check value itself is never drawn as a character. A
        ' result outside 0 to 9 matches no case, so only the start pattern is drawn.
        Select Case AFP2DC_DrawBBC_EAN5_GetCheckDigit(bdaBCdata)
            Case 0
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                ' Each of the first four digits appends its element, a space, then the separator;
                ' the fifth element is appended last with nothing after it.
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            ' Case 1 uses ES_Elements at positions 1 and 3; the remaining cases differ only in
            ' which pair of positions takes ES_Elements.
            Case 1
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 2
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 3
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 4
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 5
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 6
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 7
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 8
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 9
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
        End Select

        BCsection = Trim(BCsection)

        Dim barWidth As Double = 0

        ' plotXpos advances by every width, gaps included, so after the loop it sits at the right
        ' edge of the last element.
        Dim plotXpos As Double = bddXpos
        Dim plotYpos As Double = bddYpos

        ' Starting False makes the first width after the start, or after any space, a gap.
        Dim isBar As Boolean = False

        ' Walks the pattern one character at a time; every width character toggles between gap and
        ' bar.
        For loopPos = 1 To BCsection.Length
            ' A space marks an element boundary: it adds no width and resets the alternation so
            ' the next element again begins with a gap.
            If Mid(BCsection, loopPos, 1) = " " Then
                barWidth = 0
                isBar = False
                ' The debug mark is a 2 px red strip at each boundary, reaching 30 px above and
                ' below the bars.
                If showDebugMarks = True Then
                    hDC_DrawRect(barcodeDC, CInt(plotXpos), CInt(plotYpos) - 30, CInt(plotXpos + 2) - 1, CInt(plotYpos + EAN5_height) + 30, RGB(255, 0, 0), False)
                End If

            Else
                ' Val of a single digit gives its width in modules, which is then scaled to
                ' pixels; for example, "3" with a 4 px module is 12 px.
                barWidth = Val(Mid(BCsection, loopPos, 1))
                barWidth = barWidth * EAN5_module

                ' Only bar widths are filled, while gaps just advance plotXpos. The right edge
                ' ends one pixel before the x where the next width starts.
                If isBar = True Then
                    'Left, Top, Right, Bottom
                    hDC_DrawRect(barcodeDC, CInt(plotXpos), CInt(plotYpos), CInt(plotXpos + barWidth) - 1, CInt(plotYpos + EAN5_height), bddColor, False)
                End If

                ' Toggling after every width yields gap, bar, gap, bar within an element and
                ' across the 11 separator.
                isBar = Not isBar
                plotXpos += barWidth
            End If
        Next loopPos

        ' plotXpos - bddXpos is the add-on's own width, because bddXpos was already moved past the
        ' main symbol; adding retXshift covers the main symbol and the gap. The add-on is 5 + 5 x
        ' 7 + 4 x 2 = 48 modules, so with 4 px modules and a 392 px shift the result is 192 + 392
        ' = 584.
        retWidth = CInt(plotXpos - bddXpos) + retXshift     'Used to determine the bounding box width of the bar code
        retHeight = (EAN5_height)               'Used to determine the bounding box height of the bar code
        ' When a main symbol was drawn, its height is reported instead of the add-on's.
        If retYshift <> 0 Then retHeight = retYshift


    End Sub

    ''' <summary>
    ''' Same drawing as the EAN routine, with two front-end cases. Modifier 1 sends the first 11
    ''' characters to AFP2DC_DrawBBC_UPCA and takes characters 12 to 16 as the add-on; modifier 2
    ''' sends the first 10 to AFP2DC_DrawBBC_UPCE and takes 11 to 15. Parity also comes from
    ''' AFP2DC_DrawBBC_EAN5_GetCheckDigit. Any other modifier draws the first five characters alone.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_UPC5(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer,
                         bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer,
                         bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        Const BCspace As String = "11"

        ' Same sentinels and defaults as the EAN routine: 65535 for height, multiplier and ratio,
        ' and 255 for module width.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.6
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        ' At 600 DPI with the defaults, the height is 360 px and the module is CInt(7.8) = 8 px.
        Dim UPC5_height As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim UPC5_module As Double = CInt(bddModuleWidth_Inches * bddDPIx)                'width of narrow bar
        Dim UPC5_modWide As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)     'width of WIDE bar

        ' Remain zero when only the add-on is drawn, so the size computed at the end then covers
        ' the add-on alone.
        Dim retXshift As Integer = 0
        Dim retYshift As Integer = 0

        Select Case bddModifier
            Case 0
            Case 1  'UPC_A system add
                ' The UPC-A symbol is drawn with modifier 0 at the original position. Its width
                ' and height, as left in retXshift and retYshift, then place the add-on.
                AFP2DC_DrawBBC_UPCA(barcodeDC, Left(bdaBCdata, 11), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, retXshift, retYshift, showDebugMarks)
                ' Characters 12 to 16 follow the 11 main digits; five characters are needed for
                ' the Asc lookups below.
                bdaBCdata = Mid(bdaBCdata, 12, 5)
                ' With 8 px modules this adds a 24 px gap after the main symbol.
                retXshift = retXshift + (UPC5_module * 3)
                bddXpos += retXshift
                ' Vertical centring as in the EAN routine; a main symbol of the same height as the
                ' add-on gives a shift of zero.
                bddYpos += (retYshift / 2) - (UPC5_height / 2)

            Case 2  'UPC_E system add
                ' UPC-E path: ten characters go to the main symbol, so the add-on digits start at
                ' character 11.
                AFP2DC_DrawBBC_UPCE(barcodeDC, Left(bdaBCdata, 10), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, retXshift, retYshift, showDebugMarks)
                bdaBCdata = Mid(bdaBCdata, 11, 5)
                retXshift = retXshift + (UPC5_module * 3)
                bddXpos += retXshift
                bddYpos += (retYshift / 2) - (UPC5_height / 2)
        End Select

        'Elements are indexed by the character code of the digit ("0" = 48 ... "9" = 57)
        Dim eanElements(255) As String
        ' Same four-width elements as the EAN routine, entry for entry, so a change to one table
        ' needs the same change in the other routine.
        eanElements(48) = "3211"
        eanElements(49) = "2221"
        eanElements(50) = "2122"
        eanElements(51) = "1411"
        eanElements(52) = "1132"
        eanElements(53) = "1231"
        eanElements(54) = "1114"
        eanElements(55) = "1312"
        eanElements(56) = "1213"
        eanElements(57) = "3112"

        Dim ES_Elements(255) As String
        ' Reverse-digit counterparts of eanElements, forming the second parity set.
        ES_Elements(48) = "1123"
        ES_Elements(49) = "1222"
        ES_Elements(50) = "2212"
        ES_Elements(51) = "1141"
        ES_Elements(52) = "2311"
        ES_Elements(53) = "1321"
        ES_Elements(54) = "4111"
        ES_Elements(55) = "2131"
        ES_Elements(56) = "3121"
        ES_Elements(57) = "2113"

        'Use 11 for separator for all parts of bar code
        'Transform the first 5 digits into bar code characters
        Dim BCstartChar As String = "1112 "
        ' Starts with the same 1112 guard and trailing space as the EAN routine.
        Dim BCsection As String = BCstartChar

        Dim tmp_asc As Integer = 0
        Dim loopPos As Integer = 0
        ' The cases pair ES_Elements positions exactly as in the EAN routine, so both routines
        ' produce the same pattern for the same five digits.
        Select Case AFP2DC_DrawBBC_EAN5_GetCheckDigit(bdaBCdata)
            Case 0
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 1
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 2
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 3
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 4
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 5
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 6
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 7
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (eanElements(tmp_asc))
            Case 8
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
            Case 9
                tmp_asc = Asc(Mid(bdaBCdata, 1, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 2, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 3, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 4, 1))
                BCsection = BCsection & (eanElements(tmp_asc) & " ") : BCsection = BCsection & BCspace
                tmp_asc = Asc(Mid(bdaBCdata, 5, 1))
                BCsection = BCsection & (ES_Elements(tmp_asc))
        End Select

        BCsection = Trim(BCsection)

        Dim barWidth As Double = 0

        Dim plotXpos As Double = bddXpos
        Dim plotYpos As Double = bddYpos

        Dim isBar As Boolean = False

        For loopPos = 1 To BCsection.Length
            ' A space adds no width and restarts the alternation with a gap.
            If Mid(BCsection, loopPos, 1) = " " Then
                barWidth = 0
                isBar = False
                If showDebugMarks = True Then
                    hDC_DrawRect(barcodeDC, CInt(plotXpos), CInt(plotYpos) - 30, CInt(plotXpos + 2) - 1, CInt(plotYpos + UPC5_height) + 30, RGB(255, 0, 0), False)
                End If

            Else
                ' Each width digit times the module gives the pixel width; for example, "2" at an
                ' 8 px module is 16 px.
                barWidth = Val(Mid(BCsection, loopPos, 1))
                barWidth = barWidth * UPC5_module

                ' Bars are filled and gaps are left blank.
                If isBar = True Then
                    'Left, Top, Right, Bottom
                    hDC_DrawRect(barcodeDC, CInt(plotXpos), CInt(plotYpos), CInt(plotXpos + barWidth) - 1, CInt(plotYpos + UPC5_height), bddColor, False)
                End If

                ' The alternation carries across the 11 separator, so that separator always draws
                ' one gap then one bar.
                isBar = Not isBar
                plotXpos += barWidth
            End If
        Next loopPos

        ' With modifier 0, retXshift is 0 and this is the add-on width alone: 48 modules, or 384
        ' px at an 8 px module.
        retWidth = CInt(plotXpos - bddXpos) + retXshift     'Used to determine the bounding box width of the bar code
        retHeight = (UPC5_height)               'Used to determine the bounding box height of the bar code
        ' After a UPC-A or UPC-E main symbol, its height replaces the add-on height in the
        ' reported size.
        If retYshift <> 0 Then retHeight = retYshift


    End Sub
End Class
