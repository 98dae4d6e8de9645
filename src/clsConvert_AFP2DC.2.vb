' Renders AFP presentation-text runs onto a Windows device context, with one routine per font
' technology. Outline fonts (PFB, TTF, CID) are measured and drawn through modDC's TrueType text
' calls, while raster fonts are painted glyph by glyph from bitmap data read out of the
' character-set file. Each run-level routine reads the pen from the shared AFP2DC_CurrTextState
' inline/baseline position plus its temporary baseline offset, converts it to page X/Y with
' AFP2DC_GetXYfromIB, draws, and advances along the inline direction with AFP2DC_CoordinateMove.
' It then writes the final position back into that state so the next run continues where this one
' ended; the raster routines do this through AFP2DC_GetIBfromXY. Positions are kept in PageDPI
' units and divided down to imageDPI pixels only when drawing, and suppression, underline, colour
' and rotation all come from the same shared text state.
Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable


#Region " == AFP2DC constants/declarations == "

#End Region


#Region " == AFP2DC local declarations == "

#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_PFB (PFB fonts) == "
    '*====================================================

    Private Sub AFP2DC_DoBPT_DrawText_PFB(ByVal imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer,
                                          ByRef currAFPfont As AFPfont,
                                          ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                          ByVal repeatLength As Integer,
                                          ByVal ttfFontName As String,
                                          Optional ByVal forceToASCII As Boolean = False)
        '.
        Dim currXpos As Double
        Dim currYpos As Double
        '.
        Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)
        '.
        Dim prevX As Integer
        Dim prevY As Integer
        '.
        Dim offsetX As Double
        Dim offsetY As Double
        '.
        prevX = 0
        prevY = 0
        ' offsetX and offsetY are page units per image pixel, so dividing a page coordinate by
        ' them gives the pixel position on imageDC. With a 1440-unit page rendered at 300 dpi,
        ' offsetX is 4.8, and page X 2400 lands at pixel 500.
        offsetX = PageDPIx / imageDPIx
        offsetY = PageDPIy / imageDPIy
        '.
        Dim lfWidth As Integer
        Dim lfHeight As Integer
        '.
        Dim i As Integer
        Dim j As Integer
        '.
        Dim tempText As String
        '.
        Dim TTFtextBYTES() As Byte
        Dim TTFtextSTRING As String

        Dim ttfFontPointSize As Double
        Dim tScale As Single
        Dim ttfFontSize0 As Double
        '.
        Dim ttfBOLD0 As Boolean
        Dim ttfITAL0 As Boolean
        '.
        Dim dirLPOS As Double
        Dim dirBPOS As Double

        Dim ptrncharDIRX As Integer
        Dim ptrncharDIRY As Integer

        '.
        tempText = ""
        ' Each text byte indexes the font's Chars table, and that entry's cpIndex becomes one
        ' UTF-16 character. The string therefore has exactly ptxTRNtextLength characters, and
        ' character i lines up with byte i - 1 when the increment is looked up in the drawing
        ' loop.
        For i = 0 To (ptxTRNtextLength - 1) Step 1
            tempText = tempText & ChrW(currAFPfont.Chars(ptxTRNtextBytes(i)).cpIndex)
        Next i

        ' The copy leaves ptxTRNtextBytes untouched, so the EBCDIC conversion below changes only
        ' TTFtextBYTES while the loop still reads font increments through the original byte
        ' values.
        ReDim TTFtextBYTES(ptxTRNtextBytes.Length - 1)
        TTFtextSTRING = tempText
        Array.Copy(ptxTRNtextBytes, 0, TTFtextBYTES, 0, ptxTRNtextBytes.Length)

        ' -convert byte array to ascii
        If (forceToASCII) Then
            ' With forceToASCII the cpIndex mapping above is discarded and the string is rebuilt
            ' from the bytes themselves. When a code page file is attached, the bytes are
            ' converted only if the font's default or space character value is 64; without one,
            ' AFP_IsTextEbcdic_Bytes decides from the byte content.
            If (currAFPfont.CP_FileName <> "") Then
                If (currAFPfont.DefaultCharVal = 64 Or currAFPfont.SpaceCharVal = 64) Then
                    Call modAFP.AFP_ebcdic2ascii_Bytes(TTFtextBYTES, ptxTRNtextLength)
                End If
            Else
                If (modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) = True) Then
                    Call modAFP.AFP_ebcdic2ascii_Bytes(TTFtextBYTES, ptxTRNtextLength)
                End If
            End If
            ' Only the first ptxTRNtextLength bytes become the string, so any bytes past the text
            ' length in the buffer are ignored.
            TTFtextSTRING = ArrayB_GetString(TTFtextBYTES, 0, ptxTRNtextLength)
        End If

        '.
        ttfFontPointSize = currAFPfont.mcfOutlinePointSize
        '.
        tScale = imageDPIy / 72

        ' Point size becomes a pixel size at 72 points per inch on the image's vertical
        ' resolution: 12 points on a 300-dpi image gives 12 × 300 / 72 = 50 pixels.
        ttfFontSize0 = ttfFontPointSize * tScale

        ttfBOLD0 = False
        ttfITAL0 = False
        ' Style flags come only from case-insensitive substrings of the font name. A name such as
        ' "Sans Bold Italic" sets both flags, and a name containing "Italique" or "Oblique" also
        ' counts as italic.
        If (InStr(1, ttfFontName, "Bold", CompareMethod.Text) <> 0) Then ttfBOLD0 = True
        If (InStr(1, ttfFontName, "Italic", CompareMethod.Text) <> 0) Then ttfITAL0 = True
        If (InStr(1, ttfFontName, "Italique", CompareMethod.Text) <> 0) Then ttfITAL0 = True
        If (InStr(1, ttfFontName, "Oblique", CompareMethod.Text) <> 0) Then ttfITAL0 = True

        '.
        Call modDC.TTF_GetTextDimensions(TTFtextSTRING, ttfFontName, ttfFontSize0, ttfBOLD0, ttfITAL0, False, False, lfWidth, lfHeight)

        ' The measured width is in image pixels; this converts it to page units with integer
        ' division. For example, 600 pixels at 300 dpi on a 1440 page gives 600 × 1440 \ 300 =
        ' 2880.
        lfWidth = lfWidth * PageDPIx \ imageDPIx

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                   0, -lfHeight * offsetY, dirLPOS, dirBPOS)

        ' Each character is drawn separately so the pen can advance by the font's own
        ' per-character increment rather than by the TrueType width of the whole run.
        ' dirLPOS/dirBPOS hold the text-box corner, found before the loop by stepping back
        ' lfHeight page units along the baseline, and carry the draw position. currXpos/currYpos
        ' carry the baseline pen.
        For i = 1 To TTFtextSTRING.Length Step 1

            ' The page pen is re-derived from the text state stored at the end of the previous
            ' iteration, so each character starts from the position the last one left.
            Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)

            ' -draw ttf font
            Dim tempChar As String
            ' Mid is 1-based, so character i pairs with byte i - 1 of ptxTRNtextBytes in the
            ' increment lookup below.
            tempChar = Mid(TTFtextSTRING, i, 1)

            ' Suppressed text is not drawn, but the pen still advances by the full increment, so
            ' text that follows keeps its place.
            If (AFP2DC_CurrTextState.SupressionEnabled = False) Then
                Call modDC.hDC_DrawText(imageDC, tempChar, dirLPOS / offsetX, dirBPOS / offsetY, ttfFontName, ttfFontSize0, ttfBOLD0, ttfITAL0,
                                        AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, -AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.ColorRGB)
            End If

            ' The increment is in 1000ths of the point size: 500 at 12 points on a 1440 page gives
            ' 12 / 72 * 0.5 * 1440 = 120 page units.
            lfWidth = ttfFontPointSize / 72 * currAFPfont.Chars(ptxTRNtextBytes(i - 1)).Increment / 1000 * PageDPIx

            '.
            Call AFP2DC_CoordinateMove(dirLPOS, dirBPOS, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                       lfWidth, 0, dirLPOS, dirBPOS)
            ' The draw corner and the pen move by the same increment along the inline direction,
            ' which keeps the corner at a fixed offset from the baseline pen for the whole run.
            Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, lfWidth, 0, currXpos, currYpos)
            '.
            AFP2DC_CurrTextState.ILposition = currXpos          'this code is required due to coordinate translations
            AFP2DC_CurrTextState.BLposition = currYpos
        Next i
        '.
        AFP2DC_CurrTextState.ILposition = currXpos          'this code is required due to coordinate translations
        ' With zero-length text the loop does not run, and the position from the initial
        ' conversion, including tempBLoffset, is what gets stored here.
        AFP2DC_CurrTextState.BLposition = currYpos
    End Sub
#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_TTF (TTF fonts) == "
    '*====================================================
    Private Sub AFP2DC_DoBPT_DrawText_TTF(ByVal imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer,
                                          ByRef currAFPfont As AFPfont,
                                          ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                          ByVal repeatLength As Integer,
                                          ByVal ttfFontName As String,
                                          Optional ByVal forceToASCII As Boolean = False)
        '.
        Dim currXpos As Double
        Dim currYpos As Double
        '.
        Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)
        '.
        Dim prevX As Integer
        Dim prevY As Integer
        '.
        Dim offsetX As Double
        Dim offsetY As Double
        '.
        prevX = 0
        prevY = 0
        ' These are the page-unit-per-pixel ratios used to turn the page-unit text-box corner into
        ' pixel coordinates for hDC_DrawText.
        offsetX = PageDPIx / imageDPIx
        offsetY = PageDPIy / imageDPIy
        '.
        Dim lfWidth As Integer
        Dim lfHeight As Integer
        '.
        Dim i As Integer
        Dim j As Integer
        '.
        Dim tempText As String
        '.
        Dim TTFtextBYTES() As Byte
        Dim TTFtextSTRING As String

        Dim ttfFontPointSize As Double
        Dim tScale As Single
        '.
        Dim ttfBOLD0 As Boolean
        Dim ttfITAL0 As Boolean
        '.
        Dim dCOL As Integer
        Dim dROW As Integer
        '.
        Dim dirLPOS As Double
        Dim dirBPOS As Double
        '.
        Dim ptrncharDIRX As Integer
        Dim ptrncharDIRY As Integer
        '.
        tempText = ""
        ' Same mapping as the PFB routine: each byte selects a Chars entry whose cpIndex becomes
        ' one character of the string that is measured and drawn.
        For i = 0 To (ptxTRNtextLength - 1) Step 1
            tempText = tempText & ChrW(currAFPfont.Chars(ptxTRNtextBytes(i)).cpIndex)
        Next i

        ReDim TTFtextBYTES(ptxTRNtextBytes.Length - 1)
        TTFtextSTRING = tempText
        Array.Copy(ptxTRNtextBytes, 0, TTFtextBYTES, 0, ptxTRNtextBytes.Length)

        ' -convert byte array to ascii
        If (forceToASCII) Then
            ' forceToASCII replaces the mapped string with the EBCDIC-to-ASCII converted bytes.
            ' The conversion runs on the copy, so the caller's ptxTRNtextBytes keep their original
            ' values.
            If (currAFPfont.CP_FileName <> "") Then
                If (currAFPfont.DefaultCharVal = 64 Or currAFPfont.SpaceCharVal = 64) Then
                    Call modAFP.AFP_ebcdic2ascii_Bytes(TTFtextBYTES, ptxTRNtextLength)
                End If
            Else
                If (modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) = True) Then
                    Call modAFP.AFP_ebcdic2ascii_Bytes(TTFtextBYTES, ptxTRNtextLength)
                End If
            End If
            TTFtextSTRING = ArrayB_GetString(TTFtextBYTES, 0, ptxTRNtextLength)
        End If

        '.
        ttfFontPointSize = currAFPfont.mcfOutlinePointSize
        '.
        tScale = imageDPIy / 72

        ttfBOLD0 = False
        ttfITAL0 = False
        If (InStr(1, ttfFontName, "Bold", CompareMethod.Text) <> 0) Then ttfBOLD0 = True
        If (InStr(1, ttfFontName, "Italic", CompareMethod.Text) <> 0) Then ttfITAL0 = True
        If (InStr(1, ttfFontName, "Italique", CompareMethod.Text) <> 0) Then ttfITAL0 = True
        If (InStr(1, ttfFontName, "Oblique", CompareMethod.Text) <> 0) Then ttfITAL0 = True

        '.
        Call modDC.TTF_GetTextDimensions(TTFtextSTRING, ttfFontName, ttfFontPointSize * tScale, ttfBOLD0, ttfITAL0, False, False, lfWidth, lfHeight)

        ' The whole run is measured once at the pixel font size (point size × imageDPIy / 72), and
        ' the width is converted to page units. This single width is the pen advance for the run,
        ' so spacing follows TrueType metrics rather than the AFP character increments.
        lfWidth = lfWidth * PageDPIx \ imageDPIx

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                   0, -lfHeight * offsetY, dirLPOS, dirBPOS)

        ' The run is drawn as one string at the text-box corner, found by stepping back the
        ' measured line height along the baseline. Suppression skips only the drawing, not the
        ' advance that follows.
        If (AFP2DC_CurrTextState.SupressionEnabled = False) Then
            Call modDC.hDC_DrawText(imageDC, TTFtextSTRING, dirLPOS / offsetX, dirBPOS / offsetY, ttfFontName, ttfFontPointSize * tScale, ttfBOLD0, ttfITAL0,
                                    AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, -AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.ColorRGB)
        End If

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, lfWidth, 0, currXpos, currYpos)
        '.
        AFP2DC_CurrTextState.ILposition = currXpos
        ' The new pen, one measured width further along the inline direction, is stored as the
        ' text state's position for the next run.
        AFP2DC_CurrTextState.BLposition = currYpos

    End Sub
#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_CID (CID fonts) == "
    '*====================================================
    Private Sub AFP2DC_DoBPT_DrawText_CID(ByVal imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer,
                                          ByRef currAFPfont As AFPfont,
                                          ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer,
                                          ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                          ByVal repeatLength As Integer)
        '.
        Dim currXpos As Double
        Dim currYpos As Double
        '.
        Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)
        '.
        Dim prevX As Integer
        Dim prevY As Integer
        '.
        Dim offsetX As Double
        Dim offsetY As Double
        '.
        prevX = 0
        prevY = 0
        offsetX = PageDPIx / imageDPIx
        ' These are the page-unit-per-pixel ratios that map the page-unit draw corner onto imageDC
        ' pixels.
        offsetY = PageDPIy / imageDPIy
        '.
        Dim lfWidth As Integer
        Dim lfHeight As Integer
        '.
        Dim i As Integer
        Dim j As Integer
        '.
        Dim ttfFontPointSize As Integer
        Dim tScale As Single
        '.
        Dim dCOL As Integer
        Dim dROW As Integer
        '.
        Dim dirLPOS As Double
        Dim dirBPOS As Double
        '.
        Dim ptrncharDIRX As Integer
        Dim ptrncharDIRY As Integer
        '.
        'convert byte array to ascii
        If (currAFPfont.CP_FileName <> "") Then
            ' The conversion runs directly on ptxTRNtextBytes, which is passed ByRef, so the
            ' caller's buffer holds the converted bytes after this call. There is no forceToASCII
            ' switch here: the code page file and default/space values, or the EBCDIC test, decide
            ' on their own.
            If (currAFPfont.DefaultCharVal = 64 Or currAFPfont.SpaceCharVal = 64) Then
                Call modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        Else
            If (modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) = True) Then
                Call modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        End If

        Dim tempText As String
        Dim ttfFontName As String
        Dim ttfFontPointSize0 As Double
        Dim ttfBOLD0 As Boolean
        Dim ttfITAL0 As Boolean

        ' The font's TypeFaceName is used as the Windows font name, and no bold or italic flags
        ' are derived, so styling depends only on which face that name selects.
        ttfFontName = currAFPfont.TypeFaceName
        ttfFontPointSize0 = currAFPfont.mcfOutlinePointSize
        tScale = imageDPIy / 72

        ' The bytes become the string directly, with no Chars/cpIndex mapping; only the first
        ' ptxTRNtextLength bytes are used.
        tempText = ArrayB_GetString(ptxTRNtextBytes, 0, ptxTRNtextLength)
        Call modDC.TTF_GetTextDimensions(tempText, ttfFontName, ttfFontPointSize0 * tScale, False, False, False, False, lfWidth, lfHeight)
        ' Integer division truncates here. For example, 101 pixels at 300 dpi on a 1440 page gives
        ' 101 × 1440 \ 300 = 484 rather than 484.8.
        lfWidth = lfWidth * PageDPIx \ imageDPIx

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                   0, -lfHeight * offsetY, dirLPOS, dirBPOS)

        ' Drawing happens at the corner one line height back along the baseline, and the advance
        ' below runs whether or not suppression is on.
        If (AFP2DC_CurrTextState.SupressionEnabled = False) Then
            Call modDC.hDC_DrawText(imageDC, tempText, dirLPOS / offsetX, dirBPOS / offsetY, ttfFontName, ttfFontPointSize0 * tScale,
                                    False, False, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, -AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.ColorRGB)
        End If

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, lfWidth, 0, currXpos, currYpos)
        ' The page X/Y pen, moved by the measured run width, is written straight into
        ' ILposition/BLposition for the next run.
        AFP2DC_CurrTextState.ILposition = currXpos
        AFP2DC_CurrTextState.BLposition = currYpos

    End Sub
#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_Raster_v3 (v3) == "
    '*====================================================
    Private Sub AFP2DC_DoBPT_DrawText_Raster_v3(ByVal imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer,
                                                ByRef currAFPfont As AFPfont,
                                                ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer,
                                                ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                                ByVal repeatLength As Integer)
        '.
        Dim currXpos As Double
        Dim currYpos As Double
        '.
        Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)
        '.
        Dim prevX As Integer
        Dim prevY As Integer
        '.
        Dim offsetX As Double
        Dim offsetY As Double
        '.
        Dim lfWidth As Integer
        Dim lfHeight As Integer
        '.
        prevX = 0
        prevY = 0
        '.
        Dim currAFPfont_fileNumber As Int64
        ' Raster data is read from the font's character-set file. When that file is the AFP file
        ' already open (names compared case-insensitively), its file number is shared. Otherwise a
        ' separate read-only handle is opened here and closed after drawing by the matching test
        ' at the end.
        If (StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0) Then
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(currAFPfont.CS_FileName, currAFPfont_fileNumber, 100000)
        Else
            currAFPfont_fileNumber = AFP2DC_CurrFileState.afpFileNumber
        End If
        '.
        Dim strLen As Integer
        Dim numBytes As Integer
        '.
        Dim currRepeatLength As Integer
        Dim currAFPcharIndex As Integer
        '.
        Dim i As Integer
        Dim j As Integer

        currRepeatLength = 0
        ' numBytes is both the stride through the text and the width of each character code; at 1
        ' each byte is one code.
        numBytes = 1
        currAFPcharIndex = 0
        If (currAFPfont.dbcsSection <> 0) Then
        End If

        '.
        Dim currAFPcharVal As Integer
        Dim colorTRANS As Integer
        '.
        colorTRANS = RGB(255, 255, 255)
        ' The scratch background must differ from the ink so it can act as the transparent key.
        ' White is used unless the text itself is white, in which case mid-grey takes its place.
        If (AFP2DC_CurrTextState.ColorRGB = RGB(255, 255, 255)) Then
            colorTRANS = RGB(127, 127, 127)
        End If
        '.
        Dim charBoxSize As Integer
        '.
        charBoxSize = currAFPfont.MaxW
        ' One square scratch bitmap, as large as the font's greatest width or height, is created
        ' before the loop and handed to every character draw. This lets it hold any glyph in any
        ' rotation; for example, MaxW 40 and MaxH 55 give a 55 × 55 bitmap.
        If (currAFPfont.MaxH > charBoxSize) Then
            charBoxSize = currAFPfont.MaxH
        End If
        '.
        Dim colorPALLETE(1) As Integer
        ' Palette index 0, the clear raster bits, maps to the transparent colour, and index 1, the
        ' set bits, maps to the text colour.
        colorPALLETE(0) = colorTRANS                        'CLR_TRANSPARENT
        colorPALLETE(1) = AFP2DC_CurrTextState.ColorRGB     'color
        '.
        If (AFP2DC_CurrTextState.ColorRGB <> 0) Then
            AFP2DC_CurrTextState.ColorRGB = AFP2DC_CurrTextState.ColorRGB
        End If
        '.
        Dim saveILposition As Double
        Dim saveBLposition As Double
        ' The starting inline/baseline position is kept so the distance travelled by the run can
        ' be measured after drawing.
        saveILposition = AFP2DC_CurrTextState.ILposition
        saveBLposition = AFP2DC_CurrTextState.BLposition
        '.
        Dim hBMP_CHAR As IntPtr
        hBMP_CHAR = modDC.hDC_Create(charBoxSize, charBoxSize, 24, colorTRANS, True)

' This is the jump target for repeating text. When repeatLength exceeds the characters available,
' control returns here and the loop starts again from currAFPcharIndex.
SKIP_CHARACTERS:
        '.
        For i = currAFPcharIndex To (ptxTRNtextLength - 1) Step numBytes
            ' The loop stops at the end of the actual byte buffer even if ptxTRNtextLength claims
            ' more bytes.
            If (i > (ptxTRNtextBytes.Length - 1)) Then Exit For
            '.
            currAFPcharVal = ptxTRNtextBytes(i)
            If (numBytes > 1) Then
                ' A two-byte code is formed high byte first: bytes 0x12 and 0x34 give 0x12 × 256 +
                ' 0x34 = 0x1234.
                currAFPcharVal = (ptxTRNtextBytes(i) * 256) + ptxTRNtextBytes(i + 1)
            End If

            '.
            Call AFP2DC_DoBPT_DrawText_Raster_DrawChar_v3(imageDC, currAFPfont, currAFPfont_fileNumber, currAFPcharVal, currXpos, currYpos,
                                                          pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, hBMP_CHAR, colorTRANS)
            ' This counts drawn characters across all passes, so text "AB" with repeatLength 5
            ' draws A, B, A, B, A. Because the test follows the draw, non-empty text always draws
            ' at least one character, even when repeatLength is 0.
            currRepeatLength = currRepeatLength + 1
            If (currRepeatLength >= repeatLength) Then
                Exit For
            End If
        Next i
        '.
        If (currRepeatLength < repeatLength) Then
            GoTo SKIP_CHARACTERS
        End If
        '.
        Call modDC.hDC_Destroy(hBMP_CHAR)
        '.
        If (StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0) Then
            ' Only the handle opened at the start is closed; a shared AFP file number stays open
            ' for the caller.
            Call modFileAPI.FileNum_Close(currAFPfont_fileNumber)
        End If

        '.
        Call AFP2DC_GetIBfromXY(currXpos, currYpos, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight,
                                AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)

        Dim increX As Double
        Dim increY As Double
        ' These are the absolute inline and baseline distances the run covered, measured against
        ' the positions saved before drawing, after the final page X/Y has been turned back into
        ' inline/baseline values.
        increX = Math.Abs(AFP2DC_CurrTextState.ILposition - saveILposition)
        increY = Math.Abs(AFP2DC_CurrTextState.BLposition - saveBLposition)
        increY = increY
    End Sub
#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_Raster (v2) == "
    '*====================================================
    Private Sub AFP2DC_DoBPT_DrawText_Raster(ByVal imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer,
                                             ByRef currAFPfont As AFPfont,
                                             ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer,
                                             ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                             ByVal repeatLength As Integer)

        '.
        Dim currXpos As Double
        Dim currYpos As Double
        '.
        Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset,
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, currXpos, currYpos)
        '.
        Dim prevX As Integer
        Dim prevY As Integer
        '.
        Dim offsetX As Double
        Dim offsetY As Double
        '.
        Dim lfWidth As Integer
        Dim lfHeight As Integer
        '.
        prevX = 0
        prevY = 0
        '.
        Dim currAFPfont_fileNumber As Int64
        ' The same file-sharing rule as the v3 routine applies: a separate handle is opened only
        ' when the character set lives in a file other than the current AFP file.
        If (StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0) Then
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(currAFPfont.CS_FileName, currAFPfont_fileNumber, 100000)
        Else
            currAFPfont_fileNumber = AFP2DC_CurrFileState.afpFileNumber
        End If
        '.
        Dim strLen As Integer
        Dim numBytes As Integer
        '.
        Dim currRepeatLength As Integer
        Dim currAFPcharIndex As Integer
        '.
        Dim i As Integer
        Dim j As Integer

        ' The loop indexes ptxTRNtextBytes directly, so ptxTRNtextLength must not exceed the array
        ' length.
        currRepeatLength = 0
        numBytes = 1
        currAFPcharIndex = 0
        If (currAFPfont.dbcsSection <> 0) Then
        End If
        '.
        Dim currAFPcharVal As Integer
        '.
SKIP_CHARACTERS:
        '.
        For i = currAFPcharIndex To (ptxTRNtextLength - 1) Step numBytes
            currAFPcharVal = ptxTRNtextBytes(i)
            If (numBytes > 1) Then
                currAFPcharVal = (ptxTRNtextBytes(i) * 256) + ptxTRNtextBytes(i + 1)
            End If
            '.
            Call AFP2DC_DoBPT_DrawText_Raster_DrawChar_v2(imageDC, currAFPfont, currAFPfont_fileNumber, currAFPcharVal, currXpos, currYpos,
                                                          pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
            ' Repeat counting matches v3: the text cycles from its start until repeatLength
            ' characters have been drawn, with at least one for non-empty text. Afterwards the
            ' final page X/Y is turned back into inline/baseline values in the text state.
            currRepeatLength = currRepeatLength + 1
            If (currRepeatLength >= repeatLength) Then Exit For
        Next
        '.
        If (currRepeatLength < repeatLength) Then GoTo SKIP_CHARACTERS
        '.
        If (StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0) Then
            Call modFileAPI.FileNum_Close(currAFPfont_fileNumber)
        End If
        '.
        Call AFP2DC_GetIBfromXY(currXpos, currYpos, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight,
                                AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)
    End Sub
#End Region


    '*====================================================
#Region " == ROUTINE: AFP2DC_DoBPT_DrawText_Raster_DrawChar (v1) == "
    '*====================================================
    Private Sub AFP2DC_DoBPT_DrawText_Raster_DrawChar(ByVal imageDC As IntPtr, ByRef currAFPfont As AFPfont, ByVal currAFPfontFileNumber As Integer,
                                                      ByRef currAFPcharVal As Integer, ByRef currXpos As Double, ByRef currYpos As Double,
                                                      ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer,
                                                      ByVal imageDPIx As Integer, ByVal imageDPIy As Integer)
        '.
        Dim colorTRANS As Integer
        '.
        colorTRANS = RGB(255, 255, 255)
        ' The transparent key follows the same rule as the run-level routine: white background,
        ' switched to mid-grey when the ink is white, so ink pixels are never taken for
        ' background.
        If (AFP2DC_CurrTextState.ColorRGB = RGB(255, 255, 255)) Then
            colorTRANS = RGB(127, 127, 127)
        End If
        Dim colorPALLETE(1) As Integer
        colorPALLETE(0) = colorTRANS                        'CLR_TRANSPARENT
        colorPALLETE(1) = AFP2DC_CurrTextState.ColorRGB     'color

        Dim pc_xScale As Double                             'drawn coordinate to bitmap X conversion factor
        Dim pc_yScale As Double                             'drawn coordinate to bitmap Y conversion factor
        pc_xScale = 1.0#
        pc_yScale = 1.0#
        ' These are font pixels per image pixel, and font-pixel metrics are divided by them to get
        ' image pixels. A 240-dpi font on a 300-dpi image gives 0.8, so a 40-pixel box covers 40 /
        ' 0.8 = 50 image pixels. When either font resolution is 0, the metrics are taken unscaled.
        If (currAFPfont.dpiX <> 0 And currAFPfont.dpiY <> 0) Then
            pc_xScale = currAFPfont.dpiX / imageDPIx
            pc_yScale = currAFPfont.dpiY / imageDPIy
        Else
        End If

        '.
        Dim btmImaX As Integer
        Dim btmImaY As Integer
        ' The pen is converted from page units to image pixels and rounded on assignment to
        ' Integer: X 2400 on a 1440 page at 300 dpi becomes 500.
        btmImaX = currXpos * imageDPIx / PageDPIx
        btmImaY = currYpos * imageDPIy / PageDPIy

        Dim pgXS As Integer
        Dim pgYS As Integer
        ' This is the page size in image pixels, using integer division, and it serves as the
        ' bounds for moves made in image coordinates.
        pgXS = pgWidth * imageDPIx \ PageDPIx
        pgYS = pgHeight * imageDPIy \ PageDPIy


        Dim j As Integer
        Dim k As Integer
        '
        Dim chLayer As Integer
        Dim numLayers As Integer
        Dim currRasterData() As Byte
        '
        Dim numCols As Integer
        Dim numRows As Integer

        Dim saveChImaX As Integer
        Dim saveChImaY As Integer
        saveChImaX = imageDPIx
        saveChImaY = imageDPIy

        ' Codes past the end of Chars, and entries with no name or an Offset of -1, fall back to
        ' the font's DefaultCharVal. Because the parameter is ByRef, the caller's value changes as
        ' well.
        If (currAFPcharVal > UBound(currAFPfont.Chars)) Then
            currAFPcharVal = currAFPfont.DefaultCharVal
        End If
        If (Len(currAFPfont.Chars(currAFPcharVal).CharName) = 0 Or currAFPfont.Chars(currAFPcharVal).Offset = -1&) Then
            currAFPcharVal = currAFPfont.DefaultCharVal
        End If

        Dim ptrncharBASE As Double
        Dim ptrncharBOXH As Double
        Dim ptrncharBOXHoffset As Double
        Dim ptrncharIMGW As Double
        Dim ptrncharBOXW As Double
        Dim ptrncharINCR As Double
        Dim ptrncharBOXWoffset As Double
        Dim ptrncharBOXWP As Double
        Dim ptrncharBOXHP As Double
        Dim ptrncharIMGH As Double
        Dim ptrncharIMGA As Double
        Dim finalCharVal As Integer
        Dim ptrncharINCR2 As Double
        '
        Call AFP2DC_GetCharPositioningInfo(currAFPfont, currAFPcharVal, AFP2DC_CurrTextState.VarSpaceInc, saveChImaX, saveChImaY,
                                           ptrncharINCR, ptrncharBOXWoffset, ptrncharBOXW, ptrncharBOXWP, ptrncharBOXHoffset,
                                           ptrncharIMGH, ptrncharBOXH, ptrncharIMGW, ptrncharBOXHP, finalCharVal,
                                           ptrncharBASE, ptrncharIMGA, ptrncharINCR2)

        '.
        Dim vsi As Double
        '.
        vsi = ptrncharINCR
        ' The positioning call may settle on yet another code, finalCharVal, which replaces
        ' currAFPcharVal and selects the raster drawn below. vsi starts as the unscaled increment.
        currAFPcharVal = finalCharVal
        '.
        Dim CHimageDirW As Integer
        ' This rounds the box width up to a whole pixel. Assigning to Integer rounds to nearest,
        ' and one is added if that fell short, so 10.3 and 10.5 both become 11 while 10.7 stays
        ' 11.
        CHimageDirW = ptrncharBOXW
        If (ptrncharBOXW > CHimageDirW) Then
            CHimageDirW = CHimageDirW + 1
        End If
        ptrncharBOXW = CHimageDirW

        '.
        If (AFP2DC_CurrTextState.SupressionEnabled = False) Then
            ' Everything that paints, including fetching the raster data, lives inside the
            ' suppression test; the pen advance at the end runs either way.
            Dim ch As clsConvert_AFP2DC.AFPchar
            ch = currAFPfont.Chars(currAFPcharVal)
            Dim tRasterData As String
            ' Raster bits for the chosen character are read through currAFPfontFileNumber, so that
            ' handle must stay open for the whole call.
            tRasterData = AFP2DC_DoBPT_DrawText_Raster_GetCharData(ch, currAFPfontFileNumber)
            Dim ILWidth As Integer
            Dim ILHeight As Integer
            Dim hBMP_CHAR As IntPtr
            '.
            If (currAFPcharVal <> 0) Then currAFPcharVal = currAFPcharVal

            ' For the space character with a variable space increment set (neither 0xFFFF nor 0),
            ' the increment is pre-scaled so the final advance cancels the scaling. For example,
            ' increment 240, page 1440, image 300 and pc_xScale 1 give vsi 50, and the advance 50
            ' × 1440 / 300 / 1 returns exactly 240 page units. Other characters advance by
            ' ptrncharINCR × PageDPIx / imageDPIx / pc_xScale; for example, 50 × 4.8 / 0.8 = 300.
            If (finalCharVal = currAFPfont.SpaceCharVal) Then
                If (AFP2DC_CurrTextState.VarSpaceInc <> &HFFFF) And (AFP2DC_CurrTextState.VarSpaceInc <> 0) Then  'varSPC
                    vsi = ptrncharINCR * imageDPIx / PageDPIx * pc_xScale
                    ptrncharINCR = CInt(ptrncharINCR * (imageDPIx / PageDPIx * pc_xScale))    'varSPC
                End If
            End If

            '.
            If (currAFPfont.dpiX = 0) Then
                ptrncharINCR2 = ptrncharINCR2
            End If

            ' Each rotation uses a scratch bitmap exactly the size of the glyph raster, with width
            ' and height swapped for 90 and 270 degrees. It moves the copy origin from the pen to
            ' a corner of the rotated glyph box, renders the raster into the bitmap, and then ANDs
            ' the bitmap onto the page.
            Select Case AFP2DC_CurrTextState.ILRotation
                Case 0
                    'NOTE: for better results and precision a custom sizeCHAR DC is used to handle difference in resolutions and decimal values
                    hBMP_CHAR = modDC.hDC_Create(ch.NumCols, ch.NumRows, 24, colorTRANS, True)
                    '--------------------------------------------------------------------------
                    'no resolution or decimal issues - use character resolution for the DC
                    ILWidth = ch.NumCols
                    ILHeight = ch.NumRows
                    '------------------------------------------------------------------------------------------------
                    If (currAFPfont.dpiX = 0) Then
                        ' Fonts without a resolution size the copy from positioning metrics,
                        ' namely box width and image height plus box height, instead of the
                        ' raster's own columns and rows.
                        Dim bitMapWidthX100 As Integer
                        Dim bitMapHeightX100 As Integer
                        bitMapWidthX100 = ptrncharBOXW / pc_xScale
                        bitMapHeightX100 = (ptrncharINCR2 / pc_yScale)
                        ' The later assignment is the one passed to the copy, giving a height of
                        ' (ptrncharIMGH + ptrncharBOXH) / pc_yScale.
                        bitMapHeightX100 = (ptrncharIMGH + ptrncharBOXH) / pc_yScale

                        ' The origin moves back along the baseline by the box-height offset and
                        ' forward along the inline direction by the box-width offset, both in
                        ' image pixels, to reach the glyph box corner.
                        Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, -ptrncharBOXHoffset / pc_yScale, btmImaX, btmImaY)
                        Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ptrncharBOXWoffset / pc_xScale, 0, btmImaX, btmImaY)

                        ' Raster bits are expanded through the two-entry palette, so clear bits
                        ' take the transparent colour and set bits take the text colour.
                        Call modDC.hDC_DrawImageDataS_Raster(hBMP_CHAR, tRasterData, ch.NumCols, ch.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, colorPALLETE, 8, ColorTranslator.ToOle(Color.White), False, True)
                        ' SRCAND combines source and page with a bitwise AND, so existing page
                        ' content survives under a white background and is overwritten only where
                        ' ink pixels are darker. colorTRANS is passed as the key colour for the
                        ' copy.
                        Call modDC.hDC_CopySection_InTiles(hBMP_CHAR, imageDC, 0, 0, -1, -1, btmImaX, btmImaY, bitMapWidthX100, bitMapHeightX100, False, True, SRCAND, colorTRANS)
                    Else
                        Dim bitMapWidthX100 As Integer
                        Dim bitMapHeightX100 As Integer
                        bitMapWidthX100 = ILWidth
                        bitMapHeightX100 = ILHeight

                        Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, -ptrncharBOXHoffset / pc_yScale, btmImaX, btmImaY)
                        Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ptrncharBOXWoffset / pc_xScale, 0, btmImaX, btmImaY)

                        ' With a known font resolution the region copied onto the page is
                        ' ptrncharBOXW wide and ptrncharINCR2 high, each divided by its scale to
                        ' give image pixels.
                        Call modDC.hDC_DrawImageDataS_Raster(hBMP_CHAR, tRasterData, ch.NumCols, ch.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, colorPALLETE, 8, ColorTranslator.ToOle(Color.White), False, True)
                        'copy BOX section onto (color transparent) page
                        '------------------------------------------------
                        Call modDC.hDC_CopySection_InTiles(hBMP_CHAR, imageDC, 0, 0, -1, -1, btmImaX, btmImaY, ptrncharBOXW / pc_xScale, ptrncharINCR2 / pc_yScale, False, True, SRCAND, colorTRANS)
                    End If
                    '.
                Case 90
                    'NOTE: for better results and precision a custom sizeCHAR DC is used to handle difference in resolutions and decimal values
                    '-------------------------------------------------------------------------------------------------------------------------------
                    'no resolution or decimal issues - use character resolution for the DC
                    hBMP_CHAR = modDC.hDC_Create(ch.NumRows, ch.NumCols, 24, colorTRANS, True)
                    ' The 90-degree scratch bitmap is rows by columns, so the turned raster fits
                    ' it exactly.
                    ILWidth = ch.NumRows
                    ILHeight = ch.NumCols

                    ' At 90 degrees the baseline step is the difference between image height and
                    ' ptrncharINCR2 rather than the box-height offset. The copied area is
                    ' ptrncharINCR2 wide and the box width high, matching the turned glyph.
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, -(ptrncharIMGH - ptrncharINCR2) / pc_yScale, btmImaX, btmImaY)
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ptrncharBOXWoffset / pc_xScale, 0, btmImaX, btmImaY)
                    Dim lrcrX As Integer
                    Dim lrcrY As Integer
                    lrcrX = btmImaX + CInt(ptrncharINCR2 / pc_xScale) - 1
                    lrcrY = btmImaY + CInt(ptrncharBOXW / pc_yScale) - 1
                    Dim bitMapWidthX100 As Integer
                    Dim bitMapHeightX100 As Integer
                    bitMapWidthX100 = ILHeight
                    bitMapHeightX100 = ILWidth

                    Call modDC.hDC_DrawImageDataS_Raster(hBMP_CHAR, tRasterData, ch.NumCols, ch.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, colorPALLETE, 8, ColorTranslator.ToOle(Color.White), False, True)
                    '.
                    Call modDC.hDC_CopySection_InTiles(hBMP_CHAR, imageDC, 0, 0, -1, -1, btmImaX, btmImaY, ptrncharINCR2 / pc_xScale, ptrncharBOXW / pc_yScale, False, True, SRCAND, colorTRANS)
                    '-------------------------------------------------------------------------------------------------------------------------------
                    '.
                Case 180
                    'NOTE: for better results and precision a custom sizeCHAR DC is used to handle difference in resolutions and decimal values
                    '-------------------------------------------------------------------------------------------------------------------------------
                    'no resolution or decimal issues - use character resolution for the DC
                    hBMP_CHAR = modDC.hDC_Create(ch.NumCols, ch.NumRows, 24, colorTRANS, True)
                    ILWidth = ch.NumCols
                    ILHeight = ch.NumRows
                    '------------------------------------------------------------------------------------------------
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, ptrncharBOXH / pc_yScale, btmImaX, btmImaY)
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, (ptrncharBOXWoffset + ptrncharBOXW) / pc_xScale, 0, btmImaX, btmImaY)
                    Dim lrcrX As Integer
                    Dim lrcrY As Integer
                    lrcrX = btmImaX + CInt(ptrncharBOXW / pc_xScale) - 1
                    lrcrY = btmImaY + CInt(ptrncharINCR2 / pc_yScale) - 1
                    Dim bitMapWidthX100 As Integer
                    Dim bitMapHeightX100 As Integer
                    bitMapWidthX100 = ILHeight
                    bitMapHeightX100 = ILWidth

                    Call modDC.hDC_DrawImageDataS_Raster(hBMP_CHAR, tRasterData, ch.NumCols, ch.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, colorPALLETE, 8, ColorTranslator.ToOle(Color.White), False, True)
                    '.
                    Call modDC.hDC_CopySection_InTiles(hBMP_CHAR, imageDC, 0, 0, -1, -1, btmImaX, btmImaY, ptrncharBOXW / pc_xScale, ptrncharINCR2 / pc_yScale, False, True, SRCAND, colorTRANS)
                    '-------------------------------------------------------------------------------------------------------------------------------
                    '.
                Case 270
                    'NOTE: for better results and precision a custom sizeCHAR DC is used to handle difference in resolutions and decimal values
                    '-------------------------------------------------------------------------------------------------------------------------------
                    'no resolution or decimal issues - use character resolution for the DC
                    hBMP_CHAR = modDC.hDC_Create(ch.NumRows, ch.NumCols, 24, colorTRANS, True)
                    ILWidth = ch.NumRows
                    ILHeight = ch.NumCols
                    '------------------------------------------------------------------------------------------------
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, -ptrncharBOXHoffset / pc_yScale, btmImaX, btmImaY)
                    Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, (ptrncharBOXWoffset + ptrncharBOXW) / pc_xScale, 0, btmImaX, btmImaY)
                    Dim lrcrX As Integer
                    Dim lrcrY As Integer
                    lrcrX = btmImaX + CInt(ptrncharINCR2 / pc_xScale) - 1
                    lrcrY = btmImaY + CInt(ptrncharBOXW / pc_yScale) - 1
                    Dim bitMapWidthX100 As Integer
                    Dim bitMapHeightX100 As Integer
                    bitMapWidthX100 = ILHeight
                    bitMapHeightX100 = ILWidth

                    Call modDC.hDC_DrawImageDataS_Raster(hBMP_CHAR, tRasterData, ch.NumCols, ch.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, colorPALLETE, 8, ColorTranslator.ToOle(Color.White), False, True)
                    '.
                    Call modDC.hDC_CopySection_InTiles(hBMP_CHAR, imageDC, 0, 0, -1, -1, btmImaX, btmImaY, ptrncharINCR2 / pc_xScale, ptrncharBOXW / pc_yScale, False, True, SRCAND, colorTRANS)
                    '-------------------------------------------------------------------------------------------------------------------------------
            End Select

            ' The scratch bitmap exists only for this character and is released before the
            ' underline is drawn.
            Call modDC.hDC_Destroy(hBMP_CHAR)

            'need to draw underline here because then you take into account character increment adjustment value (as complete last "character")
            If (AFP2DC_CurrTextState.UL_Enabled = True) Then
                Dim dirWidth As Integer
                Dim dirLPOS As Integer
                Dim dirBPOS As Integer
                Dim dirHeight As Integer

                ' The underline is measured from the pen itself, not from the glyph corner. The
                ' pen is reconverted to image pixels and then moved ptrncharBASE along the
                ' baseline.
                btmImaX = currXpos * imageDPIx / PageDPIx
                btmImaY = currYpos * imageDPIy / PageDPIy

                Call AFP2DC_CoordinateMove(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, ptrncharBASE / pc_yScale, btmImaX, btmImaY)

                '-----
                Call modAFP.AFP_GetDIRrect(btmImaX, btmImaY, pgXS, pgYS, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ptrncharINCR / pc_xScale, ptrncharIMGA / pc_yScale,
                                           dirLPOS, dirBPOS, dirWidth, dirHeight)

                ' AFP_GetDIRrect turns the inline length and the thickness (ptrncharIMGA) into a
                ' rectangle for the current rotations, which is filled in the text colour. The
                ' inline length is the full increment, so adjacent underlines join.
                Call modDC.hDC_DrawRect(imageDC, dirLPOS, dirBPOS, dirWidth, dirHeight, AFP2DC_CurrTextState.ColorRGB, True)

            End If

        End If

        '.
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                    vsi * (PageDPIx / imageDPIx) / pc_xScale, 0, currXpos, currYpos)

        '.
        If (AFP2DC_CurrTextState.CharIncAdjust <> &HFFFF) And (AFP2DC_CurrTextState.CharIncAdjust <> 0) Then
            ' After the normal advance, a character increment adjustment other than 0xFFFF or 0 is
            ' added in page units along the inline direction. An adjustment of 20 after a 300-unit
            ' advance leaves the pen 320 units further on.
            Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                                    AFP2DC_CurrTextState.CharIncAdjust, 0, currXpos, currYpos)
        End If
        '.
    End Sub
#End Region

End Class
