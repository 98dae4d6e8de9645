' Draws three linear bar code types (EAN-13, EAN-8 and MSI) onto the device context handle passed
' as barcodeDC, each through its own private routine of clsConvert_AFP2DC. Each routine follows
' the same path: it replaces sentinel parameter values with defaults and converts inches to whole
' pixels using the DPI. It then appends any check digits, builds a text string of module or width
' symbols from per-digit lookup tables, and walks that string left to right, calling hDC_DrawRect
' for each dark element. The drawn size, measured from the given X and Y origin, comes back
' through the ByRef retWidth and retHeight outputs. No state is kept between calls; every table is
' rebuilt locally on each call.
Imports System.Environment
Imports System.Runtime.InteropServices

Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

#Region "Bar Code Support Classes - Supported Bar Codes"

    ''' <summary>
    ''' Renders an EAN-13 symbol from the data digits, appending a check digit from
    ''' AFP2DC_DrawBBC_EAN13_GetCheckDigit before encoding, so callers pass the digits without it
    ''' (12 digits yield the full 13). The symbol is built as a string of '0'/'1' modules, each
    ''' narrowBarWidth pixels wide, and drawn from bddXpos, bddYpos.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN13(ByVal barcodeDC As IntPtr,
                                     ByVal bdaBCdata As String,
                                     ByVal bddWidth As Integer,
                                     ByVal bddHeight As Integer,
                                     ByVal bddDPIx As Integer,
                                     ByVal bddDPIy As Integer,
                                     ByVal bddColor As Integer,
                                     ByVal bddModuleWidth_Inches As Double,
                                     ByVal bddElementHeight_Inches As Double,
                                     ByVal bddElementHeightMult As Double,
                                     ByVal bddWideToNarrowRatio As Double,
                                     ByVal bddModifier As Integer,
                                     ByVal bddXpos As Integer,
                                     ByVal bddYpos As Integer,
                                     ByRef retWidth As Integer,
                                     ByRef retHeight As Integer,
                                     ByVal showDebugMarks As Boolean)
        '
        ' Based on article at:
        ' https://barcode.tec-it.com/en/EAN13
        ' https://www.activebarcode.com/codes/ean13.html
        ' http://www.barcode-generator.org/zint/api.php?bc_number=20&bc_data=123456789012
        '
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' A height of 65535 is treated as unset: the height becomes 0.7 inch and the multiplier 1.
        ' The same 65535 sentinel applies to the multiplier and ratio, while the module width uses
        ' 255 as its sentinel.
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' The default 0.013 inch module becomes CInt(7.8) = 8 pixels at 600 DPI, or CInt(3.9) = 4
        ' pixels at 300 DPI.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        '
        ' Conversion Factors:
        '
        ' 600 pixels = 1 inch
        ' 2540 1/10 millimeters = 1 inch
        '
        ' Bar Height Inches * DPIy = Bar Height Pixels
        ' Bar Height Inches * 2540 = Bar Height 1/10mm
        '
        ' Module Width Inches * DPIx = Module Width Pixels
        ' Module Width Inches * 2540 = Module Width 1/10mm
        '
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        ' The module width is rounded to a whole pixel count before it is stored, so every bar and
        ' gap is an integer number of pixels and positions summed over 95 modules do not drift.
        ' The printed module can differ from the requested one: 8 pixels at 600 DPI is 0.01333
        ' inch, not 0.013.
        Dim narrowBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim wideBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' The tables are indexed by the character code of a digit, so EAN13_l_pattern(Asc("5"))
        ' gives that digit's seven modules, where '1' is dark and '0' light. Only the ten digit
        ' slots are filled; any other character finds Nothing, which & joins as an empty string,
        ' so it adds no modules.
        Dim EAN13_l_pattern As String() = New String(255) {}
        EAN13_l_pattern(Asc("0")) = "0001101"
        EAN13_l_pattern(Asc("1")) = "0011001"
        EAN13_l_pattern(Asc("2")) = "0010011"
        EAN13_l_pattern(Asc("3")) = "0111101"
        EAN13_l_pattern(Asc("4")) = "0100011"
        EAN13_l_pattern(Asc("5")) = "0110001"
        EAN13_l_pattern(Asc("6")) = "0101111"
        EAN13_l_pattern(Asc("7")) = "0111011"
        EAN13_l_pattern(Asc("8")) = "0110111"
        EAN13_l_pattern(Asc("9")) = "0001011"
        ' G patterns are the alternate left-half set; mixing them with the L set lets the left
        ' half carry the parity that stands for the first digit.
        Dim EAN13_g_pattern As String() = New String(255) {}
        EAN13_g_pattern(Asc("0")) = "0100111"
        EAN13_g_pattern(Asc("1")) = "0110011"
        EAN13_g_pattern(Asc("2")) = "0011011"
        EAN13_g_pattern(Asc("3")) = "0100001"
        EAN13_g_pattern(Asc("4")) = "0011101"
        EAN13_g_pattern(Asc("5")) = "0111001"
        EAN13_g_pattern(Asc("6")) = "0000101"
        EAN13_g_pattern(Asc("7")) = "0010001"
        EAN13_g_pattern(Asc("8")) = "0001001"
        EAN13_g_pattern(Asc("9")) = "0010111"
        ' R patterns serve only the right half; each is the bitwise complement of the matching L
        ' pattern (L for 0 is 0001101, R is 1110010), so right-half digits start with a dark
        ' module.
        Dim EAN13_r_pattern As String() = New String(255) {}
        EAN13_r_pattern(Asc("0")) = "1110010"
        EAN13_r_pattern(Asc("1")) = "1100110"
        EAN13_r_pattern(Asc("2")) = "1101100"
        EAN13_r_pattern(Asc("3")) = "1000010"
        EAN13_r_pattern(Asc("4")) = "1011100"
        EAN13_r_pattern(Asc("5")) = "1001110"
        EAN13_r_pattern(Asc("6")) = "1010000"
        EAN13_r_pattern(Asc("7")) = "1000100"
        EAN13_r_pattern(Asc("8")) = "1001000"
        EAN13_r_pattern(Asc("9")) = "1110100"

        Dim bddi As Integer = 0
        ' The check digit is appended as decimal text. Later indexing expects 13 characters: the
        ' first drives parity and characters 8 onward form the right half.
        Dim checkdigit As Integer = AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
        bdaBCdata = bdaBCdata & checkdigit

        Dim BCencoded As String = ""
        Dim asciicode As Integer = 0

        ' The first digit is never drawn as bars; it only chooses which of the next six digits use
        ' the L table and which the G table. For example, a leading '4' gives L G L L G G for
        ' characters 2 to 7. A first character outside '0'-'9' matches no case, which leaves the
        ' left half empty.
        Select Case Mid(bdaBCdata, 1, 1)
            Case "0"
                ' A leading 0 uses L for all six digits, so a loop over characters 2 through 7 is
                ' enough.
                bddi = 2
                Do While bddi <= 7
                    asciicode = Asc(Mid(bdaBCdata, bddi, 1))
                    BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                    bddi = bddi + 1
                Loop
            ' Cases 1 to 9 spell out each parity sequence digit by digit: 1 is L L G L G G, 2 is L
            ' L G G L G, 3 is L L G G G L, and so on through 9, which is L G G L G L.
            Case "1"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
            Case "2"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
            Case "3"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
            Case "4"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
            Case "5"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
            Case "6"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
            Case "7"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
            Case "8"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
            Case "9"
                asciicode = Asc(Mid(bdaBCdata, 2, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 3, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 4, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 5, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 6, 1))
                BCencoded = BCencoded & EAN13_g_pattern(asciicode) & " "
                asciicode = Asc(Mid(bdaBCdata, 7, 1))
                BCencoded = BCencoded & EAN13_l_pattern(asciicode) & " "
        End Select
        ' The center guard is five modules, light-dark-light-dark-light, between the two halves.
        ' The space after each group only marks a boundary for the debug marks; the drawing loop
        ' never advances on a space.
        BCencoded = BCencoded & "01010 "
        ' The right half runs from character 8 to the end, check digit included; with 13
        ' characters that is six R digits, and a longer or shorter input adds or drops R groups.
        For bddi = 8 To bdaBCdata.Length
            asciicode = Asc(Mid(bdaBCdata, bddi, 1))
            BCencoded = BCencoded & EAN13_r_pattern(asciicode) & " "
        Next
        ' Trim drops the last separator before the '101' start and end guards (dark-light-dark)
        ' are wrapped around the string. A complete symbol totals 3 + 42 + 5 + 42 + 3 = 95
        ' modules, which is 760 pixels at 8 pixels per module.
        BCencoded = Trim(BCencoded)
        BCencoded = "101 " & BCencoded & " 101"

        '
        ' The BCencoded alternating in BLACK & WHITE from left to right.
        ' The Width of each character needs converted to pixels.
        ' The Height will always be the same OR the BCencoded data will specify the height as an option.
        ' This data should also specify the X, Y, origin point to start drawing.
        ' 
        ' So now lets parse the data.
        '
        Dim barXpos As Double = bddXpos
        ' barXpos only ever moves by whole-pixel steps because narrowBarWidth was rounded. barYpos
        ' never changes, so every bar shares the same top and bottom.
        Dim barYpos As Double = bddYpos

        ' Each character of BCencoded is one module: '1' paints a rectangle one module wide in
        ' bddColor and moves right, '0' moves right without painting, and a space does not move.
        For bddi = 1 To BCencoded.Length
            Select Case Mid(BCencoded, bddi, 1)
                Case " "
                    ' With showDebugMarks, a red two-pixel-wide mark reaching 30 pixels above and
                    ' below the bars shows each group boundary at the current position, without
                    ' shifting the bars.
                    If showDebugMarks Then hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos) - 30, CInt(barXpos + 2) - 1, CInt(barYpos + bddElementHeight_Pixels) + 30, RGB(255, 0, 0), False)
                Case "0"
                    barXpos = barXpos + narrowBarWidth
                Case "1"
                    ' The right coordinate passed is the next module's start minus one, so runs of
                    ' dark modules such as the '11' in '0011001' are drawn as adjacent rectangles.
                    hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos), CInt(barXpos + narrowBarWidth) - 1, CInt(barYpos + bddElementHeight_Pixels), bddColor, False)
                    barXpos = barXpos + narrowBarWidth
            End Select
        Next

        ' Width is the total advance from the starting X, so it includes the light modules inside
        ' the guards but no margin outside them. Height is the bar height alone, without the debug
        ' mark overhang.
        retWidth = CInt(barXpos - bddXpos)
        retHeight = CInt(bddElementHeight_Pixels)

    End Sub

    ''' <summary>
    ''' Renders an EAN-8 symbol from width-coded patterns: each digit is four numbers giving, in
    ''' modules, the widths of alternating light and dark elements, rather than the module bits used
    ''' for EAN-13. A check digit from AFP2DC_DrawBBC_EAN13_GetCheckDigit is appended first, and the
    ''' symbol is drawn from bddXpos, bddYpos.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN8(ByVal barcodeDC As IntPtr,
                                    ByVal bdaBCdata As String,
                                    ByVal bddWidth As Integer,
                                    ByVal bddHeight As Integer,
                                    ByVal bddDPIx As Integer,
                                    ByVal bddDPIy As Integer,
                                    ByVal bddColor As Integer,
                                    ByVal bddModuleWidth_Inches As Double,
                                    ByVal bddElementHeight_Inches As Double,
                                    ByVal bddElementHeightMult As Double,
                                    ByVal bddWideToNarrowRatio As Double,
                                    ByVal bddModifier As Integer,
                                    ByVal bddXpos As Integer,
                                    ByVal bddYpos As Integer,
                                    ByRef retWidth As Integer,
                                    ByRef retHeight As Integer,
                                    ByVal showDebugMarks As Boolean)
        '
        ' --BROKEN-- USES STUFF LIKE 11 & 22 & 1122 & 2211, SO, 
        ' In the code, 0's are space char, and 1's are bar char
        ' These apparent group numbers are actually bar - space - bar - space,
        ' the middle bar is just part of the data, not the separator.
        ' So these numbers are actually 10-10, 010-010, 0010-0010, and 00010-00010.
        '
        ' Based on article at:
        ' http://www.activebarcode.com/codes/ean8.html
        '
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' This uses the same sentinel handling and defaults as the EAN-13 routine: 0.7 inch bars
        ' and 0.013 inch modules.
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        '
        ' Conversion Factors:
        '
        ' 600 pixels = 1 inch
        ' 2540 1/10 millimeters = 1 inch
        '
        ' Bar Height Inches * DPIy = Bar Height Pixels
        ' Bar Height Inches * 2540 = Bar Height 1/10mm
        '
        ' Module Width Inches * DPIx = Module Width Pixels
        ' Module Width Inches * 2540 = Module Width 1/10mm
        '
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        ' Pattern widths are multiplied by this rounded module width, so a width digit of 3 at 600
        ' DPI is 24 pixels.
        Dim narrowBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim wideBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' One table serves both halves. '3211' for 0 means 3 modules of one colour, 2 of the
        ' other, then 1 and 1; every entry totals seven modules. Which colour comes first is not
        ' stored here; the drawing loop decides it from the position in BCencoded.
        Dim EAN8_pattern As String() = New String(255) {}
        EAN8_pattern(Asc("0")) = "3211"
        EAN8_pattern(Asc("1")) = "2221"
        EAN8_pattern(Asc("2")) = "2122"
        EAN8_pattern(Asc("3")) = "1411"
        EAN8_pattern(Asc("4")) = "1132"
        EAN8_pattern(Asc("5")) = "1231"
        EAN8_pattern(Asc("6")) = "1114"
        EAN8_pattern(Asc("7")) = "1312"
        EAN8_pattern(Asc("8")) = "1213"
        EAN8_pattern(Asc("9")) = "3112"

        Dim bddi As Integer = 0
        ' The check digit is appended as decimal text. The layout below takes the first four
        ' characters as the left half and the rest as the right half, so seven data digits plus
        ' the check digit fill both halves.
        Dim checkdigit As Integer = AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
        bdaBCdata = bdaBCdata & checkdigit

        Dim BCencoded As String = ""
        Dim asciicode As Integer = 0

        ' Characters 1 to 4 form the left half, each as four width digits followed by a space.
        For bddi = 1 To 4
            asciicode = Asc(Mid(bdaBCdata, bddi, 1))
            BCencoded = BCencoded & EAN8_pattern(asciicode) & " "
        Next
        ' The center guard is five single-module elements. The space before it sits at a left-half
        ' position, so it starts light, giving light-dark-light-dark-light.
        BCencoded = BCencoded & "11111 "
        ' The right half is every character from 5 onward, so extra characters add groups past the
        ' usual end.
        For bddi = 5 To bdaBCdata.Length
            asciicode = Asc(Mid(bdaBCdata, bddi, 1))
            BCencoded = BCencoded & EAN8_pattern(asciicode) & " "
        Next
        ' The start and end guards '111' are three one-module elements. With four left digits the
        ' layout is fixed: the start guard at positions 1-3, spaces at 4, 9, 14, 19 and 24, the
        ' center guard at 25-29 and the space after it at 30. The drawing loop relies on these
        ' positions.
        BCencoded = Trim(BCencoded)
        BCencoded = "111 " & BCencoded & " 111"

        '
        ' The BCencoded alternating in BLACK & WHITE from left to right.
        ' The Width of each character needs converted to pixels.
        ' The Height will always be the same OR the BCencoded data will specify the height as an option.
        ' This data should also specify the X, Y, origin point to start drawing.
        ' 
        ' So now lets parse the data.
        '
        Dim barWidth As Double = 0
        ' barWidth holds the current element's width and is reset to 0 on a space, so the shared
        ' advance step below moves nothing there.
        Dim barXpos As Double = bddXpos
        Dim barYpos As Double = bddYpos
        ' drawBar says whether the next width element is dark. It starts True so the start guard
        ' begins with a bar, and it flips after every element.
        Dim drawBar As Boolean = True

        For bddi = 1 To BCencoded.Length
            ' A space adds no width and resets the colour for the group that follows it.
            If Mid(BCencoded, bddi, 1) = " " Then
                ' Switch from Bar to Space (White to Black)
                barWidth = 0
                drawBar = True
                ' Spaces at positions 4 to 29, which come before each left digit and before the
                ' center guard, make the next group start light. The space at 30 and all later
                ' ones make it start dark, so right-half digits and the end guard begin with a
                ' bar. Example: '0' in the left half becomes light 3, dark 2, light 1, dark 1; in
                ' the right half it is dark 3, light 2, dark 1, light 1. These positions hold only
                ' when the first four characters are digits.
                If bddi < 30 And bddi >= 4 Then drawBar = False
                If showDebugMarks Then hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos) - 30, CInt(barXpos + 2) - 1, CInt(barYpos + bddElementHeight_Pixels) + 30, RGB(255, 0, 0), False)

            Else
                ' Draw a box, so many pixels wide
                barWidth = Val(Mid(BCencoded, bddi, 1)) * narrowBarWidth
                ' Val of the single character gives the element width in modules. Light elements
                ' still advance the position below but are not painted.
                If drawBar Then hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos), CInt(barXpos + barWidth) - 1, CInt(barYpos + bddElementHeight_Pixels), bddColor, False)
                ' Switch from Bar to Space (White to Black)
                drawBar = Not drawBar
            End If

            ' The position advances by the element width whether or not it was painted; on a space
            ' barWidth is 0, so the position stays put.
            barXpos = barXpos + barWidth

        Next

        ' A complete symbol is 3 + 4×7 + 5 + 4×7 + 3 = 67 modules, so retWidth is 536 at 8 pixels
        ' per module.
        retWidth = CInt(barXpos - bddXpos)
        retHeight = CInt(bddElementHeight_Pixels)

    End Sub

    ''' <summary>
    ''' Renders an MSI symbol: each digit becomes its four-bit binary value, with every bit drawn as
    ''' three modules, '110' for a 1 and '100' for a 0. bddModifier picks which check digits, if
    ''' any, are appended before encoding. Drawing then treats each character as one module, exactly
    ''' as the EAN-13 routine does.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_MSI(ByVal barcodeDC As IntPtr,
                                   ByVal bdaBCdata As String,
                                   ByVal bddWidth As Integer,
                                   ByVal bddHeight As Integer,
                                   ByVal bddDPIx As Integer,
                                   ByVal bddDPIy As Integer,
                                   ByVal bddColor As Integer,
                                   ByVal bddModuleWidth_Inches As Double,
                                   ByVal bddElementHeight_Inches As Double,
                                   ByVal bddElementHeightMult As Double,
                                   ByVal bddWideToNarrowRatio As Double,
                                   ByVal bddModifier As Integer,
                                   ByVal bddXpos As Integer,
                                   ByVal bddYpos As Integer,
                                   ByRef retWidth As Integer,
                                   ByRef retHeight As Integer,
                                   ByVal showDebugMarks As Boolean)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1
            ' MSI defaults to a 0.3 inch bar height, shorter than the 0.7 inch used for EAN; the
            ' module width and ratio defaults are the same.
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        '
        ' Conversion Factors:
        '
        ' 600 pixels = 1 inch
        ' 2540 1/10 millimeters = 1 inch
        '
        ' Bar Height Inches * DPIy = Bar Height Pixels
        ' Bar Height Inches * 2540 = Bar Height 1/10mm
        '
        ' Module Width Inches * DPIx = Module Width Pixels
        ' Module Width Inches * 2540 = Module Width 1/10mm
        '
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim narrowBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim wideBarWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Each digit takes twelve modules, read in groups of three from the high bit: '5' (binary
        ' 0101) gives the groups 100, 110, 100, 110.
        Dim MSI_pattern As String() = New String(255) {}
        MSI_pattern(Asc("0")) = "100100100100"
        MSI_pattern(Asc("1")) = "100100100110"
        MSI_pattern(Asc("2")) = "100100110100"
        MSI_pattern(Asc("3")) = "100100110110"
        MSI_pattern(Asc("4")) = "100110100100"
        MSI_pattern(Asc("5")) = "100110100110"
        MSI_pattern(Asc("6")) = "100110110100"
        MSI_pattern(Asc("7")) = "100110110110"
        MSI_pattern(Asc("8")) = "110100100100"
        MSI_pattern(Asc("9")) = "110100100110"

        Dim bddi As Integer = 0
        ' checknum is reused for each computed digit; when no case runs it stays 0 and is never
        ' appended.
        Dim checknum As Integer
        ' Modifier 1 appends nothing, and 2 appends one IBM10 digit. Modifier 3 appends two IBM10
        ' digits, the second computed over the data including the first. Modifiers 4 and 5 append
        ' the raw NCR11 or IBM11 remainder, then an IBM10 digit over the longer string. Modifiers
        ' 6 to 9 turn the remainder into 11 minus it before the IBM10 digit. Any other value
        ' matches no case, so no check digit is added.
        Select Case bddModifier
            Case 1
            Case 2
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 3
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum

                ' This digit is computed after the first is appended, so it covers the original
                ' data plus that digit.
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 4
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum

                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 5
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum

                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 6
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                ' This folds the remainder into one digit: a remainder of 4 gives 7, while
                ' remainders 0 and 1 give 11 and 10, which both become 0.
                checknum = 11 - checknum
                If checknum >= 10 Then checknum = 0
                bdaBCdata = bdaBCdata & checknum

                ' The IBM10 digit is always computed last, over the data plus the digit appended
                ' just above.
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 7
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                checknum = 11 - checknum
                If checknum >= 10 Then checknum = 0
                bdaBCdata = bdaBCdata & checknum

                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 8
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                checknum = 11 - checknum
                If checknum >= 10 Then checknum = 0
                bdaBCdata = bdaBCdata & checknum

                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
            Case 9
                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                checknum = 11 - checknum
                If checknum >= 10 Then checknum = 0
                bdaBCdata = bdaBCdata & checknum

                checknum = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checknum
        End Select

        Dim BCencoded As String = ""
        Dim asciicode As Integer = 0

        ' Every character, check digits included, is looked up; a non-digit finds Nothing and adds
        ' no modules.
        For bddi = 1 To bdaBCdata.Length
            asciicode = Asc(Mid(bdaBCdata, bddi, 1))
            BCencoded = BCencoded & MSI_pattern(asciicode) & " "
        Next
        BCencoded = Trim(BCencoded)
        ' The start pattern '110' and stop pattern '1001' frame the data. For example, data '12'
        ' with modifier 1 gives 3 + 24 + 4 = 31 modules, 248 pixels at 8 pixels per module.
        BCencoded = "110 " & BCencoded & " 1001"

        '
        ' The BCencoded alternating in BLACK & WHITE from left to right.
        ' The Width of each character needs converted to pixels.
        ' The Height will always be the same OR the BCencoded data will specify the height as an option.
        ' This data should also specify the X, Y, origin point to start drawing.
        ' 
        ' So now lets parse the data.
        '
        Dim barXpos As Double = bddXpos
        Dim barYpos As Double = bddYpos

        ' Drawing is one character per module as in EAN-13: '1' paints one module and advances,
        ' '0' only advances, and a space only draws the optional debug mark.
        For bddi = 1 To BCencoded.Length
            Select Case Mid(BCencoded, bddi, 1)
                Case " "
                    If showDebugMarks Then hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos) - 30, CInt(barXpos + 2) - 1, CInt(barYpos + bddElementHeight_Pixels) + 30, RGB(255, 0, 0), False)
                Case "0"
                    barXpos = barXpos + narrowBarWidth
                Case "1"
                    hDC_DrawRect(barcodeDC, CInt(barXpos), CInt(barYpos), CInt(barXpos + narrowBarWidth) - 1, CInt(barYpos + bddElementHeight_Pixels), bddColor, False)
                    barXpos = barXpos + narrowBarWidth
            End Select
        Next

        ' retWidth counts every module up to the stop pattern's final dark module; retHeight is
        ' the bar height in pixels, given or defaulted.
        retWidth = CInt(barXpos - bddXpos)
        retHeight = CInt(bddElementHeight_Pixels)

    End Sub

#End Region

End Class
