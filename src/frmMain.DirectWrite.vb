' Draws four kinds of linear bar code (interleaved 2 of 5, UPC-A, UPC-E and a two-height
' POSTNET-style code) onto the device context passed in as barcodeDC. Each method follows the same
' steps. It swaps any size parameter equal to a marker value for a default, turns inches into
' whole pixels with the DPI values, and builds a text of element widths or flags with spaces
' between characters. It then walks that text left to right, moving a pen X and calling
' hDC_DrawRect for each dark element. Check digits come from AFP2DC_DrawBBC_UPC_GetCheckDigit,
' except in the POSTNET method, which computes its own. The methods share no state, and each
' reports its pixel width and height through retWidth and retHeight.
Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Draws the symbol with its top-left corner at (bddXpos, bddYpos). Each pair of characters
    ''' becomes one group of ten widths: the first character sets the five bars and the second sets
    ''' the five gaps between them.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_2of5int(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)
        'create an Interleaved 2 of 5: always a numeric data which has to be an even length.

        Dim pos As Integer
        Dim height As Double
        Dim scaleX As Double
        Dim scaleXwide As Double
        Dim i As Integer

        ' Each parameter equal to the marker value shown is replaced by a fixed default before any
        ' pixel math. A replaced element height also resets the multiplier to 1.
        If bddElementHeightMult = &HFFFF Then bddElementHeightMult = 1
        If bddElementHeight_Inches = &HFFFF Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = &HFFFF Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = &HFF Then bddModuleWidth_Inches = 0.009
        ' -------- set internal variables --------
        height = CInt(bddElementHeight_Inches * bddDPIy)
        scaleX = CInt(bddModuleWidth_Inches * bddDPIx)
        scaleXwide = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Indexed by character code, so only entries 48 to 57 (the characters "0" to "9") are set.
        ' Each entry lists five element widths: 1 for narrow, 2 for wide.
        Dim c2of5int(255) As String

        c2of5int(48) = "11221"
        c2of5int(49) = "21112"
        c2of5int(50) = "12112"
        c2of5int(51) = "22111"
        c2of5int(52) = "11212"
        c2of5int(53) = "21211"
        c2of5int(54) = "12211"
        c2of5int(55) = "11122"
        c2of5int(56) = "21121"
        c2of5int(57) = "12121"

        ' Modifier 1 keeps the data as given and modifier 2 appends a check digit. The check digit
        ' is added before the even-length padding below, so the padding counts it.
        If bddModifier = 1 Then

        ElseIf bddModifier = 2 Then 'This is CheckSum Value
            bdaBCdata &= AFP2DC_DrawBBC_UPC_GetCheckDigit(bdaBCdata)
        End If

        ' A leading zero makes the count even. For example, "123" becomes "0123" and is encoded as
        ' the pairs "01" and "23".
        If Len(bdaBCdata) Mod 2 = 1 Then 'only EVEN lengths allowed for 2of5int
            bdaBCdata = "0" + bdaBCdata
        End If

        Dim a As String
        Dim i1 As Integer
        Dim s1, s2 As String

        a = ""
        i1 = 0
        s1 = ""
        s2 = ""
        pos = 0
        'Interleaves the code
        For pos = 0 To bdaBCdata.Length - 1 Step 2
            i1 = Asc(bdaBCdata(pos))
            s1 = c2of5int(i1)
            i1 = Asc(bdaBCdata(pos + 1))
            s2 = c2of5int(i1)
            'put together if one of the couple contains more widths of 1
            For i = 1 To 5
                a += Mid(s1, i, 1)
                a += Mid(s2, i, 1)
            Next
            a += " "
        Next
        ' Only the last group's trailing space is removed, so single spaces still separate the
        ' groups.
        a = Trim(a)

        'finally put on the Start and Stop Codes
        a = "1111 " & a & " 211"

        Dim penX As Double
        Dim elementWidth As Double
        Dim Ypos3 As Double
        Dim TempTakip As Boolean
        'now loop through the string
        elementWidth = 0
        Ypos3 = bddYpos
        penX = bddXpos
        ' TempTakip flips after every element. Only bars are drawn; spaces just advance penX.
        TempTakip = True 'Program begins printing with STREAK,KOZA

        ' penX is the running left edge and grows by each element's pixel width. A space adds
        ' nothing and only resets TempTakip, so each group and the stop code start on a bar. At
        ' the example scale, one digit pair costs 2*(3*3 + 2*6) = 42 px.
        For pos = 1 To a.Length
            If Mid(a, pos, 1) = " " Then 'KOZA
                elementWidth = 0
                TempTakip = True 'Beginning of next char must be STREAK

                ' In debug mode, a red strip two pixels wide marks each group boundary, reaching
                ' 30 px above and below the bars; it does not move penX.
                If showDebugMarks = True Then hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3) - 30, CInt(penX + 2) - 1, CInt(Ypos3 + height) + 30, RGB(255, 0, 0), False)
            Else 'STREAK
                ' The width "2" is overridden with the separately rounded wide width rather than
                ' 2*scaleX, so a ratio such as 2.25 is kept (6 px, not 2*3 = 6 only by chance).
                elementWidth = Val(Mid(a, pos, 1)) * scaleX 'set normal width

                If Mid(a, pos, 1) = "2" Then
                    elementWidth = scaleXwide 'set expanded Width
                End If

                If TempTakip = True Then 'if true the 1 or 2 is a pixeled STREAK
                    ' The right edge stops one pixel short of penX + elementWidth, where the next
                    ' element begins.
                    hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3), CInt(penX + elementWidth) - 1, CInt(Ypos3 + height), bddColor, False)
                End If
                TempTakip = Not TempTakip
            End If
            penX += elementWidth
        Next
        ' Difference between the final pen position and the start, i.e. the sum of all element
        ' widths up to the end of the last stop bar.
        retWidth = CInt(penX - bddXpos)
        retHeight = CInt(height)
    End Sub

    ''' <summary>
    ''' Always appends a check digit, then encodes the first six characters as the left half and
    ''' every character from the seventh on as the right half. These sit between three-width guards,
    ''' with a five-width centre guard. Each digit pattern sums to seven modules, so eleven input
    ''' digits plus the check digit give 3 + 42 + 5 + 42 + 3 = 95 modules.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_UPCA(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)

        Dim pos As Integer
        Dim height As Double
        Dim scaleX As Double
        Dim scaleXnar As Double
        Dim i As Integer

        If bddElementHeightMult = &HFFFF Then bddElementHeightMult = 1
        If bddElementHeight_Inches = &HFFFF Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If bddWideToNarrowRatio = &HFFFF Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = &HFF Then bddModuleWidth_Inches = 0.013
        ' -------- set internal variables --------
        height = CInt(bddElementHeight_Inches * bddDPIy)
        scaleX = CInt(bddModuleWidth_Inches * bddDPIx)
        scaleXnar = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Four widths per digit in drawing order, looked up by character code. A non-digit
        ' character reads an unset entry, which concatenates as empty text and leaves only its
        ' space.
        Dim cUPCA(255) As String

        cUPCA(48) = "3211" '0
        cUPCA(49) = "2221" '1
        cUPCA(50) = "2122" '2
        cUPCA(51) = "1411" '3
        cUPCA(52) = "1132" '4
        cUPCA(53) = "1231" '5
        cUPCA(54) = "1114" '6
        cUPCA(55) = "1312" '7
        cUPCA(56) = "1213" '8
        cUPCA(57) = "3112" '9

        Dim i1 As Integer = 0

        ' bddModifier is not consulted here; the check digit is always appended and becomes the
        ' last right-half digit.
        bdaBCdata &= AFP2DC_DrawBBC_UPC_GetCheckDigit(bdaBCdata)
        '------------------------------------------------------
        Dim s1 As String = ""
        Dim i3 As Integer = 0
        ' Each pattern plus its space takes five positions. After the leading "111 ", the
        ' left-half separators therefore fall at positions 9, 14, …, 34 and the centre guard ends
        ' at 39, which the drawing loop relies on.
        For i1 = 1 To 6
            i3 = Asc(Mid(bdaBCdata, i1, 1))
            s1 &= cUPCA(i3) & " "
        Next
        s1 &= "11111 " 'middle GuardBarCode

        ' Every character past the sixth goes to the right half, so the data length decides how
        ' many right-half digits appear.
        For i1 = 7 To bdaBCdata.Length
            i3 = Asc(Mid(bdaBCdata, i1, 1))
            s1 &= cUPCA(i3) & " "
        Next
        s1 = Trim(s1)
        'finally put on the Start and Stop Codes
        s1 = "111 " & s1 & " 111" ' <--- left & Right GuardBarCodes are the same

        Dim penX As Double
        Dim elementWidth As Double
        Dim Ypos3 As Double
        Dim TempTakip As Boolean
        'now loop through the string
        elementWidth = 0
        Ypos3 = bddYpos
        penX = bddXpos
        TempTakip = True 'Program begins printing with 1,STREAK,SPACE,SPACE,STREAK...

        For pos = 1 To s1.Length
            If Mid(s1, pos, 1) = " " Then 'KOZA
                elementWidth = 0
                TempTakip = True 'Beginning of next char must be STREAK

                ' The separator at position 4 and those at 9–34 precede the left-half digits and
                ' the centre guard, so these start on a gap. The separator at 40 follows the
                ' centre guard, so right-half digits and the right guard start on a bar. The bound
                ' is tied to six left digits of four widths each.
                If pos < 40 And pos >= 4 Then
                    'MARKER BAR 32'LERDE DEGIL
                    TempTakip = False
                End If

                If showDebugMarks = True Then hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3) - 30, CInt(penX + 2) - 1, CInt(Ypos3 + height) + 30, RGB(255, 0, 0), False)
            Else 'STREAK
                ' There is no wide override here: a width digit from 1 to 4 multiplies the rounded
                ' module, so "3" gives 12 px at 4 px per module.
                elementWidth = Val(Mid(s1, pos, 1)) * scaleX 'set normal width

                If TempTakip = True Then 'if true the 1 or 2 is a pixeled STREAK
                    hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3), CInt(penX + elementWidth) - 1, CInt(Ypos3 + height), bddColor, False)
                End If
                TempTakip = Not TempTakip
            End If
            penX += elementWidth
        Next
        ' penX only grows by whole-pixel amounts, so converting it to Integer loses no fraction.
        retWidth = penX - bddXpos
        retHeight = height
    End Sub

    ''' <summary>
    ''' Places the data behind a leading "0" with a dash after the first five characters and
    ''' computes a check digit over that number. It then compresses the number to six digits using
    ''' zero-run patterns. The check digit chooses which of the six digit patterns pass through
    ''' String_Reverse; it is not drawn as a pattern of its own.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_UPCE(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)

        Dim pos As Integer
        Dim height As Double
        Dim scaleX As Double
        Dim scaleXnar As Double

        If bddElementHeightMult = &HFFFF Then bddElementHeightMult = 1
        If bddElementHeight_Inches = &HFFFF Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If bddWideToNarrowRatio = &HFFFF Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = &HFF Then bddModuleWidth_Inches = 0.013
        ' -------- set internal variables --------
        height = CInt(bddElementHeight_Inches * bddDPIy)
        scaleX = CInt(bddModuleWidth_Inches * bddDPIx)
        scaleXnar = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim cUPCA(255) As String

        cUPCA(48) = "3211" '0
        cUPCA(49) = "2221" '1
        cUPCA(50) = "2122" '2
        cUPCA(51) = "1411" '3
        cUPCA(52) = "1132" '4
        cUPCA(53) = "1231" '5
        cUPCA(54) = "1114" '6
        cUPCA(55) = "1312" '7
        cUPCA(56) = "1213" '8
        cUPCA(57) = "3112" '9

        Dim i1 As Integer = 0

        Dim i2 As Integer
        ' With ten input digits d1..d10: position 1 is "0", 2–6 hold d1–d5, 7 is the dash, 8–12
        ' hold d6–d10 and 13 the check digit. The Mid offsets below depend on this layout.
        ' Example: "1200000789" gives "012000-00789".
        Dim sUPCE As String = "0" + Left(bdaBCdata, 5) + "-" + Mid(bdaBCdata, 6)
        ' The dash is removed so the check digit is computed over the digits only; &= then appends
        ' i2 as text.
        i2 = AFP2DC_DrawBBC_UPC_GetCheckDigit(Replace(sUPCE, "-", ""))
        sUPCE &= i2
        '------------------------------------------------------
        Dim pre1 As Integer
        Dim sUPCA As String = ""
        ' Every test runs in turn, so when several patterns occur the last matching one sets
        ' sUPCA; if none matches, sUPCA stays empty. Example: "012000-00789" matches only
        ' "000-00", giving "12" & "789" & "0" = "127890".
        pre1 = InStr(1, sUPCE, "000-00")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 2) & Mid(sUPCE, 10, 3) & "0"
        pre1 = InStr(1, sUPCE, "100-00")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 2) & Mid(sUPCE, 10, 3) & "1"
        pre1 = InStr(1, sUPCE, "200-00")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 2) & Mid(sUPCE, 10, 3) & "2"
        ' With d4–d5 and d6–d8 all zero, the result keeps d1–d3 and the last two digits, then adds
        ' "3".
        pre1 = InStr(1, sUPCE, "00-000")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 3) & Mid(sUPCE, 11, 2) & "3"
        pre1 = InStr(1, sUPCE, "0-0000")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 4) & Mid(sUPCE, 12, 1) & "4"
        ' With d6–d9 all zero and a final digit from 5 to 9, the result keeps d1–d5 and repeats
        ' that final digit as the sixth.
        pre1 = InStr(1, sUPCE, "-00005")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 5) & "5"
        pre1 = InStr(1, sUPCE, "-00006")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 5) & "6"
        pre1 = InStr(1, sUPCE, "-00007")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 5) & "7"
        pre1 = InStr(1, sUPCE, "-00008")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 5) & "8"
        pre1 = InStr(1, sUPCE, "-00009")
        If pre1 <> 0 Then sUPCA = Mid(sUPCE, 2, 5) & "9"

        ' From here bdaBCdata holds the six compressed digits that are drawn.
        bdaBCdata = sUPCA
        '------------------------------------------------------
        Dim sUPCE2 As String = ""
        Dim i3 As Integer = 0
        ' Each case sends exactly three positions through String_Reverse, and position 1 is always
        ' one of them. The check digit picks the other two: 0 → 1,2,3; 5 → 1,4,5; 9 → 1,4,6.
        Select Case i2 'CheckSum Value
            Case 0
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 1
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 2
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 3
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
            Case 4
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 5
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 6
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
            Case 7
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= cUPCA(i3) & " "
            Case 8
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
            Case 9
                i3 = Asc(Mid(bdaBCdata, 1, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 2, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 3, 1))
                sUPCE2 &= cUPCA(i3) & " "

                i3 = Asc(Mid(bdaBCdata, 4, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
                i3 = Asc(Mid(bdaBCdata, 5, 1))
                sUPCE2 &= cUPCA(i3) & " "
                i3 = Asc(Mid(bdaBCdata, 6, 1))
                sUPCE2 &= String_Reverse(cUPCA(i3)) & " "
        End Select
        sUPCE2 = Trim(sUPCE2)
        'finally put on the Start and Stop Codes
        sUPCE2 = "111 " & sUPCE2 & " 111111" ' <--- left & Right GuardBarCodes are different

        Dim penX As Double
        Dim elementWidth As Double
        Dim Ypos3 As Double
        Dim TempTakip As Boolean
        'now loop through the string
        elementWidth = 0
        Ypos3 = bddYpos
        penX = bddXpos
        TempTakip = True 'Program begins printing with 1,STREAK,SPACE,SPACE,STREAK...

        For pos = 1 To sUPCE2.Length
            If Mid(sUPCE2, pos, 1) = " " Then 'KOZA
                elementWidth = 0
                ' Unlike the UPC-A walk, every separator sets TempTakip False, so each digit
                ' pattern starts on a gap. The six-width right guard therefore draws gap, bar,
                ' gap, bar, gap, bar, while the left guard starts on a bar.
                TempTakip = False 'Beginning of next char must be SPACE

                If showDebugMarks = True Then hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3) - 30, CInt(penX + 2) - 1, CInt(Ypos3 + height) + 30, RGB(255, 0, 0), False)
            Else 'STREAK
                elementWidth = Val(Mid(sUPCE2, pos, 1)) * scaleX 'set normal width

                If TempTakip = True Then 'if true the 1 or 2 is a pixeled STREAK
                    hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3), CInt(penX + elementWidth) - 1, CInt(Ypos3 + height), bddColor, False)
                End If
                TempTakip = Not TempTakip
            End If
            penX += elementWidth
        Next
        ' The symbol has 3 + 6*7 + 6 = 51 modules, so at 4 px per module retWidth is 204.
        retWidth = penX - bddXpos
        retHeight = height
    End Sub

    ''' <summary>
    ''' Appends a check digit and turns each character into five 0/1 flags. Every flag becomes one
    ''' bar of the same width at a fixed pitch: "1" is full height and "0" is short. Modifier 4
    ''' swaps tall and short bars.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Postnet(barcodeDC As IntPtr, bdaBCdata As String, bddWidth As Integer, bddHeight As Integer, bddDPIx As Integer, bddDPIy As Integer, bddColor As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, showDebugMarks As Boolean)
        Dim pos As Integer
        Dim height As Double
        Dim scaleX As Double
        Dim scaleXnar As Double

        If bddElementHeightMult = &HFFFF Then bddElementHeightMult = 1
        If bddElementHeight_Inches = &HFFFF Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.19
        End If
        If bddWideToNarrowRatio = &HFFFF Then bddWideToNarrowRatio = 3.1
        If bddModuleWidth_Inches = &HFF Then bddModuleWidth_Inches = 0.018
        ' -------- set internal variables --------
        height = CInt(bddElementHeight_Inches * bddDPIy)
        scaleX = CInt(bddModuleWidth_Inches * bddDPIx)
        scaleXnar = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Flags are looked up by character code; a non-digit character reads an unset entry and
        ' contributes only its separator.
        Dim cpostnet(255) As String

        cpostnet(48) = "11000"
        cpostnet(49) = "00011"
        cpostnet(50) = "00101"
        cpostnet(51) = "00110"
        cpostnet(52) = "01001"
        cpostnet(53) = "01010"
        cpostnet(54) = "01100"
        cpostnet(55) = "10001"
        cpostnet(56) = "10010"
        cpostnet(57) = "10100"

        ' No case holds a statement, so bddModifier takes effect only in the inversion further
        ' down.
        Select Case bddModifier
            Case 0
            Case 1
            Case 2
            Case 3
            Case 4
                'start by creating a postnet code based on the zip code, then switch 1's for 0's and 0's for 1's
                'postnet barcode requires a checksum code for length 5 to length 9 and 11 code code
        End Select

        Dim penX As Double
        Dim elementWidth As Double
        Dim Ypos3 As Double
        Dim TempTakip As Boolean
        Dim i1 As Integer = 0
        Dim pref As Integer = 0
        'add in check sum
        For pos = 1 To bdaBCdata.Length
            pref += CInt(Val(Mid(bdaBCdata, pos, 1)))
        Next
        pref = pref Mod 10
        If pref <> 0 Then pref = 10 - pref

        bdaBCdata &= pref
        '------------------------------------------------------
        Dim s1 As String = ""
        Dim i3 As Integer = 0
        For pos = 1 To bdaBCdata.Length
            i3 = Asc(Mid(bdaBCdata, pos, 1))
            s1 &= cpostnet(i3) & " "
        Next
        s1 = Trim(s1)

        ' "2" is a temporary mark: replacing "1" with "0" first would leave every flag "0". With
        ' it, "11000" becomes "00111".
        If bddModifier = 4 Then 'invert
            s1 = Replace(s1, "1", "2")
            s1 = Replace(s1, "0", "1")
            s1 = Replace(s1, "2", "0")
        End If

        'finally put on the Start and Stop Codes
        s1 = "1" & s1 & "1"

        'now loop through the string

        elementWidth = 0
        Ypos3 = bddYpos
        penX = bddXpos
        TempTakip = True 'Program begins printing with 1,STREAK,SPACE,SPACE,STREAK...
        ' Spaces draw only the optional debug strip and add nothing to penX. Each flag, including
        ' the single "1" added at each end, draws a bar scaleX wide and advances by scaleXnar, and
        ' the rest of the pitch forms the gap.
        For pos = 1 To s1.Length
            Select Case Mid(s1, pos, 1)
                Case " " 'KOZA
                    If showDebugMarks = True Then hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3) - 30, CInt(penX + 2) - 1, CInt(Ypos3 + height) + 30, RGB(255, 0, 0), False)
                Case "0"
                    ' The short bar runs from 55% of the height down to the bottom. With height
                    ' 57, 31.35 rounds to 31, so it covers rows Ypos+31 to Ypos+57.
                    hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3 + height * 0.55), CInt(penX + scaleX) - 1, CInt(Ypos3 + height), bddColor, False)
                    penX += scaleXnar
                Case "1"
                    hDC_DrawRect(barcodeDC, CInt(penX), CInt(Ypos3), CInt(penX + scaleX) - 1, CInt(Ypos3 + height), bddColor, False)
                    penX += scaleXnar
            End Select
        Next
        ' Bar count times the pitch, including the advance past the last bar. "12345" plus its
        ' check digit gives 6*5 + 2 = 32 bars, so 32*17 = 544 px at the example scale.
        retWidth = penX - bddXpos
        retHeight = height
    End Sub
End Class
