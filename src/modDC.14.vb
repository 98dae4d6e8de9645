' Wraps GDI device-context calls and also works on raw pixel byte arrays. It packs 8-bit gray
' pixels into 1-bit rows and tests RGB byte triples for grayscale or pure black and white. It sets
' and reads arc direction, reads text metrics and ABC character widths for codes or glyph indices
' 0 to 255, reports display scaling from a window's DPI, and picks the text anchor point. Each hDC
' method passes the caller's device-context handle straight to a Win32 call and copies results
' into ByRef outputs. The methods keep no shared state, so they can be called in any order once
' the caller holds a valid handle.
Imports System.Runtime.InteropServices

Partial Module modDC

#Region "BitmapMetadata"
    ''' <summary>
    ''' Four bytes laid out as one 32-bit Win32 color value, used as the color field of LogBrush.
    ''' </summary>
    Private Structure ColorRef
        Dim byte0 As Byte
        Dim byte1 As Byte
        Dim byte2 As Byte
        Dim byte3 As Byte
    End Structure

    ''' <summary>
    ''' Each member is a distinct power of two matching a Win32 GCP_ constant, so flags are combined
    ''' with Or.
    ''' </summary>
    Private Enum GCPFlags As UInteger
        GCP_DBCS = &H1
        GCP_REORDER = &H2
        GCP_USEKERNING = &H8
        GCP_GLYPHSHAPE = &H10
        GCP_LIGATE = &H20
        GCP_DIACRITIC = &H100
        GCP_KASHIDA = &H400
        GCP_ERROR = &H8000
        GCP_JUSTIFY = &H10000
        GCP_CLASSIN = &H80000
        GCP_MAXEXTENT = &H100000
        GCP_JUSTIFYIN = &H200000
        GCP_DISPLAYZWG = &H400000
        GCP_SYMSWAPOFF = &H800000
        GCP_NUMERICOVERRIDE = &H1000000
        GCP_NEUTRALOVERRIDE = &H2000000
        GCP_NUMERICSLATIN = &H4000000
        GCP_NUMERICSLOCAL = &H8000000
    End Enum

    ''' <summary>
    ''' Mirrors the Win32 GCP_RESULTS layout: StructSize must hold the marshalled size before a
    ''' call, and each IntPtr field points to an array the caller allocates.
    ''' </summary>
    Private Structure GCP_RESULTSA
        Dim StructSize As Integer
        ''' <summary>
        ''' LPTStr marshals the string as a platform-dependent character pointer.
        ''' </summary>
        <MarshalAs(UnmanagedType.LPTStr)>
        Dim OutString As String
        Dim Order As IntPtr
        Dim Dx As IntPtr
        Dim CaretPos As IntPtr
        Dim lpClass As IntPtr
        Dim Glyphs As IntPtr
        Dim GlyphCount As Integer
        Dim MaxFit As Integer
    End Structure

    ''' <summary>
    ''' Field order and widths match the ANSI TEXTMETRIC, where the character fields are single
    ''' bytes; GetTextMetricsA fills it in place.
    ''' </summary>
    <Serializable()>
    Public Structure TEXTMETRICA
        Dim tmHeight As Integer
        Dim tmAscent As Integer
        Dim tmDescent As Integer
        Dim tmInternalLeading As Integer
        Dim tmExternalLeading As Integer
        Dim tmAveCharWidth As Integer
        Dim tmMaxCharWidth As Integer
        Dim tmWeight As Integer
        Dim tmOverhang As Integer
        Dim tmDigitizedAspectX As Integer
        Dim tmDigitizedAspectY As Integer
        Dim tmFirstChar As Byte
        Dim tmLastChar As Byte
        Dim tmDefaultChar As Byte
        Dim tmBreakChar As Byte
        Dim tmItalic As Byte
        Dim tmUnderlined As Byte
        Dim tmStruckOut As Byte
        Dim tmPitchAndFamily As Byte
        Dim tmCharSet As Byte
    End Structure

    ''' <summary>
    ''' Mirrors LOGBRUSH: style, a 32-bit color and a hatch value held as a 32-bit Integer.
    ''' </summary>
    Private Structure LogBrush

        Dim Style As Integer
        Dim ClrRef As ColorRef
        Dim lpHatch As Integer

    End Structure

    ''' <summary>
    ''' Holds a device-context handle and, in old and current pairs, bitmap, font, pen, brush and
    ''' palette handles, plus bits per pixel, a pointer and a GCHandle.
    ''' </summary>
    Private Structure hDC_Handles
        Dim hdc As IntPtr
        Dim oldBMP As IntPtr
        Dim currBMP As IntPtr
        Dim currPtr As IntPtr
        Dim currBPP As Integer
        Dim oldFon As IntPtr
        Dim currFON As IntPtr
        Dim oldPEN As IntPtr
        Dim currPEN As IntPtr
        Dim oldBRU As IntPtr
        Dim currBRU As IntPtr
        Dim oldPal As IntPtr
        Dim currPAL As IntPtr
        Dim gcHand As GCHandle
    End Structure
#End Region

    '######################################################################
    '  functions
    '######################################################################

#Region "Pixel Data Management (de/encoding, ends)"

    ''' <summary>
    ''' Packs one byte per pixel, row-major with imgWidth pixels per row, into 1 bit per pixel,
    ''' first pixel in bit 7. Values above bwCutoff become 1 (white) and all others 0 (black). Each
    ''' row starts on a new byte, so unused low bits at the end of a row stay 0. For example, width
    ''' 10 packs 8 pixels into the first byte and 2 into bits 7 and 6 of the second. With
    ''' startRowsOnByteBoundaries False the rows follow each other bit by bit. mainArray is
    ''' replaced by the packed result.
    ''' </summary>
    Public Sub ArrayB_8bitTo1bit(ByRef mainArray() As Byte, imgWidth As Integer, imgHeight As Integer, Optional bwCutoff As Integer = 127, Optional startRowsOnByteBoundaries As Boolean = True)
        ' Convert an 8bpp data array to a 1bpp data array

        Dim newLen As Double = CDbl(mainArray.Length / 8.0)
        ' Ceiling of Length / 8 by integer division plus one on a remainder, e.g. 20 pixels gives
        ' 2.5, so 3 bytes.
        Dim newLenInt As Integer = CInt(mainArray.Length \ 8)
        If newLen > newLenInt Then newLenInt += 1

        ' Bytes per packed row, rounded up the same way: width 10 gives 2.
        Dim widthDivBits As Double = CDbl(imgWidth / 8.0)
        Dim widthDivBytes As Integer = CInt(imgWidth \ 8)
        If widthDivBits > widthDivBytes Then widthDivBytes += 1

        Dim tmpByte As Byte                             ' color byte value
        Dim tmpResult() As Byte                         ' monochrome result array
        ' Row-aligned output needs bytes-per-row times height, e.g. 10 x 3 gives 6 bytes;
        ' otherwise only the ceiling of the pixel count.
        If startRowsOnByteBoundaries Then
            ReDim tmpResult(widthDivBytes * imgHeight - 1)
        Else
            ReDim tmpResult(newLenInt - 1)
        End If

        Dim tmpByteIdx As Integer = 0
        Dim storeByte As Byte = 0                       ' monochrome result byte we will write to
        ' Counts down from 7 to 0 so the first pixel of each byte lands in the most significant
        ' bit.
        Dim bitMask As Integer = 7                      ' the bit the current pixel is stored under

        Dim imax As Integer = mainArray.Length - 1

        For i As Integer = 0 To imax                ' step through each pixel in the original array

            tmpByte = mainArray(i)
            ' Strictly greater: with the default cutoff 127 a value of 127 is black and 128 is
            ' white. Math.Pow(2, bitMask) is the bit's value, e.g. bitMask 7 gives 128.
            If tmpByte > bwCutoff Then
                ' > WHITE PIXEL
                tmpResult(tmpByteIdx) = tmpResult(tmpByteIdx) Or CByte(Math.Pow(2, bitMask))
            Else
                ' < BLACK PIXEL
                ' mask value of 0 set in resultByte, no changes needed
            End If

            bitMask -= 1                            ' Go to the next bit in resultArray

            ' A filled byte moves on before the row-end test, so a row whose width is a multiple
            ' of 8 does not leave an empty byte between rows.
            If bitMask < 0 Then
                bitMask = 7                         ' reset bitmask
                tmpByteIdx += 1                     ' go to the next byte in resultArray
            Else
                ' Width 10 trace: pixel i = 9 sets bit 6 of byte 1 and bitMask drops to 5; (9 + 1)
                ' Mod 10 = 0, so pixel 10 starts at bit 7 of byte 2.
                If i > 0 And startRowsOnByteBoundaries Then
                    If (i + 1) Mod imgWidth = 0 Then
                        ' end of row condition, start on the next byte no matter what
                        bitMask = 7
                        tmpByteIdx += 1
                    End If
                End If
            End If
        Next

        ' bitMask 7 means tmpByteIdx already points past the last byte used; otherwise that
        ' partial byte is kept. For 20 unaligned pixels the loop ends with index 2 and bitMask 3,
        ' so 3 bytes remain. For an empty input the result is a zero-length array.
        If bitMask = 7 Then
            ' resize to the last byte used
            ReDim Preserve tmpResult(tmpByteIdx - 1)
        Else
            ' resize to the last byte used AND add a partial byte
            ReDim Preserve tmpResult(tmpByteIdx)
        End If

        ' Because mainArray is ByRef, the caller's variable now refers to the trimmed packed
        ' array.
        mainArray = tmpResult
    End Sub

    ''' <summary>
    ''' Walks the bytes as R, G, B triples and returns False at the first triple whose bytes differ.
    ''' An empty array, or one shorter than 3 bytes, returns True. Trailing bytes past the last
    ''' whole triple are not checked.
    ''' </summary>
    Public Function ArrayB_RGB_IsGrayscale(ByRef mainArray() As Byte) As Boolean

        Dim result As Boolean = True
        Dim i As Integer
        Dim lngSent As Integer = &HFFFFFF
        Dim lngReceived As Integer 'As Double
        Dim tmpResult(3 - 1) As Byte
        For i = 0 To mainArray.Length - 3 Step 3
            System.Array.Copy(mainArray, i, tmpResult, 0, 3)
            If tmpResult(0) <> tmpResult(1) Then Return False
            If tmpResult(0) <> tmpResult(2) Then Return False
        Next i

        Return result

    End Function

    ''' <summary>
    ''' Returns True only when every whole triple is 0,0,0 or 255,255,255. Shorter or empty input
    ''' returns True.
    ''' </summary>
    Public Function ArrayB_RGB_IsBlackAndWhite(ByRef mainArray() As Byte) As Boolean

        Dim result As Boolean = True
        Dim i As Integer
        Dim lngSent As Integer = &HFFFFFF
        Dim lngReceived As Integer ' As Double
        Dim tmpResult(4 - 1) As Byte
        For i = 0 To mainArray.Length - 3 Step 3
            System.Array.Copy(mainArray, i, tmpResult, 0, 3)
            ' Only three bytes are copied, so the fourth stays 0. On a little-endian machine
            ' 255,255,255 reads as &HFFFFFF and 0,0,0 reads as 0.
            lngReceived = CInt(BitConverter.ToInt32(tmpResult, 0))
            If (lngReceived <> 0) AndAlso (lngReceived <> lngSent) Then Return False
        Next i

        Return result

    End Function


#End Region


#Region "GDI+"


    ''' <summary>
    ''' SetArcDirection returns the previous direction, or 0 on failure. True therefore means the
    ''' call succeeded, not that the direction changed.
    ''' </summary>
    Public Function hDC_SetArcDirection(hDC As IntPtr, dirClockwise As Boolean) As Boolean

        Dim lngOldArcDirection As Integer = 0

        If dirClockwise Then
            lngOldArcDirection = SetArcDirection(hDC, AD_CLOCKWISE)
        Else
            lngOldArcDirection = SetArcDirection(hDC, AD_COUNTERCLOCKWISE)
        End If

        Return lngOldArcDirection <> 0

    End Function

    ''' <summary>
    ''' Also returns False when GetArcDirection fails, since its failure value 0 is not
    ''' AD_CLOCKWISE.
    ''' </summary>
    Public Function hDC_GetArcDirection_IsClockwiseh(hDC As IntPtr) As Boolean

        Dim clock As Integer = 0

        clock = GetArcDirection(hDC)

        Return clock = AD_CLOCKWISE

    End Function

#End Region

    '######################################################################
    '  internal functions
    '######################################################################

#Region "Font Metrics"


    ''' <summary>
    ''' The A and C spacings are signed and may be negative for glyphs that overhang; B is the
    ''' unsigned width of the glyph itself.
    ''' </summary>
    Private Structure ABC
        Dim aSpace As Integer
        Dim bSpace As UInteger
        Dim cSpace As Integer
    End Structure

    Private Structure ABCFLOAT
        Dim aSpace As Single
        Dim bSpace As Single
        Dim cSpace As Single
    End Structure

    ' Get all font widths in ANSI using integers
    Public Function hDC_GetFontABCwidths_ANSIi(hDC As IntPtr, ByRef retAspaces() As Integer, ByRef retBspaces() As Integer, ByRef retCspaces() As Integer) As Boolean

        'http://www.vbforums.com/showthread.php?113150-Japanese-text-and-font-support

        Dim i As UShort
        ' The chars array lists 0 to 255 and is passed with a count of 256, so GetCharABCWidthsI
        ' reads widths for those glyph indices rather than character codes.
        Const getCount As Integer = 255

        Dim chars(getCount) As UShort
        For i = 0 To 255
            chars(i) = i
        Next i
        Dim totCount As Integer = getCount + 1

        Dim ret As Integer
        Dim widths(255) As ABC
        ret = GetCharABCWidthsI(hDC, 0, CUInt(totCount), chars, widths)

        ' Each output array gets one entry per widths entry, 256 here. The values are copied even
        ' when the call fails, so callers must check the return value.
        ReDim retAspaces(widths.Length - 1)
        ReDim retBspaces(widths.Length - 1)
        ReDim retCspaces(widths.Length - 1)
        For j As Integer = 0 To widths.Length - 1
            retAspaces(j) = widths(j).aSpace
            retBspaces(j) = CInt(widths(j).bSpace)
            If retBspaces(j) <> 0 Then retBspaces(j) = retBspaces(j)
            retCspaces(j) = widths(j).cSpace
        Next j

        ' GDI returns nonzero on success.
        Return ret <> 0

    End Function

    ''' <summary>
    ''' Reads character codes 0 to 255 inclusive, which is 256 entries. The outputs take the full
    ''' 1000-entry length of widths, so entries from 256 on stay 0.
    ''' </summary>
    Public Function hDC_GetFontABCwidths_ANSIa(hDC As IntPtr, ByRef retAspaces() As Integer, ByRef retBspaces() As Integer, ByRef retCspaces() As Integer) As Boolean

        Dim i As UShort
        Const getCount As Integer = 255

        Dim chars(getCount) As UShort
        For i = 0 To 255
            chars(i) = i
        Next i
        Dim totCount As Integer = getCount + 1

        Dim ret As Integer
        Dim widths(999) As ABC
        ret = GetCharABCWidthsA(hDC, 0, CUInt(getCount), widths)

        ReDim retAspaces(widths.Length - 1)
        ReDim retBspaces(widths.Length - 1)
        ReDim retCspaces(widths.Length - 1)

        For j As Integer = 0 To widths.Length - 1
            retAspaces(j) = widths(j).aSpace
            retBspaces(j) = CInt(widths(j).bSpace)
            If retBspaces(j) <> 0 Then retBspaces(j) = retBspaces(j)
            retCspaces(j) = widths(j).cSpace
        Next j

        Return ret <> 0

    End Function

    ''' <summary>
    ''' Reads metrics for the font currently selected into hDC. Byte flags become True when nonzero.
    ''' All outputs are copied even when the call returns False.
    ''' </summary>
    Public Function hDC_GetFontMetrics_ANSI(hDC As IntPtr,
                                           ByRef retAscent As Integer,
                                           ByRef retDescent As Integer,
                                           ByRef retHeight As Integer,
                                           ByRef retLeadingInternal As Integer,
                                           ByRef retLeadingExternal As Integer,
                                           ByRef retWeight As Integer,
                                           ByRef retItalic As Boolean,
                                           ByRef retUnderline As Boolean,
                                           ByRef retStrike As Boolean,
                                           ByRef retOverhang As Integer,
                                           ByRef retFirstChar As Integer,
                                           ByRef retLastChar As Integer,
                                           ByRef retDefaultChar As Integer
                                           ) As Boolean

        Dim TEXTMETRICsrc As New TEXTMETRICA

        Dim ret As Boolean = GetTextMetricsA(hDC, TEXTMETRICsrc)

        retAscent = TEXTMETRICsrc.tmAscent
        retDescent = TEXTMETRICsrc.tmDescent
        retHeight = TEXTMETRICsrc.tmHeight

        retLeadingInternal = TEXTMETRICsrc.tmInternalLeading
        retLeadingExternal = TEXTMETRICsrc.tmExternalLeading

        retWeight = TEXTMETRICsrc.tmWeight
        retItalic = TEXTMETRICsrc.tmItalic <> 0
        retUnderline = TEXTMETRICsrc.tmUnderlined <> 0
        retStrike = TEXTMETRICsrc.tmStruckOut <> 0

        retOverhang = TEXTMETRICsrc.tmOverhang
        retFirstChar = TEXTMETRICsrc.tmFirstChar
        retLastChar = TEXTMETRICsrc.tmLastChar
        retDefaultChar = TEXTMETRICsrc.tmDefaultChar

        Return ret

    End Function

    ''' <summary>
    ''' Fills 256 float entries for codes 0 to 255. The B width passes through CInt, so it is
    ''' rounded to a whole number with ties to even: 6.5 becomes 6 and 7.5 becomes 8.
    ''' </summary>
    Public Function hDC_GetFontABCwidths_ANSIf(hDC As IntPtr, ByRef retAspaces() As Double, ByRef retBspaces() As Double, ByRef retCspaces() As Double) As Boolean

        Dim i As Integer
        Const getCount As Integer = 255
        Dim totCount As Integer = getCount + 1
        Dim widths(totCount - 1) As ABCFLOAT
        Dim ret As Integer
        ret = GetCharABCWidthsFloat(hDC, 0, 255, widths)

        ReDim retAspaces(widths.Length - 1)
        ReDim retBspaces(widths.Length - 1)
        ReDim retCspaces(widths.Length - 1)

        For i = 0 To widths.Length - 1
            retAspaces(i) = widths(i).aSpace
            retBspaces(i) = CInt(widths(i).bSpace)
            If retBspaces(i) <> 0 Then retBspaces(i) = retBspaces(i)
            retCspaces(i) = widths(i).cSpace
        Next i

        Return ret <> 0

    End Function

    ''' <summary>
    ''' Same layout as the A variant, 256 filled entries out of 1000, with GetCharABCWidthsW reading
    ''' codes 0 to 255 as Unicode characters.
    ''' </summary>
    Public Function hDC_GetFontABCwidths_ANSIw(hDC As IntPtr, ByRef retAspaces() As Integer, ByRef retBspaces() As Integer, ByRef retCspaces() As Integer) As Boolean

        'http://www.vbforums.com/showthread.php?113150-Japanese-text-and-font-support

        Dim i As UShort
        Const getCount As Integer = 255

        Dim chars(getCount) As UShort
        For i = 0 To 255
            chars(i) = i
        Next i
        Dim totCount As Integer = getCount + 1

        Dim ret As Integer
        Dim widths(999) As ABC
        ret = GetCharABCWidthsW(hDC, 0, CUInt(getCount), widths)

        ReDim retAspaces(widths.Length - 1)
        ReDim retBspaces(widths.Length - 1)
        ReDim retCspaces(widths.Length - 1)

        For j As Integer = 0 To widths.Length - 1
            retAspaces(j) = widths(j).aSpace
            retBspaces(j) = CInt(widths(j).bSpace)
            If retBspaces(j) <> 0 Then retBspaces(j) = retBspaces(j)
            retCspaces(j) = widths(j).cSpace
        Next j

        Return ret <> 0

    End Function

    ''' <summary>
    ''' Same 1000-entry result layout as the A and W variants, with widths from GetCharABCWidths
    ''' over codes 0 to 255.
    ''' </summary>
    Public Function hDC_GetFontABCwidths_ANSI(hDC As IntPtr, ByRef retAspaces() As Integer, ByRef retBspaces() As Integer, ByRef retCspaces() As Integer) As Boolean

        'http://www.vbforums.com/showthread.php?113150-Japanese-text-and-font-support

        Dim i As UShort
        Const getCount As Integer = 255

        Dim chars(getCount) As UShort
        For i = 0 To 255
            chars(i) = i
        Next i
        Dim totCount As Integer = getCount + 1

        Dim ret As Integer
        Dim widths(999) As ABC
        ret = GetCharABCWidths(hDC, 0, CUInt(getCount), widths)

        ReDim retAspaces(widths.Length - 1)
        ReDim retBspaces(widths.Length - 1)
        ReDim retCspaces(widths.Length - 1)

        For j As Integer = 0 To widths.Length - 1
            retAspaces(j) = widths(j).aSpace
            retBspaces(j) = CInt(widths(j).bSpace)
            If retBspaces(j) <> 0 Then retBspaces(j) = retBspaces(j)
            retCspaces(j) = widths(j).cSpace
        Next j

        Return ret <> 0

    End Function

#End Region


    ''' <summary>
    ''' 96 DPI is the 100% baseline, so 144 DPI gives 1.5 and returns 150.0. GetDpiForWindow returns
    ''' 0 for an invalid window, giving 0.
    ''' </summary>
    Public Function Display_GetScalingFactorPct(hWnd As IntPtr) As Double

        Dim dpi As Integer = GetDpiForWindow(hWnd)
        Dim scale As Double = dpi / 96.0
        scale = scale
        Return scale * 100.0

    End Function

#Region "TEXT ANCHOR"

    ''' <summary>
    ''' Later text output treats its y coordinate as the baseline and its x coordinate as the left
    ''' edge.
    ''' </summary>
    Public Sub hDC_SetTextAlign_BASELINE(hDC As IntPtr)

        SetTextAlign(hDC, TA_BASELINE Or TA_LEFT)

    End Sub

    ''' <summary>
    ''' Later text output treats its point as the top-left corner of the text's bounding box.
    ''' </summary>
    Public Sub hDC_SetTextAlign_TOPLEFT(hDC As IntPtr)

        SetTextAlign(hDC, TA_TOP Or TA_LEFT)

    End Sub

#End Region


End Module
