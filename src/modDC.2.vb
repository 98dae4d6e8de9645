Option Strict Off
Option Explicit On

Imports DataMatrix.net
Imports System.Math
Imports System.Drawing.Imaging

Partial Module modDC
    'PowerPoint DPI Solution
    'This code solves a problem with PowerPoint, which does not respect the DPI awareness of an application
    Private DPIawarenessSet As Boolean = False
    ''' <summary>
    ''' This holds what SetThreadDpiAwarenessContext returned when awareness was first changed, so
    ''' Display_DPI_RestoreDPIawareness can put it back. 0 means nothing is stored.
    ''' </summary>
    Private DPIawarenessPrev As IntPtr = IntPtr.Zero

    'UDT SIZES
    Private Const numColors As Int32 = 24
    ''' <summary>
    ''' 60 bytes is the ANSI LOGFONT size: five 4-byte fields and eight 1-byte fields, 28 bytes in
    ''' all, plus a 32-character face name.
    ''' </summary>
    Private Const LOGFONT_UDTsize As Int32 = 60

    'GENERIC LOADING ROUTINES (for the hDC-handles object)
    Private AD_CLOCKWISE As Int32 = 2
    ''' <summary>
    ''' These match the Win32 arc directions, with AD_COUNTERCLOCKWISE = 1 and AD_CLOCKWISE = 2.
    ''' </summary>
    Private AD_COUNTERCLOCKWISE As Int32 = 1

    ''' <summary>
    ''' An upper bound of 250 gives 251 slots, numbered 0 to 250.
    ''' </summary>
    Private hDC_LoadedHandles(250) As hDC_Handles
    Private hdcDraw_PrevPrevRunPos(0) As Int32
    Private hdcDraw_PrevCurrRunPos(0) As Int32
    ''' <summary>
    ''' Tau is 2π, one full turn in radians.
    ''' </summary>
    Private Tau As Double = 6.283185307179586


    Function Color_YCbCr_2_RGB(ByVal yValue As Double, ByVal CbValue As Double, ByVal CrValue As Double, ByRef rgbRed As Int32, ByRef rgbGreen As Int32, ByRef rgbBlue As Int32) As Int32

        'Assumes that the data type of long is Int32; does not work for unsigned long integers (max range 2^31 -1)!

        'From http://www.w3schools.com/tags/ref_colorpicker.asp:
        'r (0-255);
        'g (0-255);
        'b (0-255);
        'yellow = (0.3 *r + 0.59 *g + 0.11 *b);
        'cb = (0.508 *b -0.168736 *r - 0.331264 *g);
        'cr = (0.439 *r - 0.368336 *g - 0.071064 *b);

        rgbRed = yValue + 1.402 * (CrValue - 128)
        ' Example: Y 100, Cb 128, Cr 200 gives red 100 + 1.402 × 72 = 200.9, rounded to 201. Green
        ' is 100 − 0.71414 × 72 = 48.6, rounded to 49, and blue stays 100. Cb and Cr of 128 carry
        ' no color, so red, green and blue then all equal Y.
        rgbGreen = yValue - 0.34414 * (CbValue - 128) - 0.71414 * (CrValue - 128)
        rgbBlue = yValue + 1.772 * (CbValue - 128)

        ' Y near 0 or 255 combined with a strong Cb or Cr lands outside 0 to 255, so results are
        ' clamped. The clamped values are also what the ByRef arguments return.
        If rgbRed > 255 Then rgbRed = 255
        If rgbRed < 0 Then rgbRed = 0
        If rgbGreen > 255 Then rgbGreen = 255
        If rgbGreen < 0 Then rgbGreen = 0
        If rgbBlue > 255 Then rgbBlue = 255
        If rgbBlue < 0 Then rgbBlue = 0

        ' RGB packs red + green × 256 + blue × 65536, so the color is returned both packed and as
        ' separate components.
        Color_YCbCr_2_RGB = RGB(rgbRed, rgbGreen, rgbBlue)

    End Function

    ''' <summary>
    ''' After the call valLOW &lt;= valHIGH. Equal values are left as they are.
    ''' </summary>
    Private Sub hDC_SetLowHigh_Single(ByRef valLOW As Single, ByRef valHIGH As Single)

        Dim tValue As Single

        If valLOW > valHIGH Then
            tValue = valHIGH
            valHIGH = valLOW
            valLOW = tValue
        End If

    End Sub

    ''' <summary>
    ''' After the call valLOW &lt;= valHIGH. Equal values are left as they are.
    ''' </summary>
    Private Sub hDC_SetLowHigh_Long(ByRef valLOW As Int32, ByRef valHIGH As Int32)

        Dim tValue As Int32

        If valLOW > valHIGH Then
            tValue = valHIGH
            valHIGH = valLOW
            valLOW = tValue
        End If

    End Sub

    Private Sub UDT_InitBITMAPINFOHEADER(ByRef udtBytes() As Byte)

        'Initialize the UDT's prime property (size = 40) to an array of 40 bytes
        ReDim udtBytes(39)
        ' biSize is a little-endian DWORD, so setting byte 0 to 40 while bytes 1 to 3 stay zero
        ' stores the value 40.
        udtBytes(0) = 40

        'NOTE: By default, all array elements are set to 0 and do not need to be set separately

    End Sub
    Sub UDT_InitLOGFONT(ByRef udtBytes() As Byte)

        ReDim udtBytes(LOGFONT_UDTsize - 1)

    End Sub

    Sub UDT_InitLOGPALETTE(ByRef udtBytes() As Byte, ByVal palNumEntries As Int16)

        Dim tByte(1) As Byte
        ' LOGPALETTE is a 2-byte version, a 2-byte entry count, then 4 bytes per PALETTEENTRY, so
        ' 16 entries make 68 bytes. The version and the entries are left zero for the caller to
        ' fill.
        ReDim udtBytes(3 + (palNumEntries * 4))
        tByte = BitConverter.GetBytes(palNumEntries)
        ' The count goes at offset 2, in little-endian order.
        Array.Copy(tByte, 0, udtBytes, 2, 2)

    End Sub

    Private Sub UDT_InitRGBQUAD(ByRef udtBytes() As Byte)

        ReDim udtBytes(RGBQUAD_UDTsize - 1)

    End Sub

    Private Sub UDT_InitPALETTEENTRY(ByRef udtBytes() As Byte)

        ReDim udtBytes(PALETTEENTRY_UDTsize - 1)

    End Sub

    Private Sub UDT_InitBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, ByVal numColors As Int32)

        'NOTE: The structure consists of 40 bytes for BITMAPINFOHEADER structure, and up to 1024 bytes for the color table(256 * RGBQUAD)
        'Top Down DIBs Use a negative value for height.  Unfortunately these are not supported by Win95/98.

        Dim tLen As Int32
        ' This is 40 header bytes plus one 4-byte RGBQUAD per color, so 256 colors make 1064
        ' bytes. The numColors parameter hides the module constant of the same name.
        tLen = 40 + (numColors * 4)
        ReDim udtBytes(tLen - 1)

        'Set the length of the used array structure
        udtBytes(0) = 40

        'By default, all other fields are set to zero upon array initialization

    End Sub

    Private Sub UDT_InitBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte)


        'NOTE: The structure consists of 40 bytes for BITMAPINFOHEADER structure, and up to 1024 bytes for the color table(256 * RGBQUAD)
        'Top Down DIBs Use a negative value for height.  Unfortunately these are not supported by Win95/98.

        Dim tInt32(3) As Byte

        ReDim udtBytes(39)

        'Set the length of the used array structure
        udtBytes(0) = 40

        'By default, all other fields are set to zero upon array initialization
        'SizeOf_BITMAPINFOHEADER need to be returned class property into this byte array ...
        'This is also needed to set the 40 bytes (of header size) into the proper Int32 value, thus why this function only calls the header as opposed to all calling all precision init functions.
        tInt32 = BitConverter.GetBytes(40)
        ' This rewrites all four bytes of biSize, which already held 40 from the assignment above.
        Array.Copy(tInt32, 0, udtBytes, 0, 4)

    End Sub

    Private Sub ArrayB_SetBits_FromBytes(ByRef byteArray() As Byte, ByVal startBit_FromLeft As Int32, ByRef ByteArrayOfBits() As Byte, ByRef numBitsToSet As Int32)

        'This inserts bits from ByteArrayOfBits into ByteArray starting at the given bit
        'This function is used to reverse the image bits so that they are right-side up when converting to y centered bitmap
        'Note: whereas the bytes used tend to be rightside up, the bits tend to be arranged with MSB leftmost; swapping the bits causes the upside down effect

        Dim iByteWithinArray, iBitWithinByte As Int32
        Dim iSourceBit, iSourceByte As Int32
        Dim tBit As Boolean

        'Calculate which bit we need to start with
        iBitWithinByte = startBit_FromLeft Mod 8
        ' Bit position 7 is the leftmost, most significant bit, so an offset counted from the left
        ' is mirrored: offset 2 within a byte becomes position 5.
        iBitWithinByte = 7 - iBitWithinByte
        iByteWithinArray = startBit_FromLeft \ 8

        'Set the source (additive array) looping variables
        iSourceBit = 7
        iSourceByte = 0

        For a1 = 0 To numBitsToSet - 1
            'Pull the bit changes out of the source arrays into a temporary Boolean
            tBit = BYTE_GetBitAsBOOL(ByteArrayOfBits(iSourceByte), iSourceBit)
            'Now save the temporary bit to the target string

            'Set the current bit value from the source bit
            BYTE_SetBitAsBOOL(byteArray(iByteWithinArray), iBitWithinByte, tBit)

            'Decrement the bit within the byte
            iBitWithinByte = iBitWithinByte - 1
            'Increment the byte (if necessary) and reset the bit to seven (this is from the left).
            If iBitWithinByte < 0 Then
                iBitWithinByte = 7
                'Increment to the next byte in the target array
                iByteWithinArray = iByteWithinArray + 1
            End If

            'Decrement the source information
            iSourceBit = iSourceBit - 1
            'Increment the byte (if necessary) and reset the bit to seven (this is from the left).
            If iSourceBit < 0 Then
                iSourceBit = 7
                'Increment to the next byte in the target array
                iSourceByte = iSourceByte + 1
            End If
        Next

    End Sub

    Private Function ArrayL_CopyTo_ArrayL(ByRef srcArray() As Int32, ByRef dstArray() As Int32, Optional ByVal srcFirstItem As Int32 = 0, Optional ByVal srcLastItem As Int32 = -1, Optional ByVal dstFirstItem As Int32 = 0) As Boolean

        Dim srcUBound As Int32 = -1
        srcUBound = ArrayL_GetUBound(srcArray)
        ' The function returns False, its default, when the source is Nothing or empty, or when
        ' the range is reversed; otherwise it returns True.
        If srcUBound = -1 Then Exit Function

        If srcLastItem = -1 Then srcLastItem = srcUBound
        If srcFirstItem > srcLastItem Then Exit Function

        Dim numItemsToCopy As Int32
        ' Example: source items 2 to 5 are 4 items. Copied to dstFirstItem 3, they need a
        ' destination upper bound of at least 6.
        numItemsToCopy = srcLastItem - srcFirstItem + 1

        Dim dstUBound As Int32 = -1
        dstUBound = ArrayL_GetUBound(dstArray)
        ' The destination only ever grows. ReDim Preserve keeps its existing items, and items
        ' outside the copied range are left as they were.
        If dstUBound < (dstFirstItem + numItemsToCopy - 1) Then
            'Redim the destination array to match the number of copied items
            ReDim Preserve dstArray(dstFirstItem + numItemsToCopy - 1)
            dstUBound = dstFirstItem + numItemsToCopy - 1
        End If

        ' srcFirstItem must not be negative and srcLastItem must not exceed the source upper
        ' bound, or Array.Copy throws.
        Array.Copy(srcArray, srcFirstItem, dstArray, dstFirstItem, numItemsToCopy)

        ArrayL_CopyTo_ArrayL = True

    End Function

    Private Function ArrayL_GetUBound(ByRef longArray() As Int32) As Int32

        ArrayL_GetUBound = -1
        On Error Resume Next
        ' UBound on Nothing raises an error that On Error Resume Next swallows, which leaves -1. A
        ' zero-length array also reports -1, so -1 stands for either case.
        ArrayL_GetUBound = UBound(longArray)
        On Error GoTo 0

    End Function

    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Int32

        ArrayS_GetUBound = -1
        On Error Resume Next
        ' Same rule as ArrayL_GetUBound: -1 for Nothing or an empty array.
        ArrayS_GetUBound = UBound(stringArray)
        On Error GoTo 0

    End Function

    Private Function ArrayB_GetUBound(ByRef byteArray() As Byte) As Int32

        ArrayB_GetUBound = -1
        On Error Resume Next
        ' Same rule as ArrayL_GetUBound: -1 for Nothing or an empty array.
        ArrayB_GetUBound = UBound(byteArray)
        On Error GoTo 0

    End Function

    Private Sub DIB_InitConstants()

        'Initializes the constants used for manipulating bits in bytes and creating bitwise operations.
        If DIB_InitComplete Then Exit Sub

        ReDim DIB_TwoPowers(63)
        For n = 0 To 63
            DIB_TwoPowers(n) = 2 ^ n
        Next n
        DIB_InitComplete = True

    End Sub
    ''' <summary>
    ''' Powers of two are exact in a Double, so even 2^63 at index 63 holds its exact value.
    ''' </summary>
    Private DIB_TwoPowers() As Double = {1.0, 2.0, 4.0, 8.0, 16.0, 32.0, 64.0, 128.0, 256.0, 512.0, 1024.0, 2048.0, 4096.0, 8192.0, 16384.0, 32768.0, 65536.0, 131072.0, 262144.0, 524288.0, 1048576.0, 2097152.0, 4194304.0, 8388608.0, 16777216.0, 33554432.0, 67108864.0, 134217728.0, 268435456.0, 536870912.0, 1073741824.0, 2147483648.0, 4294967296.0, 8589934592.0, 17179869184.0, 34359738368.0, 68719476736.0, 137438953472.0, 274877906944.0, 549755813888.0, 1099511627776.0, 2199023255552.0, 4398046511104.0, 8796093022208.0, 17592186044416.0, 35184372088832.0, 70368744177664.0, 140737488355328.0, 281474976710656.0, 562949953421312.0, 1125899906842624.0, 2251799813685248.0, 4503599627370496.0, 9007199254740992.0, 18014398509481984.0, 36028797018963968.0, 72057594037927936.0, 144115188075855872.0, 288230376151711744.0, 576460752303423488.0, 1.1529215046068469E+18, 2.3058430092136939E+18, 4.6116860184273879E+18, 9.2233720368547758E+18}
    Private DIB_InitComplete As Boolean = True


    Sub Color_Long_2_RGB15(ByVal aColor As Int32, ByRef hiByte As Byte, ByRef loByte As Byte)

        'Given a regular RGB value, determine the representitive 16-bit color value

        Dim rVal As Int32
        Dim gVal As Int32
        Dim bVal As Int32
        Dim gHigh As Int32
        Dim gLow As Int32

        'Get the separated color values
        Color_Long_2_RGB(aColor, rVal, gVal, bVal)

        'With 16-bit color, each fundemental color spans 0 to 31 .  Therefore we need to divide each number by 8
        'Only the green will be split between two bytes.
        rVal = rVal \ 8
        gVal = gVal \ 8
        bVal = bVal \ 8

        'calculate required values; getting the leftovers is very tricky here
        'The below format is used to go from green to hi and lo bytes
        'hiByte = green high 2 bits, blue 5 bits.
        'loByte = green low 3 bits, red 5 bits.
        'So, to get the hi and lo bits from green, we first figure out green low by lopping off the most significant five bits (the remainder made using 32 isolates only those bits).
        gLow = gVal Mod 2 ^ 3
        'Then we truncate the value by subtracting gLow and dividing by 8, as well a discarding the five most significant bits
        gHigh = (gVal - gLow) / (2 ^ 3)

        'and return the assembled register
        loByte = (gLow * 32) + bVal         'g low, b
        ' This packs 5-5-5. The high byte holds red in bits 2 to 6 and green's top two bits in
        ' bits 0 and 1. The low byte holds green's low three bits in bits 5 to 7 and blue in bits
        ' 0 to 4. Bit 15 stays 0, so white gives hiByte 127 and loByte 255, read together as
        ' &H7FFF.
        hiByte = gHigh + (rVal * (2 ^ 2))   'g hi, r

    End Sub

    Function Color_SystemColor_2_Long(ByVal sysColor As Int32) As Int32

        ' The hex literal &H80000000 is the Int32 sign bit, so a system color arrives as a
        ' negative number. Xor clears that bit and Mod 256 keeps the low byte as the GetSysColor
        ' index, so &H8000000F becomes index 15. Non-negative values are taken as plain RGB and
        ' returned unchanged.
        If (sysColor And &H80000000) = 0 Then
            'Return as-is
            Color_SystemColor_2_Long = sysColor
        Else
            'We'll have to use some system function to get the proper long color value
            Color_SystemColor_2_Long = GetSysColor((sysColor Xor &H80000000) Mod 256)
        End If

    End Function


    Function ColorTable_CreateBasicTable(ByVal imgBitDepth As Int32, ByRef retColorTable() As Int32) As Boolean

        'The QBColor function returns the RGB color for a given color bit pattern.
        'Bit Pattern = Color
        '0000 = Black
        '0001 = Blue
        '0010 = Green
        '0100 = Red
        '0110 = Yellow (Red + Green)
        '1000 = Gray
        '1001 = Light Blue (Blue + Bright)
        '1111 = White (Red + Green + Blue)
        'If high bit (8) is set, then color value is brighter by adding another 128
        'NOTE: this code is largely untested but should work.  As of January 19, 2006

        Dim tColors As Int32
        Dim tMult As Double
        Dim hColor As Int32
        Dim tStepSize As Double
        Dim rPP As Double
        Dim gPP As Double
        Dim bPP As Double

        'Calculate the total number of colors required given the bit depth
        tColors = 2 ^ imgBitDepth
        ReDim retColorTable(tColors - 1)

        If imgBitDepth = 1 Then

            'Special case for 1-bit images; use the correct bitwise representation
            retColorTable(0) = ColorTranslator.ToOle(Color.White)
            retColorTable(1) = ColorTranslator.ToOle(Color.Black)
            ColorTable_CreateBasicTable = True

        ElseIf imgBitDepth = 4 Then

            'Special case for 4-bit images; use the "Microsoft approved" colors
            For x = 0 To 15
                retColorTable(x) = QBColor(x)
            Next x
            ColorTable_CreateBasicTable = True

        ElseIf imgBitDepth = 8 Then

            'Special case for 8-bit images; use grayscale
            tMult = 6

            For x = 0 To 255
                retColorTable(x) = RGB(x, x, x)
            Next
            ColorTable_CreateBasicTable = True

        Else

            If imgBitDepth = 16 Then tMult = 32

            'Calculate the distance between components (for an even color distribution)
            tStepSize = (255 / (tMult - 1))

            Do

                'Initialize the next color value
                retColorTable(hColor) = RGB(rPP, gPP, bPP)
                hColor = hColor + 1

                'Increment the Red value, which checks for wrap-around.   Wrap-around skipping is to to keep the total number of colors even along the red spectrum, as well as to enforce the normal remainder (from a minimal number of unique variables) as is standard with Red + (255)*Green + (255)*255*Blue
                rPP = rPP + tStepSize
                If rPP > 255 Then
                    rPP = 0
                    'Increment the Green value, which checks for wrap-around (500 colors)
                    gPP = gPP + tStepSize
                    If gPP > 255 Then
                        gPP = 0
                        'Increment the Blue value (65,536 colors variety); no wraparound checking needed since table generation will end "soon enough".
                        bPP = bPP + tStepSize
                        If bPP > 255 Then
                            'BREAK out of the loop when all colors are exhausted
                            Exit Do
                        End If
                    End If
                End If

            Loop Until hColor > (2 ^ imgBitDepth) - 1

            ColorTable_CreateBasicTable = True

        End If

    End Function

    Function ColorTable_CreateComponentTable(ByVal imgBitDepth As Int32, ByVal startColor As Int32, ByVal endColor As Int32, ByRef retColorTable() As Int32) As Boolean

        'Creates a regular spaced color table with component degradation between two colors.
        'For 8-bit colors, the colors will provide an approximately even gradation between the given colors.
        'For 16-bit colors, the resulting colors will provide a rough approximation of a regular gradation continuum between two colors.
        'retColors() As Int32 contains one long per entry, prepared to use to create a color table

        'Maximum distance is 255 steps.  If more steps are requested, this function handles it through calculating related components

        Dim rApart As Double
        Dim bApart As Double
        Dim gApart As Double
        Dim rPP As Double
        Dim gPP As Double
        Dim bPP As Double
        Dim tColor As Int32
        Dim rVal As Int32
        Dim bVal As Int32
        Dim gVal As Int32
        Dim tColors As Int32
        Dim hColor As Int32

        'Calculate the total number of colors required given the bit depth
        tColors = 2 ^ imgBitDepth
        ReDim retColorTable(tColors - 1)


        Call Color_Long_2_RGB(startColor, rVal, gVal, bVal)
        rPP = rVal
        gPP = gVal
        bPP = bVal

        Call Color_Long_2_RGB(endColor, rVal, gVal, bVal)
        rApart = rVal - rPP
        gApart = gVal - gPP
        bApart = bVal - bPP

        For hColor = 0 To tColors - 1

            ' Assigning the Double to Int32 rounds to the nearest integer, with halves going to
            ' even. The clamps keep floating drift inside 0 to 255.
            rVal = rPP : gVal = gPP : bVal = bPP
            If rVal > 255 Then rVal = 255
            If rVal < 0 Then rVal = 0
            If gVal > 255 Then gVal = 255
            If gVal < 0 Then gVal = 0
            If bVal > 255 Then bVal = 255
            If bVal < 0 Then bVal = 0

            'Create a color value
            tColor = RGB(rVal, gVal, bVal)

            'Store the current color in the color table
            retColorTable(hColor) = tColor

            'Step towards the end color
            If tColors > 1 Then
                ' Each step adds (end - start) / (tColors - 1), so startColor lands at index 0 and
                ' endColor at the last index. Black to white at 8 bits moves each component by 1
                ' per entry. The tColors > 1 test avoids a divide by zero at depth 0, where the
                ' table holds only startColor.
                rPP = rPP + rApart / (tColors - 1)
                gPP = gPP + gApart / (tColors - 1)
                bPP = bPP + bApart / (tColors - 1)
            End If

        Next hColor

        ColorTable_CreateComponentTable = True

    End Function


    ''' <summary>
    ''' MM_TEXT makes one logical unit one pixel, with y growing downward.
    ''' </summary>
    Sub hDC_SetMapMode_MMTEXT(ByVal hDC As IntPtr)

        'Set the map mode to one map unit = one pixel
        Call SetMapMode(hDC, MapModeConstants.MM_TEXT)

    End Sub
    Private Sub DIB_CreateBITMAPINFO_WithColorTable(ByVal imgW As Int32, ByVal imgH As Int32, ByVal imgBPP As Int32, ByVal numColors As Int32, ByRef imgColorTable() As Int32, ByRef retBitmapInfoBytes() As Byte)


        ' Unsupported depths fall back to 1 bit per pixel.
        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1
        ' The byte size of the pixel data is bytes per scan line times rows.
        Dim tImgDataSize As Int32 = DIB_GetBytesPerScanLine(imgW, imgBPP) * imgH

        'Also create a proper BITMAPINFO header with the correct color table
        Dim cTableSize As Int32 = 2 ^ imgBPP
        Call UDT_InitBITMAPINFO_WithColorTable(retBitmapInfoBytes, numColors)
        Call UDT_SetBITMAPINFO_WithColorTable(retBitmapInfoBytes, imgW, imgH, 1, imgBPP, 0, tImgDataSize, 0, 0, cTableSize, imgColorTable)

    End Sub
    ''' <summary>
    ''' Exact black returns True and exact white returns False without any conversion. Other colors
    ''' return False when their Y is above maxYellow, so True means dark.
    ''' </summary>
    Function Color_Long_2_1bit(ByVal aColor As Int32, Optional ByVal maxYellow As Int32 = 120) As Boolean

        'Normalize for only three colors; all other colors become either white or black

        Dim aRed As Int32, aGreen As Int32, aBlue As Int32
        Dim yColor As Double

        If aColor = ColorTranslator.ToOle(Color.Black) Then
            'Black
            Color_Long_2_1bit = True
        ElseIf aColor = ColorTranslator.ToOle(Color.White) Then
            'White
            Color_Long_2_1bit = False
        Else
            'Other:
            'Other color depth.  Choose the closest color.  We're going to go "Yellow first", then convert from the remaining colors.
            Call Color_Long_2_RGB(aColor, aRed, aGreen, aBlue)
            Call Color_RGB_2_YCbCr(aRed, aGreen, aBlue, yColor)

            If yColor > maxYellow Then
                'yellow is closest
                Color_Long_2_1bit = False
            Else
                'Otherwise return false; it's either too blue or too red as it's not gray enough
                Color_Long_2_1bit = True
            End If
        End If

    End Function

    ''' <summary>
    ''' This uses the same Y threshold as Color_Long_2_1bit, but without the exact black and white
    ''' checks.
    ''' </summary>
    Function Color_RGB_2_1bit(ByVal Rvalue As Int32, ByVal Gvalue As Int32, ByVal Bvalue As Int32, Optional ByVal maxYellow As Int32 = 120) As Boolean

        'Color_Long_2_1Bit converts using only three colors
        Dim yColor As Double
        Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, yColor)

        If yColor > maxYellow Then
            'yellow is closest
            Color_RGB_2_1bit = False
        Else
            'Otherwise return false; it's either too blue or too red as it's not gray enough
            Color_RGB_2_1bit = True
        End If

    End Function


    ''' <summary>
    ''' This reads the thread's context and sets it again unchanged, only so the value is stored for
    ''' a later restore. Like the other Ensure routines that check DPIawarenessSet, it does nothing
    ''' while the flag is True.
    ''' </summary>
    Sub Display_DPI_EnsureDPIawareness_Current()

        'Sets the DPI awareness of this thread in Windows 10 to its current state

        'Don't do this more than once
        If DPIawarenessSet = True Then Exit Sub

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Keep the DPI awareness at its current setting, and store it as the PREVIOUS DPI setting for this thread
        DPIawarenessPrev = GetThreadDpiAwarenessContext()
        Call SetThreadDpiAwarenessContext(DPIawarenessPrev)

    End Sub
    ''' <summary>
    ''' The values -1 to -5 passed in these Ensure routines are the Win32 pseudo-handles for the
    ''' DPI_AWARENESS_CONTEXT constants named beside each call. The call returns the thread's
    ''' previous context. Only the first Ensure call since the last restore changes the thread.
    ''' </summary>
    Sub Display_DPI_EnsureDPIawareness_Unaware()

        'Sets the DPI awareness of this thread in Windows 10 to Unaware

        'Don't do this more than once
        If DPIawarenessSet = True Then Exit Sub

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Set the DPI awareness to "Unaware"; the response to SetThreadDpiAwarenessContext has the PREVIOUS DPI setting for this thread
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-1) 'DPI_AWARENESS_CONTEXT_UNAWARE

    End Sub
    ''' <summary>
    ''' Only the type reference matters; no BitmapSource is created.
    ''' </summary>
    Sub Display_DPI_EnsureDPIawareness_LoadPresentationCore()
        'This is required because the DataMatrix library calls BitmapImage, and thus would initialize it dependent on the address of the Thread-level registered DPIawareness setting.

        'Setting each of the DPIawareness levels varies depending on when PresentationCore.dll is called to inialize BitmapSource (which is dependent on when pages are retrieved - all pages, or only per-page)
        'This function/subroutine makes an initializer call to the presentation class, ensuring that the DPIawareness setting is already in effect when the referenced DPIawareness sub is called to set the related thread-level awareness.

        Dim aVariable() As System.Windows.Media.Imaging.BitmapSource = Nothing

    End Sub
    ''' <summary>
    ''' Unlike the other Ensure routines, this one runs on every call, but only the first call since
    ''' the last restore stores the previous context. SetProcessDPIAware sits in its own Try so it
    ''' still runs when the thread-level call throws. Exceptions from both calls are swallowed.
    ''' </summary>
    Sub Display_DPI_EnsureDPIawareness_SystemAware()

        'Sets the DPI awareness of this thread in Windows 10 to PerSystem aware
        'Note that if DPIawarenessPrev is zero, it means that we have already set the AWARENESS level for the entire applicaiton.
        'Therefore, if the app-level setting has already been set, we don't need to set anything further here (because it's already
        'been set within PresentationCoreIssue101.msapp).

        Dim tDPIawarenessSet As Boolean = DPIawarenessSet

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Track the DPI awareness of the current thread
        Dim nDPIawareness As IntPtr = IntPtr.Zero

        'NOTE: This first line can cause an error on windows 8 systems.  This is because this is Windows 10 specific code
        'To compensate, add calls to windows 8.1 specific procedures (_SystemAware, msapp = PerMonitorAware)
        'This was noted by a reviewer as of 5/31/2020.  Thanks to that reviewer.

        'Wrap in a TRY/CATCH Block (for the Win10 Area)
        Try

            'Set the DPI awareness of the program to SYSTEM AWARE (I cannot get the "App Level" Configuration to work either forcing the AWARENESS Level or allowing HTML DRAG OBJECTS to work without this set to SYSTEM AWARE
            nDPIawareness = SetThreadDpiAwarenessContext(-2) 'DPI_AWARENESS_CONTEXT_SYSTEM_AWARE

            'Store the older/previous DPI thread to DPIawareness if it's NOT already set (it's only set once, to a physical value, the values are 0,1,2, or 3 (0 is unset, 3 is highest rendering level).  If the var's already set, you'll get "asAccessor" as the value and it will be set to zero.  It's just a way to tell if NOT zero, then we can test and see if we've run this routine...
            If Not (tDPIawarenessSet) Then DPIawarenessPrev = nDPIawareness

        Catch ex As Exception

        End Try

        'The following code is for computer systems that do not meet the above routine requirement (setting per-monitor dpi awaareness).
        'Catch each error with a TRY/CATCH block to ensure that the code below will only execute if the CAUSE of the error is bypassed above.
        Try

            'Set process DPI to awares - this will allow GDI scaling and may work
            SetProcessDPIAware()

        Catch ex As Exception

        End Try

    End Sub
    Sub Display_DPI_EnsureDPIawareness_PerMonitorAware()

        'Sets the DPI awareness of this thread in Windows 10 to PerMonitor aware

        'Don't do this more than once
        If DPIawarenessSet = True Then Exit Sub

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Set the DPI awareness to "PerMonitorAware"; the response to SetThreadDpiAwarenessContext has the PREVIOUS DPI setting for this thread
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-3) 'DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE

    End Sub
    Sub Display_DPI_EnsureDPIawareness_PerMonitorAwareV2()

        'Sets the DPI awareness of this thread in Windows 10 to PerMonitorV2

        'Don't do this more than once
        If DPIawarenessSet = True Then Exit Sub

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Set the DPI awareness to "PerMonitorAwareV2"; the response to SetThreadDpiAwarenessContext has the PREVIOUS DPI setting for this thread
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-4) 'DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2

    End Sub
    Sub Display_DPI_EnsureDPIawareness_Unaware_GDIscaled()

        'Sets the DPI awareness of this thread in Windows 10 to Pre-Creator's update awareness (pre-create's was updated to be PerThread).

        'Don't do this more than once
        If DPIawarenessSet = True Then Exit Sub

        'Track that we've already ran this routine
        DPIawarenessSet = True

        'Set the DPI awareness to "Unaware GDI scaled"; the response to SetThreadDpiAwarenessContext has the PREVIOUS DPI setting for this thread
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-5) 'DPI_AWARENESS_CONTEXT_UNAWARE_GDISCALED

    End Sub
    ''' <summary>
    ''' This does nothing unless an Ensure routine has run since the last restore. Clearing the flag
    ''' lets the next Ensure routine change awareness again.
    ''' </summary>
    Sub Display_DPI_RestoreDPIawareness()

        'Restores the DPI awareness of this thread to the setting stored before it was changed
        If DPIawarenessSet = False Then Exit Sub

        'Track that the awareness is no longer changed
        DPIawarenessSet = False

        'Set the PREVIOUS DPI setting for this thread back
        Call SetThreadDpiAwarenessContext(DPIawarenessPrev)
        DPIawarenessPrev = 0

    End Sub


    ''' <summary>
    ''' This pairs with Display_OpenDC. A DC from GetDC on the whole screen is freed with ReleaseDC
    ''' and a null window, not with DeleteDC. The result of ReleaseDC is ignored.
    ''' </summary>
    Sub Display_CloseDC(ByVal dispDC As IntPtr)

        Dim tInt As Int32

        tInt = ReleaseDC(System.IntPtr.Zero, dispDC)

    End Sub
    ''' <summary>
    ''' Each handle returned here must be released once through Display_CloseDC.
    ''' </summary>
    Function Display_OpenDC() As IntPtr
        Display_OpenDC = GetDC(IntPtr.Zero)
    End Function

    ''' <summary>
    ''' The caller owns the brush and frees it with hBrush_Destroy.
    ''' </summary>
    Function hBrush_CreateSolidBrush(ByVal brushColor As Int32) As IntPtr

        'Creates a brush object. RESULT: 1 object
        hBrush_CreateSolidBrush = CreateSolidBrush(brushColor)

    End Function

    ''' <summary>
    ''' Only CR+LF pairs are stripped from hatchPatternStr; a lone CR or LF stays in the pattern.
    ''' Only the two pattern branches write hatchPatternDC; the solid and native branches leave it
    ''' as passed. For native hatch styles, CreateHatchBrush draws the hatch lines in brushColor,
    ''' and the gaps take the DC's background color and mode.
    ''' </summary>
    Function hBrush_CreateHatchBrush(ByVal brushColor As Int32, ByVal hatchType As Int32,
                                     ByVal hatchPatternStr As String, ByVal hatchPatternWidth As Int32, ByVal hatchPatternHeight As Int32,
                                     ByRef hatchPatternDC As IntPtr) As IntPtr

        'Creates a brush of the given color, and of the given hatch type and pattern.
        'Key Inputs:
        ' brushColor: if the hatchStyle is >= 0, then this is color used for the pattern.  Otherwise, this color is used for the background (if not transparent).  If is it ALTERNATE_OFF (-1), then the brushColor is ignored and black is used as the background color.

        'NOTES:
        'The procedure returns a DC for the brush, as opposed to the brush itself.  This is because it's possible for character graphic brushes (bitmap) to take up space.  We therefore need to keep the DC around so it can be reclaimed later.

        'hatchPatternDC will hold the hatch pattern information -- one byte per pixel, in a grayscale of 256 colors. 
        'This is the DC whose pattern determines the hatch bit patterns for the image.  Note that CreateDibSection may bead too slow for realtime use??

        'make sure that the hatchPatternStr has no Chr(10) or Chr(13) values; trim out
        hatchPatternStr = Replace(hatchPatternStr, vbCrLf, "")

        If hatchType = HatchBrushConstants.HS_SOLID Then

            'Create a solid color brush that already has the correct color for the background
            hBrush_CreateHatchBrush = CreateSolidBrush(brushColor)

        ElseIf (hatchType >= HatchBrushConstants.HATCH_BITMAP_1) And (hatchType <= HatchBrushConstants.HATCH_BITMAP_8) Then

            'This is a patterned brush; the hatchPatternStr is needed in order to create the brush
            'Create a brush from the given pattern
            hBrush_CreateHatchBrush = hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)

        ElseIf hatchType = HatchBrushConstants.ALTERNATE_OFF Then

            'This means that the brush pattern used is entirely white (there is no hatch pattern)
            'We need to create a hatch dot pattern for the hatch pattern, then pass the
            'Create a brush from the given pattern
            hatchPatternStr = New String(CChar("0"), 8 * 8)
            ' This builds an 8×8 pattern of 64 "0" characters.
            hatchPatternWidth = 8
            hatchPatternHeight = 8
            hBrush_CreateHatchBrush = hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)

        Else

            'This is not a pattern brush, but rather a native brush

            'This region handles only native pattern brushes
            'Create the brush for the appropriate hatch style
            hBrush_CreateHatchBrush = CreateHatchBrush(hatchType, brushColor)

        End If

    End Function
    ''' <summary>
    ''' The handle is taken ByRef and zeroed, so a second call on the same variable, or a call on a
    ''' zero handle, does nothing.
    ''' </summary>
    Sub hBrush_Destroy(ByRef hBrush As IntPtr)

        If hBrush = IntPtr.Zero Then Exit Sub

        'Destroys a brush; it will no longer be available for use
        Call DeleteObject(hBrush)

        'Reset the handler to zero
        hBrush = IntPtr.Zero

    End Sub

    Private Sub hPal_GetLogPalArray_FromRGBarray(ByRef argbArray() As Int32, ByRef lpColorArray() As Int32)

        'This takes a normal RGB color table, such as that found in an ARGB bitmap, and converts it
        'to a bitmap palette with the reversed color order as well as the correct padding of zeroes.

        'First, ReDim the array to fit the existing number of colors
        ReDim lpColorArray(argbArray.Length - 1)

        Dim cBytes(3) As Byte

        'Now for the complicated part:
        'Loop through the colors array

        For x = 0 To argbArray.Length - 1

            'Convert Int32 to argbByteArray
            cBytes = BitConverter.GetBytes(argbArray(x))

            'Set order from A R G B to B G R A
            cBytes(0) = cBytes(3) 'B=A
            cBytes(1) = cBytes(2) 'G=G
            cBytes(2) = cBytes(1) 'R=R
            cBytes(3) = 0 'A=B

            lpColorArray(x) = BitConverter.ToInt32(cBytes, 0)

        Next

    End Sub


    ''' <summary>
    ''' A zero width or height becomes 1. Only 1, 4, 8 and 16 bits per pixel are accepted; anything
    ''' else falls back to 1.
    ''' </summary>
    Function hDC_Create_WithColorTable(ByVal imgW As Int32, ByVal imgH As Int32, ByVal imgBPP As Int32, ByRef imgColorTable() As Int32, ByVal imgBackColor As Int32) As IntPtr

        'This function creates a device compatible Image DC using the given color table.
        'This IS NOT VERY EFFICIENT as it uses ColorTable structures and GDI dibs.

        'This function IS NOT how you should create device compatible DCs; rather, you should
        'simply create the image using the exact color format as the display; this way, the
        'two color spaces will be identical and GDI bitblt operations will be faster.
        'In the future, more efficient bitmap creation options will be made available without
        'making use of color tables for 16-bit/24-bit image drawing.  This is very important
        'to compatibility with GDI...

        'This function creates an image with a given color palette represented by ColorTable and a desired BitDepth.
        'NOTE: the color palette must match the number of colors in the image as noted by the bit depth

        'NOTES ON CREATION PROCESS:
        'Note: You cannot select a GDI bitmap into a DDB (non-compatible) DC.
        'This means that you cannot create a non-compatible DC and expect the GDI
        'to automatically convert to and from color tables.  This was a mistake
        'and is the cause of numerous complaints.

        'source: http://support.microsoft.com/kb/69280
        'PRB: Cannot SelectObject a CreateDIBitmap into a Memory DC
        '
        'The following code builds on the code listed below and uses it to solve a problem
        'at the following web page:
        '
        'http://premium.microsoft.com/msdn/library/techart/msdn_wininet.htm
        '
        'The solution given at this Internet site is to create a huge one-row dynamic array
        'and then treat it as if it were a two-dimensional array. The explanation states that
        'this is required because Visual Basic doesn't support arrays larger than 64K (actually
        '64K - 16 bytes) and because Visual Basic doesn't support the GlobalPointer member of
        'the BITMAPINFOHEADER data structure.
        '
        'The solution given at this Internet site doesn't work because:
        '
        '(1) Visual Basic should not be used to directly assign local addresses to any structure
        'member variable because these addresses are only temporary and might no longer exist
        'by the time the application makes the call to CreateDIBitmap. (If addresses are assigned
        ' to structure pointer member variables, then the application should lock them down and
        'render them permanent by calling one of the global memory APIs and then making sure that.
        'the application frees them). Instead, the application should pass constant two-dimensional
        'arrays to any API call that requires them because Visual Basic will automatically pass the
        'addresses to these arrays unless they are enclosed within parentheses.
        '
        '(2) Visual Basic should not be used to pass structures containing strings (either string
        '    variables or fixed-length string variables) to Windows API calls that expect these
        '    strings to change unless these structures are the entire contents of a user-defined
        '    type (because Visual Basic will create a temporary copy of the user-defined type,
        '    pass Windows the address of this temporary copy, and then overwrite the original.
        '    structure with the changed values). Instead, all Visual Basic string variables should
        '    be passed to such Windows API calls as string arrays.
        '
        'Because of conditions #1 and #2 above, if an application saves an anonymous array's
        'address in the GlobalPointer member and then passes a structure containing the changed
        'global array data to an API with a small internal array (for example, 256 bytes or
        'fewer), the application will get nonsensical results. And, if a Visual Basic string has
        'been passed to an API that expects a string within a user-defined type to be modified
        'instead of the variable, then the returned string within the original user-defined
        'type will not have been changed.

        Dim hTestDC As IntPtr
        Dim tBitsPtr As IntPtr
        Dim hPcc As IntPtr
        Dim hDIBSection As IntPtr
        Dim hPrevDIB As IntPtr
        Dim hPal As IntPtr
        Dim hPrevPal As IntPtr
        Dim tColorArray() As Int32
        Dim nRealized As Int32

        'Check for the proper range of BPP
        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1
        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1

        'NOTES ON CREATION OF COMPATIBLE DC:
        'Create a generic DC with which to create a compatible image, but with no real size
        Dim tDevMode(0) As Byte
        UDT_InitDEVMODE(tDevMode)
        hTestDC = CreateDC_NoUDT("DISPLAY", Nothing, Nothing, tDevMode(0))

        'Create the correct DC with which to add the GDI Image
        'This has the default image size of one pixel by one pixel... OR has the correct color palette?
        hPcc = CreateCompatibleDC(hTestDC)

        'Delete the temporary DC (conserve resource KILOBYTES)
        Call DeleteDC(hTestDC)

        'NOTES ON CREATION OF IMAGE:
        'Create the bitmap with the correct height and width, and correct bits per plane mapped to the correct color table
        hDIBSection = hDIB_Create_WithColorTable(hPcc, imgW, imgH, imgBPP, imgColorTable, tBitsPtr)

        'Select the GDI Image into the compatible DC
        hPrevDIB = SelectObject(hPcc, hDIBSection)

        'Check to see if the supplied color table has the appropriate number of colors for the bit depth
        ReDim tColorArray(imgColorTable.Length - 1)
        hPal_GetLogPalArray_FromRGBarray(imgColorTable, tColorArray)

        'If this is a palette, the 2nd entry generally will be black.  It appears that this is flipped and the DIB does not like that
        'Unless the blue channel is greater than the green channel.
        If imgColorTable(1) <> 0 Then
            imgColorTable = imgColorTable
        End If

        'Create a proper color table with the exact number of colors
        hPal = hPal_Create(imgColorTable, 2 ^ imgBPP)

        'Select the Palette into the DC
        hPrevPal = SelectPalette(hPcc, hPal, 0)
        'Now realize the bitmap palette to match the bitmap colors
        nRealized = RealizePalette(hPcc)
        If nRealized <> imgColorTable.Length Then nRealized = nRealized

        'Make the DC compatible
        'This is wrong: no conversion takes place.  The DC is simply marked as a standard GDI DC for color control.
        Call hDC_Clear(hPcc, imgBackColor)

        'Set the DC's ability gray color table to the supplied value
        Call hDC_SetStretchToGray(hPcc, True)

        ' The returned DC has the DIB section and the palette selected into it. Their handles are
        ' not returned, so they can be reached only through this DC. The caller owns the DC.
        hDC_Create_WithColorTable = hPcc

        'Destroy what's needed
        'Palette
        Call hPal_Destroy(hPrevPal)
        'bitmap
        Call hDIB_Destroy(hPrevDIB)

        ' Return the new DC with the image contained within/attached (SELECTED)
        hDC_Create_WithColorTable = hPcc

    End Function


    'SUB CALLED BY STACK CALLER -- CAN BE EASILY CONVERTED TO FUNCTION

    Sub hDC_DrawGradient(ByVal imageDC As IntPtr, ByVal startColor As Int32, ByVal endColor As Int32, ByVal TopToBottom As Boolean, ByVal doubleGradient As Boolean)

        'The double gradient parameter indicates that the gradient is done twice, just in half the normal time.
        'The double gradient therefore returns back to the original color used at midway - the Double Gradient Hue.

        'Notes on values at a given point:
        'For a TopToBottom Gradient (TTB), the subroutine applies the same gradient
        'value to each pixel of constant Y value.  On the first counter pass, the gradient
        'color is added X-Times the rate of gradient change, essentially skipping changes in color
        'Thus, on the first gradient pass, the step through pixels becomes a BIG problem
        'the step distance (the number of pixels to move to change the gradient value)
        'is equal to the height divided by the gradient value.
        '
        'This means that for the first pixel value there is no change in color, but by the
        'point where the Y value has reached the height, the gradient has reached its color max
        'Similarly the collective rate of gradient color increase is the same for both the TTB and
        'Left-to-Right (LTR) gradients, so it is necessary to have separate formula translations
        'for each, specifically for the gradient value. (even though the formula takes place on each
        'rowData level).

        'Once the gradient hits the midpoint, the rate of change reverses and then the gradient
        'base color is increased DOWN (not up), either left of top as appropriate.

        'Variables used in the script:
        'imageDC: this is the DC of the image on which the drawing will take place.
        'startColor: This is the OleColor value at the output of the first outline.
        'endColor: This is the OleColor value at the end of the last required/defined outline
        'TopToBottom: This signals the direction of the gradient.  It may be either Y (TRUE) or X(FALSE).  This parameter not only defined the rate of change for the gradient, but also defined the linear at which the gradient will be applied (X vs Y)
        'doubleGradient: This indicates that the gradient is doing the change up to the midpoint in half time (along with an inverted rate of change up to the mid point), and the return back to the original color down the mid point.

        Dim w As Int32, h As Int32

        'Calculate the PerSquare values
        'For TopToBottom = *TTB* dX is TBD
        'For LeftToRight = *LTR* dY is TBD (indeterminate at set up as negative result indicates outside the line)
        'For TopToBottom = *TTB* dY equals y increment / total pixel distance (span)
        'For LeftToRight = *LTR* dX equals x increment / total pixel distance (span)

        'Set dimensions for the DC
        Call hDC_GetDimensions(imageDC, w, h)

        Dim bCol As Int32
        Dim rVal As Int32
        Dim gVal As Int32
        Dim bVal2 As Int32
        Dim bVal As Int32
        Dim gVal2 As Int32
        Dim eCol As Int32
        Dim rVal2 As Int32
        Dim RGBDivisor As Int32

        'Get the three color values for the start and end of the gradient
        bCol = startColor
        eCol = endColor

        'Get the RGB tricolors (#"### ### ###")
        rVal = bCol Mod 256
        bCol = (bCol - rVal) \ 256
        gVal = bCol Mod 256
        bCol = (bCol - gVal) \ 256
        bVal = bCol Mod 256

        rVal2 = eCol Mod 256
        eCol = (eCol - rVal2) \ 256
        gVal2 = eCol Mod 256
        eCol = (eCol - gVal2) \ 256
        bVal2 = eCol Mod 256

        'Non-absolutized values
        Dim rV As Double, gV As Double, bV As Double
        Dim rPP As Double, gPP As Double, bPP As Double


        If doubleGradient = True Then
            RGBDivisor = 2
        Else
            RGBDivisor = 1
        End If

        'Set the initial values for the RGB array
        rPP = rVal
        gPP = gVal
        bPP = bVal


        Dim tLong As Int32

        'PROCESSING STEP: Dimension for the Y"TTB" orientation
        If TopToBottom = True Then

            'Set the gradient values at 2STEP (half way del) and a divided dV for the double gradient.
            rV = ((rVal2 - rVal) / h) * RGBDivisor
            gV = ((gVal2 - gVal) / h) * RGBDivisor
            bV = ((bVal2 - bVal) / h) * RGBDivisor

            'Render the TTB gradient
            For tLong = 0 To h - 1

                'Draw the rectangle section
                Call hDC_DrawRect(imageDC, 0, tLong, w, tLong, RGB(rPP, gPP, bPP), False)

                'Increment the color values "gradient mechanism"
                rPP = rPP + rV
                gPP = gPP + gV
                bPP = bPP + bV

                'This is double gradient code meant to address a parabolic curve on the first initial segment (curve shape as depicted to reflect the dividend in effect twice for the curve.  This causes a cumulative change as shown by the curve vs. the linear output)
                If doubleGradient = True Then
                    'Change the gradient direction double gradient with a parabolic flairant faster and the the associated distance from the center point
                    If tLong + 1 = h \ RGBDivisor Then
                        'Change the color direction
                        rV = rV * -1
                        gV = gV * -1
                        bV = bV * -1
                    End If
                End If
            Next


        ElseIf TopToBottom = False Then

            'Set the gradient values at 2STEP (half way del) and a divided dV for the double gradient.
            rV = ((rVal2 - rVal) / w) * RGBDivisor
            gV = ((gVal2 - gVal) / w) * RGBDivisor
            bV = ((bVal2 - bVal) / w) * RGBDivisor

            'Render the LTR gradient
            For tLong = 0 To w - 1

                'Draw the rectangle section
                Call hDC_DrawRect(imageDC, tLong, 0, tLong, h, RGB(rPP, gPP, bPP), False)

                'Increment the color values "gradient mechanism"
                rPP = rPP + rV
                gPP = gPP + gV
                bPP = bPP + bV

                'This is double gradient code meant to address a parabolic curve on the first initial segment (curve shape as depicted to reflect the dividend in effect twice for the curve.  This causes a cumulative change as shown by the curve vs. the linear output)
                If doubleGradient = True Then
                    'Check to see if the distance reaches the gradient portion of this (the distance is twice as long as the value, and we're only doing half the distance.
                    'Change the gradient direction double gradient with a parabolic flairant faster and the the associated distance from the center point
                    If tLong + 1 = w \ RGBDivisor Then

                        'Change the color direction
                        rV = rV * -1
                        gV = gV * -1
                        bV = bV * -1

                    End If
                End If

            Next

        End If

    End Sub

    Sub hDC_DrawGradientRect(ByVal imageDC As IntPtr, ByVal startColor As Int32, ByVal endColor As Int32, ByVal TopToBottom As Boolean, ByVal doubleGradient As Boolean,
                             ByVal rectX1 As Int32, ByVal rectY1 As Int32, ByVal rectX2 As Int32, ByVal rectY2 As Int32)

        'Useful in pie/radial gradation used in various Microsoft/Apple/Google propriatary gradient routines.

        'Calculate the PerSquare values
        'For TopToBottom = *TTB* dX is TBD
        'For LeftToRight = *LTR* dY is TBD (indeterminate at set up as negative result indicates outside the line)
        'For TopToBottom = *TTB* dY equals y increment / total pixel distance (span)
        'For LeftToRight = *LTR* dX equals x increment / total pixel distance (span)

        'Set dimensions for the DC
        Dim w As Int32 = (rectX2 - rectX1) + 1
        Dim h As Int32 = (rectY2 - rectY1) + 1

        Dim bCol As Int32
        Dim rVal As Int32
        Dim gVal As Int32
        Dim bVal2 As Int32
        Dim bVal As Int32
        Dim gVal2 As Int32
        Dim eCol As Int32
        Dim rVal2 As Int32
        Dim RGBDivisor As Int32

        'Get the three color values for the start and end of the gradient
        bCol = startColor
        eCol = endColor

        'Get the RGB tricolors (#"### ### ###")
        rVal = bCol Mod 256
        bCol = (bCol - rVal) \ 256
        gVal = bCol Mod 256
        bCol = (bCol - gVal) \ 256
        bVal = bCol Mod 256

        rVal2 = eCol Mod 256
        eCol = (eCol - rVal2) \ 256
        gVal2 = eCol Mod 256
        eCol = (eCol - gVal2) \ 256
        bVal2 = eCol Mod 256

        'Non-absolutized values
        Dim rV As Double, gV As Double, bV As Double
        Dim rPP As Double, gPP As Double, bPP As Double

        If doubleGradient = True Then
            RGBDivisor = 2
        Else
            RGBDivisor = 1
        End If

        'Set the initial values for the RGB array
        rPP = rVal
        gPP = gVal
        bPP = bVal

        Dim tLong As Int32

        'PROCESSING STEP: Dimension for the Y"TTB" orientation
        If TopToBottom = True Then

            'Set the gradient values at 2STEP (half way del) and a divided dV for the double gradient.
            rV = ((rVal2 - rVal) / h) * RGBDivisor
            gV = ((gVal2 - gVal) / h) * RGBDivisor
            bV = ((bVal2 - bVal) / h) * RGBDivisor

            'Render the TTB gradient
            For tLong = 0 To h - 1

                'Draw the rectangle section
                Call hDC_DrawRect(imageDC, rectX1, rectY1 + tLong, rectX2, rectY1 + tLong, RGB(rPP, gPP, bPP), False)

                'Increment the color values "gradient mechanism"
                rPP = rPP + rV
                gPP = gPP + gV
                bPP = bPP + bV

                'This is double gradient code meant to address a parabolic curve on the first initial segment (curve shape as depicted to reflect the dividend in effect twice for the curve.  This causes a cumulative change as shown by the curve vs. the linear output)
                If doubleGradient = True Then
                    'Change the gradient direction double gradient with a parabolic flairant faster and the the associated distance from the center point
                    If tLong + 1 = h \ RGBDivisor Then
                        rV = rV * -1
                        gV = gV * -1
                        bV = bV * -1
                        doubleGradient = False
                    End If
                End If
            Next


        ElseIf TopToBottom = False Then

            'Set the gradient values at 2STEP (half way del) and a divided dV for the double gradient.
            rV = ((rVal2 - rVal) / w) * RGBDivisor
            gV = ((gVal2 - gVal) / w) * RGBDivisor
            bV = ((bVal2 - bVal) / w) * RGBDivisor

            'Render the LTR gradient
            For tLong = 0 To w - 1

                'Draw the rectangle section
                Call hDC_DrawRect(imageDC, tLong + rectX1, rectY1, tLong + rectX1, rectY2, RGB(rPP, gPP, bPP), False)

                'Increment the color values "gradient mechanism"
                rPP = rPP + rV
                gPP = gPP + gV
                bPP = bPP + bV
                ' The left-to-right pass clamps each component to 0 to 255 after every step; the
                ' top-to-bottom pass above does not.
                If rPP < 0 Then rPP = 0
                If rPP > 255 Then rPP = 255
                If gPP < 0 Then gPP = 0
                If gPP > 255 Then gPP = 255
                If bPP < 0 Then bPP = 0
                If bPP > 255 Then bPP = 255

                'This is double gradient code meant to address a parabolic curve on the first initial segment (curve shape as depicted to reflect the dividend in effect twice for the curve.  This causes a cumulative change as shown by the curve vs. the linear output)
                If doubleGradient = True Then
                    'Check to see if the distance reaches the gradient portion of this (the distance is twice as long as the value, and we're only doing half the distance.
                    If tLong + 1 = w \ RGBDivisor Then
                        rV = rV * -1
                        gV = gV * -1
                        bV = bV * -1
                        doubleGradient = False
                    End If
                End If

            Next

        End If

    End Sub

    Sub Rotation_GetRotatedRectRange(ByVal rectX1 As Int32, ByVal rectY1 As Int32, ByVal rectX2 As Int32, ByVal rectY2 As Int32,
                                     ByVal rotationPointX As Int32, ByVal rotationPointY As Int32,
                                     ByVal rotationAngle As Double, ByRef newTop As Int32, ByRef newLeft As Int32, ByRef newBottom As Int32, ByRef newRight As Int32)

        'Determine where the x1,y1 and x2,y2 values are from the rotation angle and get the extremum values
        Dim tX11 As Int32, tY11 As Int32
        Dim tX21 As Int32, tY21 As Int32
        Dim tX12 As Int32, tY12 As Int32
        Dim tX22 As Int32, tY22 As Int32
        Dim tLeft As Int32 = 32767, tRight As Int32 = -32768
        Dim tTop As Int32 = 32767, tBottom As Int32 = -32768

        'Get the required points
        Call Rotation_RotatePoint(rectX1, rectY1, rotationAngle, tX11, tY11, rotationPointX, rotationPointY, False)
        Call Rotation_RotatePoint(rectX1, rectY2, rotationAngle, tX21, tY21, rotationPointX, rotationPointY, False)
        Call Rotation_RotatePoint(rectX2, rectY1, rotationAngle, tX12, tY12, rotationPointX, rotationPointY, False)
        Call Rotation_RotatePoint(rectX2, rectY2, rotationAngle, tX22, tY22, rotationPointX, rotationPointY, False)

        'Find the left, top, bottom, and right points
        If tX11 < tLeft Then tLeft = tX11
        If tX11 > tRight Then tRight = tX11
        If tX21 < tLeft Then tLeft = tX21
        If tX21 > tRight Then tRight = tX21
        If tX12 < tLeft Then tLeft = tX12
        If tX12 > tRight Then tRight = tX12
        If tX22 < tLeft Then tLeft = tX22
        If tX22 > tRight Then tRight = tX22

        If tY11 < tTop Then tTop = tY11
        If tY11 > tBottom Then tBottom = tY11
        If tY21 < tTop Then tTop = tY21
        If tY21 > tBottom Then tBottom = tY21
        If tY12 < tTop Then tTop = tY12
        If tY12 > tBottom Then tBottom = tY12
        If tY22 < tTop Then tTop = tY22
        If tY22 > tBottom Then tBottom = tY22

        'Return the required new dimensions for the strectched rectangle
        newTop = tTop
        newLeft = tLeft
        newBottom = tBottom
        newRight = tRight

    End Sub


    Private Function UDT_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, ByVal NumBitsForSIGN As Int32, ByVal reverseBytes As Boolean) As Int32

        'NOTE: If numBitsForSIGN < 0, function returns to zero
        Dim ByteArray(3) As Byte
        Dim ByteValue As UInt32

        UDT_4BytesToLONG = 0

        ' Without reverseBytes the bytes are laid out little-endian, so ByteLow is the least
        ' significant byte. With reverseBytes, ByteHigh becomes the least significant byte
        ' instead. BitConverter reads in machine order, which is little-endian on Windows.
        If reverseBytes = False Then
            'Set the array
            ByteArray(0) = ByteLow
            ByteArray(1) = ByteMidL
            ByteArray(2) = ByteMidH
            ByteArray(3) = ByteHigh
        Else
            'Set the array in reverse order
            ByteArray(3) = ByteLow
            ByteArray(2) = ByteMidL
            ByteArray(1) = ByteMidH
            ByteArray(0) = ByteHigh
        End If


        ByteValue = BitConverter.ToUInt32(ByteArray, 0)
        ' With NumBitsForSIGN = n above zero, values at or above 2^(n-1) are read as two's
        ' complement. For n = 16, 65534 (bytes FE FF) becomes -2. For n = 32, 4294967295 becomes
        ' -1. Bytes above the n-th bit are expected to be zero: with n = 16 the value 65536 comes
        ' back as 0.
        If NumBitsForSIGN > 0 Then
            If ByteValue > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                UDT_4BytesToLONG = ByteValue - (2 ^ NumBitsForSIGN)
            Else
                UDT_4BytesToLONG = ByteValue
            End If
        Else
            ' With no sign width, a value above 2,147,483,647 does not fit the Int32 result, and
            ' the conversion throws OverflowException.
            UDT_4BytesToLONG = ByteValue
        End If

    End Function
End Module
