Option Strict Off
Option Explicit On

Imports AFPexplorer.modImages
Imports AFPexplorer.modFileAPI

Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    '--PTOCA processing parameters
    '--AFP objects

    '2D drawing functions:
    Private Sub AFP2DC_DoBPT_DrawText_Raster_DrawChar_v2(ByVal imageDC As System.IntPtr, ByRef currAFPfont As AFPfont, ByVal currAFPfontFileNumber As Int64, ByRef currAFPcharVal As Integer,
                                               ByRef currXpos As Double, ByRef currYpos As Double, ByVal pgWidth As Integer, ByVal pgHeight As Integer,
                                               ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer)
        '--v2.0 Uses DC and font info to implement correct alpha channel
        '--v1.0 implemented character data rotation, but couldn't place chars
        'Inputs:
        '   -currAFPfont as structure: The AFP font for the current string (read from .fnt file)
        '   -currAFPcharVal as integer: AFP character value to draw
        '   -imageDPIx, imageDPIy: DPI of the image device
        '   -PageDPIx, PageDPIy: DPI of the AFP page
        '   -currXpos, currYpos as integer: The current X and Y position of the page (in pixels, based on image device DPI)
        'Outputs:
        '   -imageDC as DrawingContext to draw result within
        '   -currXpos, currYpos as integer: The new X and Y position of the page (in pixels, based on image device DPI)

        Dim transColor As Integer   '(AABBGGRR)
        Dim transColors(0 To 1) As Integer
        Dim imgfontScaleX As Double = 1, imgfontScaleY As Double = 1
        Dim posX As Integer, posY As Integer, posX_orig As Single, posY_orig As Single
        Dim pgWidth_img As Integer, pgHeight_img As Integer
        Dim DCscaleX As Integer, DCscaleY As Integer

        '------------------------------------------------------------

        '--Determine character transparent color (transColor)
        '   -actually, just use white
        transColor = RGB(&HFF, &HFF, &HFF)

        If AFP2DC_CurrTextState.ColorRGB = RGB(&HFF, &HFF, &HFF) Then transColor = RGB(&H7F, &H7F, &H7F)
        transColors(0) = transColor
        transColors(1) = AFP2DC_CurrTextState.ColorRGB

        '------------------------------------------------------------

        '--Determine the image font DPI ratio (based on font resolution)
        '  -Each image font definition specifies an inherent font resolution,
        '   independent of presentation resolution.  
        '  -If current font doesn't specify res, it uses image or presentation res
        '  -When character fonts are specified as having default resolutions that are different
        '   than their presentation devices, the character sets are rasterized
        '   to the default resolution of the character, but are placed at the specified
        '   intersection of the text/graphic characters
        '  -In most cases, d, ds and dsRatio will all have the same value (i.e. 1), unless
        '   the character font was created at a higher resolution than the user-spcified DPI
        '   for that font.
        '-------------------------------------------------------------
        If currAFPfont.dpiX <> 0 And currAFPfont.dpiY <> 0 Then 'font has it's own dpi
            imgfontScaleX = currAFPfont.dpiX / imageDPIx
            imgfontScaleY = currAFPfont.dpiY / imageDPIy
        Else 'use the PPC's dpi
        End If


        '------------------------------------------------------------

        '--Set presentation coordinates for character placement
        posX = currXpos * imageDPIx / PageDPIx   'x-coord to begin writing (pixels)
        posY = currYpos * imageDPIy / PageDPIy   'y-coord to begin writing (pixels)
        posX_orig = currXpos * imageDPIx / PageDPIx   'x-coord to begin writing (pixels)
        posY_orig = currYpos * imageDPIy / PageDPIy   'y-coord to begin writing (pixels)


        '----------------------------------------------------------------------
        '--Determine presentation page & char size for the current character
        '----------------------------------------------------------------------
        pgWidth_img = pgWidth * imageDPIx \ PageDPIx        'Image device width
        pgHeight_img = pgHeight * imageDPIy \ PageDPIy      'Image device height

        DCscaleX = imageDPIx
        DCscaleY = imageDPIy

        '--Assume the charVal is valid (already checked in previous routine)

        '--If char is blank, then subsitute with default char (i.e. not supported char)
        If currAFPcharVal > UBound(currAFPfont.Chars) Then
            currAFPcharVal = currAFPfont.DefaultCharVal   'Print an open-box for unsupported chars
        End If
        If Len(currAFPfont.Chars(currAFPcharVal).CharName) = 0 Or
            currAFPfont.Chars(currAFPcharVal).Offset = -1 Then    'Bad AFP character value
            currAFPcharVal = currAFPfont.DefaultCharVal   'Print an open-box for unsupported chars
        End If

        '--Determine the char dimensions, page placement dimensions, and centering
        '  offsets if the image device and character orientations differ
        Dim dirX As Double, dirY As Double
        Dim currAFPchar As AFPchar
        Dim posX_charOrient As Double, posY_charOrient As Double, charWidth_img As Double, charHeight_img As Double
        Dim charIncH, charIncV, charImageHeight As Double
        Dim underscoreStart As Double, underscoreThickness As Double, charInc_imageDevice As Double
        Dim charCode As Integer
        Dim charInc_presentationDevice As Double

        Call AFP2DC_GetCharPositioningInfo(currAFPfont, currAFPcharVal, AFP2DC_CurrTextState.VarSpaceInc,
                                           DCscaleX, DCscaleY, posX_charOrient, posY_charOrient, charWidth_img, charHeight_img,
                                           charIncH, charIncV, dirX, dirY, charImageHeight, charCode,
                                           underscoreStart, underscoreThickness, charInc_presentationDevice)

        charInc_imageDevice = posX_charOrient
        currAFPcharVal = charCode

        '--------------------------------------------------------------


        '--Get character dimensions and pixel data, if the character won't
        '  be suppressed by the SUP value
        If AFP2DC_CurrTextState.SupressionEnabled = False Then  '-Have to determine if character string will print

            '----------------------------------------------------------------------
            '--Get the character presentation information & data
            '----------------------------------------------------------------------
            currAFPchar = currAFPfont.Chars(currAFPcharVal)

            '-Decompressed character data
            Dim tempString As String, bitmap() As Byte, bitmapLength As Integer

            '-put into a string
            ReDim bitmap(0 To 0) 'Bitmap placeholder
            If currAFPchar.Offset > 0 AndAlso currAFPchar.charDataLen < 1 Then   'Get unretieved char data at offset
                tempString = AFP2DC_DoBPT_DrawText_Raster_GetCharData(currAFPchar, currAFPfontFileNumber)
                '-put into a locally overridden array of type byte
                Call ArrayB_FromString(tempString, bitmap, bitmapLength)
                currAFPfont.Chars(currAFPcharVal).charData = bitmap
                currAFPfont.Chars(currAFPcharVal).charDataLen = bitmapLength
            Else 'use already retrieved data
                If Not IsNothing(currAFPchar.charData) Then bitmap = currAFPchar.charData
            End If

            '----------------------------------------------------------------------
            '--Implement variable space character increment
            '   -If char is a blank character, set current XYpos in the direction of
            '    baseline, based on SI value
            '----------------------------------------------------------------------
            If charCode = currAFPfont.SpaceCharVal Then  '-Ascii " " maps to a rotatable blank charcter (&H40 in EBCDIC)

                If AFP2DC_CurrTextState.VarSpaceInc <> 65535 And AFP2DC_CurrTextState.VarSpaceInc <> 0 Then   '-x'FFFF' is maximum length, and x'0000' variable increment is disallowed

                    '-Replace current char place calculation with variable increment,
                    '   based on SI specification, and relative to the current print direction
                    charInc_imageDevice = posX_charOrient * imageDPIx / PageDPIx * imgfontScaleX

                    posX_charOrient = CInt(posX_charOrient * (imageDPIx / PageDPIx * imgfontScaleX))

                End If
            End If

            If currAFPfont.dpiX = 0 Then    '-No expansion necessary
                charInc_presentationDevice = charInc_presentationDevice
            End If


            Dim tempDC As System.IntPtr
            Dim charWidthDevice As Integer, charHeightDevice As Integer

            '----------------------------------------------------------------------
            '--Decode the character into the bitmap placeholder, and add to the image
            '   device at the correct location (using custom SHADE params?????).
            '   -Backgound color in sourceDC should be set to the desired RGB(red,green,blue)
            '    color determined by the PPC background color and the FORMAT1 group.
            '----------------------------------------------------------------------

            '----------------------------------------------------------------------
            '--Modify the char data based on the underscore parameter,
            '  before copying of the bitmap into the imageDC
            '----------------------------------------------------------------------
            '   -MO:DCA Doc is not coexistent or clear on this spec.
            '   -Manual not entirely clear, but justifies adjustment
            '     of DAMH length (height) by the value of UP at the END
            '     of the char's data if UP+DAMH overlap, using the original DAMH
            '     value.

            '----------------------------------------------------------------------

            Select Case AFP2DC_CurrTextState.ILRotation
                Case 0 'no rotation
                    tempDC = hDC_Create(currAFPchar.NumCols, currAFPchar.NumRows, ColorDepth.val24, transColor, True)   '-imageDC color depth is 24 bits
                    charWidthDevice = currAFPchar.NumCols
                    charHeightDevice = currAFPchar.NumRows

                    Dim cwdist, chdist As Integer
                    If currAFPfont.dpiX = 0 Then 'No expansion necessary
                        cwdist = charWidth_img / imgfontScaleX
                        chdist = charInc_presentationDevice / imgfontScaleY
                        chdist = (charIncV + dirX) / imgfontScaleY
                        Dim ccwdist = CSng(charWidth_img / imgfontScaleX)
                        Dim cchdist = CSng((charIncV + dirX) / imgfontScaleY)

                        'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                        'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                        'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                        'current XpresentationDevice and YpresentationDevice.
                        '-determine position of the ED in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        0, -charIncH / imgfontScaleY, posX, posY)

                        '-determine position of the BI in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        posY_charOrient / imgfontScaleX, 0, posX, posY)

                        'Note: PgWidth, pgHeight are the TARGET DEVICE dimentions in DOTS
                        If bitmap IsNot Nothing Then
                            Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                    currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                    AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                            Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0, currAFPchar.NumCols - 1, currAFPchar.NumRows - 1, posX, posY, cwdist, chdist, False,
                                    True, SRCAND, transColor)
                        Else
                            cwdist = cwdist
                        End If
                    Else    'existing ariant, consider how the font dpi scale is changing the apparent size, do we want to keep it, how calculations work!!!
                        'Note: PgWidth, pgHeight are the TARGET DEVICE dimensions in DOTS
                        cwdist = charWidthDevice
                        chdist = charHeightDevice
                        'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                        'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                        'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                        'current XpresentationDevice and YpresentationDevice.

                        '-determine position of the ED in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        0, -charIncH / imgfontScaleY, posX, posY)

                        '-determine position of the BI in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        posY_charOrient / imgfontScaleX, 0, posX, posY)

                        If bitmap IsNot Nothing Then
                            Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                    currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                    AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                            Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0, -1, -1, posX, posY, charWidth_img / imgfontScaleX, charInc_presentationDevice / imgfontScaleY, False,
                                    True, SRCAND, transColor)
                        End If

                    End If

                Case 90 'Rotated radially by 90 degrees
                    'X'2D430000' 

                    tempDC = hDC_Create(currAFPchar.NumRows, currAFPchar.NumCols, ColorDepth.val24, transColor, True)
                    '   -Invert the width and height

                    charWidthDevice = currAFPchar.NumRows
                    charHeightDevice = currAFPchar.NumCols

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.

                    '-determine position of the ED in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, -(charIncV - charInc_presentationDevice) / imgfontScaleY, posX, posY)

                    '-determine position of the BI in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    posY_charOrient / imgfontScaleX, 0, posX, posY)

                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charInc_presentationDevice / imgfontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charWidth_img / imgfontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice
                    If bitmap IsNot Nothing Then
                        '   -rotate clockwise
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0,
                                                   -1, -1, posX, posY, charInc_presentationDevice / imgfontScaleX, charWidth_img / imgfontScaleY,
                                                   False, True, SRCAND, transColor)
                    End If
                Case 180 'Rotated radially by 180 degrees
                    tempDC = hDC_Create(currAFPchar.NumCols, currAFPchar.NumRows, ColorDepth.val24, transColor, True)
                    'X'898C0000'
                    charWidthDevice = currAFPchar.NumCols
                    charHeightDevice = currAFPchar.NumRows

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.
                    '-determine position of BI
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, dirX / imgfontScaleY,
                    posX, posY)

                    '-determine position of the ED
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    (posY_charOrient + charWidth_img) / imgfontScaleX, 0, posX, posY)


                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charWidth_img / imgfontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charInc_presentationDevice / imgfontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice
                    If bitmap IsNot Nothing Then
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0,
                                                -1, -1, posX, posY, charWidth_img / imgfontScaleX, charInc_presentationDevice / imgfontScaleY,
                                                False, True, SRCAND, transColor)
                    End If

                Case 270 'Rotated radially by 270 degrees
                    'X'CD728000'
                    tempDC = hDC_Create(currAFPchar.NumRows, currAFPchar.NumCols, ColorDepth.val24, transColor, True)
                    '   -Invert the width and height

                    charWidthDevice = currAFPchar.NumRows
                    charHeightDevice = currAFPchar.NumCols

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.

                    '-determine position of the ED in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, -charIncH / imgfontScaleY, posX, posY)

                    '-determine position of the BI in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    (posY_charOrient + charWidth_img) / imgfontScaleX, 0, posX, posY)

                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charInc_presentationDevice / imgfontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charWidth_img / imgfontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice

                    If bitmap IsNot Nothing Then
                        '   -rotate counter-clockwise
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0,
                                                    -1, -1, posX, posY, charInc_presentationDevice / imgfontScaleX, charWidth_img / imgfontScaleY,
                                                    False, True, SRCAND, transColor)
                    End If
            End Select
            Call hDC_Destroy(tempDC)


            '--Underline the char if necessary
            If AFP2DC_CurrTextState.UL_Enabled Then 'page setting
                'X'2D430000' & X'C8218000 TYPE 1 ON THE CFSP48
                posX = currXpos * imageDPIx / PageDPIx   'x-coord to begin writing (pixels)
                posY = currYpos * imageDPIy / PageDPIy   'y-coord to begin writing (pixels)

                '-determine position of the underscoreStart in the Inline and BaseLine direction
                Call AFP2DC_CoordinateMove(posX, posY, pgWidth_img, pgHeight_img,
                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                0, underscoreStart / imgfontScaleY, posX, posY)

                Dim xorg As Integer, yorg As Integer, dwidth As Integer, dheight As Integer
                Call modAFP.AFP_GetDIRrect(posX, posY, pgWidth_img, pgHeight_img,
                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                posX_charOrient / imgfontScaleX, underscoreThickness / imgfontScaleY,
                xorg, yorg, dwidth, dheight)

                '????This should be FP presentation area size (for AVG devices????)
                Call hDC_DrawRect(imageDC, xorg, yorg, dwidth, dheight, AFP2DC_CurrTextState.ColorRGB, True)
            End If

        End If

        '----------------------------------------------------------------------
        '--Move to the next X or Y position, based on the raw character
        '  increment value
        '----------------------------------------------------------------------
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight,
                   AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    charInc_imageDevice * (PageDPIx / imageDPIx) / imgfontScaleX, 0,
                    currXpos, currYpos)

        '----------------------------------------------------------------------
        '--Increment the char increment with the character increment adjust
        '  value, if the value is valid
        '----------------------------------------------------------------------
        If AFP2DC_CurrTextState.CharIncAdjust <> 65535 And AFP2DC_CurrTextState.CharIncAdjust <> 0 Then 'A valid adjust factor
            Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight,
                       AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        AFP2DC_CurrTextState.CharIncAdjust, 0,
                        currXpos, currYpos)
        End If

    End Sub
    '--A new graphics version of v2.0 with SourceDC and TargetDC (added: ImageDC)
    '    -uses font struct and converts to custom decoder
    '    -replicates char height based on resolution, not the Java call
    '    -Vertical placement issue still exists
    '    -CCITT decoding is fine, but must watch for illegal codes
    Private Sub AFP2DC_DoBPT_DrawText_Raster_DrawChar_v3(ByVal imageDC As System.IntPtr, ByRef currAFPfont As AFPfont, ByVal currAFPfontFileNumber As Int64, ByRef currAFPcharVal As Integer,
                                               ByRef currXpos As Double, ByRef currYpos As Double, ByVal pgWidth As Integer, ByVal pgHeight As Integer,
                                               ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                               ByVal maxwhCharDC As System.IntPtr, ByVal transColor As Integer)
        '--v3.0 Is a graphics modification of v2.0:
        '    -uses font struct and converts to custom decoder
        '    -replicates char height based on resolution, not the Java call
        '    -Vertical placement issue still exists
        '    -CCITT decoding is fine, but must watch for illegal codes

        '--v2.0 Uses DC and font info to implement correct alpha channel
        '--v1.0 implemented character data rotation, but couldn't place chars
        'Inputs:
        '   -currAFPfont as structure: The AFP font for the current string (read from .fnt file)
        '   -currAFPcharVal as integer: AFP character value to draw
        '   -imageDPIx, imageDPIy: DPI of the image device
        '   -PageDPIx, PageDPIy: DPI of the AFP page
        '   -currXpos, currYpos as integer: The current X and Y position of the page (in pixels, based on image device DPI)
        'Outputs:
        '   -imageDC as DrawingContext to draw result within
        '   -currXpos, currYpos as integer: The new X and Y position of the page (in pixels, based on image device DPI)

        Dim transColors(0 To 1) As Integer
        Dim fontScaleX As Double = 1, fontScaleY As Double = 1
        Dim posX As Integer, posY As Integer, posX_orig As Single, posY_orig As Single
        Dim pwidth_img As Integer, pheight_img As Integer
        Dim DCscaleX As Integer, DCscaleY As Integer

        '------------------------------------------------------------

        '--Determine character transparent color (transColor)
        If AFP2DC_CurrTextState.ColorRGB = RGB(&HFF, &HFF, &HFF) Then transColor = RGB(&H7F, &H7F, &H7F)
        transColors(0) = transColor
        transColors(1) = AFP2DC_CurrTextState.ColorRGB
        transColors(1) = transColors(1) Or &HFF000000

        '------------------------------------------------------------

        '--Determine the image font DPI ratio (based on font resolution)
        '  -Each image font definition specifies an inherent font resolution,
        '   independent of presentation resolution.  
        '  -If current font doesn't specify res, it uses image or presentation res
        '  -When character fonts are specified as having default resolutions that are different
        '   than their presentation devices, the character sets are rasterized
        '   to the default resolution of the character, but are placed at the specified
        '   intersection of the text/graphic characters
        '  -In most cases, d, ds and dsRatio will all have the same value (i.e. 1), unless
        '   the character font was created at a higher resolution than the user-spcified DPI
        '   for that font.
        '-------------------------------------------------------------
        If currAFPfont.dpiX <> 0 And currAFPfont.dpiY <> 0 Then 'font has it's own dpi
            fontScaleX = currAFPfont.dpiX / imageDPIx
            fontScaleY = currAFPfont.dpiY / imageDPIy
        Else 'use the PPC's dpi
        End If


        '------------------------------------------------------------

        '--Set presentation coordinates for character placement
        posX = currXpos * imageDPIx / PageDPIx   'x-coord to begin writing (pixels)
        posY = currYpos * imageDPIy / PageDPIy   'y-coord to begin writing (pixels)
        posX_orig = currXpos * imageDPIx / PageDPIx   'x-coord to begin writing (pixels)
        posY_orig = currYpos * imageDPIy / PageDPIy   'y-coord to begin writing (pixels)

        '----------------------------------------------------------------------
        '--Determine presentation page & char size for the current character
        '----------------------------------------------------------------------
        '   -Note: imaging is done on the device, while the text placement
        '    is done on the presentation device
        '   -Only convert the image device ("img") to the final presentation ("pp") device
        '    AFTER character placement on the imaging device
        pwidth_img = pgWidth * imageDPIx \ PageDPIx       'Image device width
        pheight_img = pgHeight * imageDPIy \ PageDPIy     'Image device height

        DCscaleX = imageDPIx
        DCscaleY = imageDPIy

        '--Assume the charVal is valid (already checked in previous routine)

        '--If char is blank, then subsitute with default char (i.e. not supported char)
        If currAFPcharVal > UBound(currAFPfont.Chars) Then
            currAFPcharVal = currAFPfont.DefaultCharVal   'Print an open-box for unsupported chars
        End If
        If Len(currAFPfont.Chars(currAFPcharVal).CharName) = 0 Or
               currAFPfont.Chars(currAFPcharVal).Offset = -1 Then    'Bad AFP character value
            currAFPcharVal = currAFPfont.DefaultCharVal   'Print an open-box for unsupported chars
        End If

        '--Determine the char dimensions, page placement dimensions, and centering
        '  offsets if the image device and character orientations differ
        Dim currAFPchar As AFPchar

        Dim posX_charOrient As Double, posY_charOrient As Double, charWidth_img As Double, charHeight_img As Double
        Dim charIncH, charIncV, charImageHeight As Double
        Dim underscoreStart As Double, underscoreThickness As Double, charInc_imageDevice As Double
        Dim dirX As Double, dirY As Double
        Dim charCode As Integer
        Dim charInc_presentationDevice As Double

        Call AFP2DC_GetCharPositioningInfo(currAFPfont, currAFPcharVal, AFP2DC_CurrTextState.VarSpaceInc,
                                           DCscaleX, DCscaleY, posX_charOrient, posY_charOrient, charWidth_img, charHeight_img,
                                           charIncH, charIncV, dirX, dirY, charImageHeight, charCode,
                                           underscoreStart, underscoreThickness, charInc_presentationDevice)

        '- Added:
        'posX_charOrient: the movement of the character 'position' based on ED
        ' -need to update the afp position after this!

        charInc_imageDevice = posX_charOrient
        currAFPcharVal = charCode


        '--------------------------------------------------------------


        '--Get character dimensions and pixel data, if the character won't
        '  be suppressed by the SUP value
        If AFP2DC_CurrTextState.SupressionEnabled = False Then  '-Have to determine if character string will print

            '----------------------------------------------------------------------
            '--Get the character presentation information & data
            '----------------------------------------------------------------------
            currAFPchar = currAFPfont.Chars(currAFPcharVal)

            '-Decompressed character data
            Dim tempString As String, bitmap() As Byte, bitmapLength As Integer

            '-put into a string
            ReDim bitmap(0 To 0) 'Bitmap placeholder
            If currAFPchar.Offset > 0 AndAlso currAFPchar.charDataLen < 1 Then   'Get unretieved char data at offset
                tempString = AFP2DC_DoBPT_DrawText_Raster_GetCharData(currAFPchar, currAFPfontFileNumber)
                '-put into a re-dim'd array of type byte
                ArrayB_FromString(tempString, bitmap, bitmapLength)
                currAFPfont.Chars(currAFPcharVal).charData = bitmap
                currAFPfont.Chars(currAFPcharVal).charDataLen = bitmapLength
            Else 'use already retrieved data
                If Not IsNothing(currAFPchar.charData) Then bitmap = currAFPchar.charData
            End If

            '----------------------------------------------------------------------
            '--Implement variable space character increment
            '   -If char is a blank character, set current XYpos in the direction of
            '    baseline, based on SI value
            '----------------------------------------------------------------------
            If charCode = currAFPfont.SpaceCharVal Then  '-Ascii " " maps to a rotatable blank charcter (&H40 in EBCDIC)

                If AFP2DC_CurrTextState.VarSpaceInc <> 65535 And AFP2DC_CurrTextState.VarSpaceInc <> 0 Then   '-x'FFFF' is maximum length, and x'0000' variable increment is disallowed

                    '-Replace current char place calculation with variable increment,
                    '   based on SI specification, and relative to the current print direction
                    charInc_imageDevice = posX_charOrient * imageDPIx / PageDPIx * fontScaleX

                    posX_charOrient = CInt(posX_charOrient * (imageDPIx / PageDPIx * fontScaleX))

                End If
            End If

            If currAFPfont.dpiX = 0 Then    '-No expansion necessary
                charInc_presentationDevice = charInc_presentationDevice
            End If


            Dim tempDC As System.IntPtr
            Dim charWidthDevice As Integer, charHeightDevice As Integer

            '----------------------------------------------------------------------
            '--Decode the character into the bitmap placeholder, and add to the image
            '   device at the correct location (using custom SHADE params?????).
            '   -Backgound color in sourceDC should be set to the desired RGB(red,green,blue)
            '    color determined by the PPC background color and the FORMAT1 group.
            '----------------------------------------------------------------------

            '----------------------------------------------------------------------
            '--Modify the char data based on the underscore parameter,
            '  before copying of the bitmap into the imageDC
            '----------------------------------------------------------------------
            '   -MO:DCA Doc is not coexistent or clear on this spec.
            '   -Manual not entirely clear, but justifies adjustment
            '     of DAMH length (height) by the value of UP at the END
            '     of the char's data if UP+DAMH overlap, using the original DAMH
            '     value.

            '----------------------------------------------------------------------

            tempDC = maxwhCharDC
            If currAFPchar.NumCols > 0 Then hDC_Clear(tempDC, transColor)

            Select Case AFP2DC_CurrTextState.ILRotation
                Case 0 'no rotation
                    charWidthDevice = currAFPchar.NumCols
                    charHeightDevice = currAFPchar.NumRows

                    Dim cwdist, chdist As Integer
                    If currAFPfont.dpiX = 0 Then 'No expansion necessary
                        cwdist = charWidth_img / fontScaleX
                        chdist = charInc_presentationDevice / fontScaleY
                        chdist = (charIncV + dirX) / fontScaleY
                        Dim ccwdist = CSng(charWidth_img / fontScaleX)
                        Dim cchdist = CSng((charIncV + dirX) / fontScaleY)

                        'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                        'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                        'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                        'current XpresentationDevice and YpresentationDevice.
                        '-determine position of the ED in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        0, -charIncH / fontScaleY, posX, posY)

                        '-determine position of the BI in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        posY_charOrient / fontScaleX, 0, posX, posY)

                        'Note: PgWidth, pgHeight are the TARGET DEVICE dimentions in DOTS
                        If bitmap IsNot Nothing Then
                            Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                    currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                    AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                            Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0, currAFPchar.NumCols - 1, currAFPchar.NumRows - 1, posX, posY, cwdist, chdist, False,
                                    True, SRCAND, transColor)
                        Else
                            cwdist = cwdist
                        End If
                    Else    'existing ariant, consider how the font dpi scale is changing the apparent size, do we want to keep it, how calculations work!!!
                        'Note: PgWidth, pgHeight are the TARGET DEVICE dimentions in DOTS
                        cwdist = charWidthDevice
                        chdist = charHeightDevice
                        'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                        'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                        'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                        'current XpresentationDevice and YpresentationDevice.

                        '-determine position of the ED in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        0, -charIncH / fontScaleY, posX, posY)

                        '-determine position of the BI in the Inline and BaseLine direction
                        Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                        AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        posY_charOrient / fontScaleX, 0, posX, posY)

                        If bitmap IsNot Nothing Then
                            Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                    currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                    AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                            Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0, currAFPchar.NumCols - 1, currAFPchar.NumRows - 1, posX, posY, charWidth_img / fontScaleX, charInc_presentationDevice / fontScaleY, False,
                                    True, SRCAND, transColor)
                        End If

                    End If

                Case 90 'Rotated radially by 90 degrees
                    '   -Invert the width and height

                    charWidthDevice = currAFPchar.NumRows
                    charHeightDevice = currAFPchar.NumCols

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.

                    '-determine position of the ED in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, -(charIncV - charInc_presentationDevice) / fontScaleY, posX, posY)

                    '-determine position of the BI in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    posY_charOrient / fontScaleX, 0, posX, posY)

                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charInc_presentationDevice / fontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charWidth_img / fontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice
                    If bitmap IsNot Nothing Then
                        '   -rotate clockwise
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC,
                                                    0, 0, currAFPchar.NumRows - 1, currAFPchar.NumCols - 1, posX, posY, charInc_presentationDevice / fontScaleX, charWidth_img / fontScaleY,
                                                       False, True, SRCAND, transColor)
                    End If
                Case 180 'Rotated radially by 180 degrees
                    charWidthDevice = currAFPchar.NumCols
                    charHeightDevice = currAFPchar.NumRows

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.
                    '-determine position of BI
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, dirX / fontScaleY,
                    posX, posY)

                    '-determine position of the ED
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    (posY_charOrient + charWidth_img) / fontScaleX, 0, posX, posY)


                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charWidth_img / fontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charInc_presentationDevice / fontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice
                    If bitmap IsNot Nothing Then
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0,
                                               currAFPchar.NumCols - 1, currAFPchar.NumRows - 1, posX, posY, charWidth_img / fontScaleX, charInc_presentationDevice / fontScaleY,
                                               False, True, SRCAND, transColor)
                    End If

                Case 270 'Rotated radially by 270 degrees
                    '   -Invert the width and height

                    charWidthDevice = currAFPchar.NumRows
                    charHeightDevice = currAFPchar.NumCols

                    'From the 2D-PPC's current logical 'character position' (based on ED & BI, CP is the start position
                    'for the ED of the character, which is at the BOTTOM of the cell in this case), move to the final
                    'position in the current Inline (ILrotation) and Baseline (BLrotation) direction from the 
                    'current XpresentationDevice and YpresentationDevice.

                    '-determine position of the ED in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    0, -charIncH / fontScaleY, posX, posY)

                    '-determine position of the BI in the Inline and BaseLine direction
                    Call AFP2DC_CoordinateMove(posX, posY, pgWidth, pgHeight,
                    AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                    (posY_charOrient + charWidth_img) / fontScaleX, 0, posX, posY)

                    '-place at newly computed location
                    Dim xorg As Integer = posX + CInt(charInc_presentationDevice / fontScaleX) - 1
                    Dim yorg As Integer = posY + CInt(charWidth_img / fontScaleY) - 1
                    Dim dwidth = charHeightDevice
                    Dim dheight = charWidthDevice

                    If bitmap IsNot Nothing Then
                        '   -rotate counter-clockwise
                        Call hDC_DrawImageBytes_Raster(tempDC, bitmap, bitmap.Length,
                                                currAFPchar.NumCols, currAFPchar.NumRows, 1, 0, 0,
                                                AFP2DC_CurrTextState.ILRotation, transColors, 8, ColorTranslator.ToOle(Color.White), False, True)
                        Call hDC_CopySection_InTiles(tempDC, imageDC, 0, 0,
                                                    currAFPchar.NumRows - 1, currAFPchar.NumCols - 1, posX, posY, charInc_presentationDevice / fontScaleX, charWidth_img / fontScaleY,
                                                    False, True, SRCAND, transColor)
                    End If
            End Select
            '--Underline the char if necessary
            If AFP2DC_CurrTextState.UL_Enabled Then 'page setting
                'X'2D430000' & X'C8218000 TYPE 1 ON THE CFSP48
                posX = currXpos * (imageDPIx / PageDPIx) * fontScaleX   'x-coord to begin writing (pixels)
                posY = currYpos * imageDPIy / PageDPIy * fontScaleY   '- y-coord to begin writing (pixels)

                '-determine position of the underscoreStart in the Inline and BaseLine direction
                Call AFP2DC_CoordinateMove(posX, posY, pwidth_img, pheight_img,
                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                0, underscoreStart, posX, posY)

                Dim xorg As Integer, yorg As Integer, dwidth As Integer, dheight As Integer
                Call modAFP.AFP_GetDIRrect(posX, posY, pwidth_img, pheight_img,
                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                posX_charOrient, underscoreThickness,
                xorg, yorg, dwidth, dheight)

                '????This should be FP presentation area size (for AVG devices????)
                Call hDC_DrawRect(imageDC, CInt(Fix(xorg / fontScaleX)), CInt(Fix(yorg / fontScaleY)), CInt(Fix(dwidth / fontScaleX)), CInt(Fix(dheight / fontScaleY)), AFP2DC_CurrTextState.ColorRGB, True)
            End If

        End If

        '----------------------------------------------------------------------
        '--Move to the next X or Y position, based on the raw character
        '  increment value
        '----------------------------------------------------------------------
        Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight,
               AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
         charInc_imageDevice * (PageDPIx / imageDPIx) / fontScaleX, 0,
         currXpos, currYpos)

        '----------------------------------------------------------------------
        '--Increment the char increment with the character increment adjust
        '  value, if the value is valid
        '----------------------------------------------------------------------
        If AFP2DC_CurrTextState.CharIncAdjust <> 65535 And AFP2DC_CurrTextState.CharIncAdjust <> 0 Then 'A valid adjust factor
            Call AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight,
                       AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation,
                        AFP2DC_CurrTextState.CharIncAdjust, 0,
                        currXpos, currYpos)
        End If


    End Sub


    Private Function AFP2DC_DoBPT_DrawText_Raster_GetCharData(ByVal currAFPchar As AFPchar, ByVal currAFPfontFNum As Long) As String
        'Called By: AFP2DC_DoBPT_DrawText_Raster
        'Calls:     FileNum_Binary_GetString

        'Purpose: Pass bitmap data to DrawingContext image for each char

        'Possible External input:
        '   -currAFPchar as structure: The specified AFP character code in the current character string

        Dim i As Integer, j As Integer
        Dim currChunkSize As Integer, dataString As String

        '--Size the passed code buffer to capture enough of the actual FOCA directive to decompress the string.
        '  Minimum size is 60 bytes (minimum-sized Format 1 would be 60 bytes):
        '   -For 1 row of data, must at least 24(1-begin)+7(3-data,Code)+36(33-data)=67 bytes long
        '    -Will reassign buffer size later if the initial size is inadequate (i.e. long chunks)
        '      *Can adjust this parameter once the file access method is clarified
        '       and optimized (i.e. adding  a global class parameter for the index array
        '       and reset)
        currChunkSize = currAFPchar.NumCols
        If currChunkSize Mod 8 <> 0 Then currChunkSize = currChunkSize + (8 - currChunkSize Mod 8)
        currChunkSize = currChunkSize \ 8
        currChunkSize = currChunkSize * currAFPchar.NumRows
        currChunkSize = currChunkSize + 60      'Try a 60 byte offset
        If currAFPchar.Offset = -1 Then 'Character has no data
            AFP2DC_DoBPT_DrawText_Raster_GetCharData = ""
            Exit Function
        End If

        '--Re-Enabled, dimension the number of bytes necessary to begin the FOCA string (headers&data)
        '  Minimum size for Format 1 definiton = 60 bytes, as above
        dataString = New String(Chr(0), currChunkSize)  'Dummy string (ACTUAL processing buffer)
        If currAFPchar.Offset > 0 Then FileNum_Binary_GetString(currAFPfontFNum, currAFPchar.Offset, -1, dataString)

        '--Find these real bytes with the double backslash in the data string and remove them
        '  \\ == CHR$(211)
        Do
            i = InStr(dataString, Chr(211) & Chr(238) & Chr(137))
            If i < 1 Then Exit Do
            If i < 4 Then 'Double backslash is the first 3 bytes of the string; first byte must be retrieved
                '-delete 2 bytes from buffer
                dataString = Mid(dataString, i + 6)
                GoTo Err_FindNextRealbackslash2
            End If
            If i < 6 Then 'First real backslash is in later part of string
                dataString = Left(dataString, i - 4) & Mid(dataString, i + 6)
                GoTo Err_FindNextRealbackslash2
            End If

            'Now, i is at least 7 bytes in the dataString buffer
            '--First, search for the previous carriage return
            j = InStrRev(dataString, vbCrLf, i - 3)
            If j = i - 5 Then 'Above line preceeds the current line
FindNextRealbackslash:
                If j < 2 Then '(j-1), 1st boundary condition, first CRLF part of the dataString, strip 2 bytes from the start of the string
                    dataString = Mid(dataString, i + 6)
                Else '2nd boundary condition, middle of the dataString
                    dataString = Left(dataString, j - 1) & Mid(dataString, i + 6)
                End If
            Else 'The real backslash is on the current line
                dataString = Left(dataString, i - 4) & Mid(dataString, i + 6)
            End If
Err_FindNextRealbackslash2:
        Loop While i <> 0 'Find all backslashes

        '-kill remaining blank line characters
        currChunkSize = currAFPchar.NumCols
        If currChunkSize Mod 8 <> 0 Then currChunkSize = currChunkSize + (8 - currChunkSize Mod 8)
        currChunkSize = currChunkSize \ 8
        currChunkSize = currChunkSize * currAFPchar.NumRows
        dataString = Left(dataString, currChunkSize)

        '--Return the decoded bitmap's data string
        AFP2DC_DoBPT_DrawText_Raster_GetCharData = dataString

    End Function


End Class
