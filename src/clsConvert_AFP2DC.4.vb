' Renders AFP text and image data onto a device context and turns AFP font resources into AFPfont
' records that the drawing code measures and places characters with. Font loading starts in
' AFP2DC_DoMDR or a direct AFP2DC_GetAFPfont_FromFontName_v4 call. These locate the coded font,
' code page and character set resources, join code-page character names with character-set metrics
' into a Chars table, and cache the result per AFP file in AFPread_RES_AFPfonts. Outline and
' TrueType programs held in resource fields are gathered by AFP2DC_GetFieldsData, written to
' temporary files, installed privately and recorded in AFPread_RES_OutlinesLoaded, which is
' checked by name before a file is installed. Text drawing reads the shared AFP2DC_CurrTextState
' for position, rotation, underline, overstrike and suppression, and moves points along the inline
' and baseline axes with AFP2DC_CoordinateMove.
Partial Class clsConvert_AFP2DC
    Implements IDisposable

#Region "ShadowVars"

#End Region

#Region "AFP Read Properties - Page Fonts"

    'Use to hold Outline Font information found in .RES file

#End Region

#Region "AFP Read Properties - Text State"

#End Region

#Region "Drawing Methods"

    ''' <summary>
    ''' Draws a text run in Courier New and blue instead of the font's own glyphs. The bytes are
    ''' first turned to ASCII when the font's settings call for it, the run is measured, and then it
    ''' is drawn with its top edge one text height above the baseline. The converted bytes are
    ''' written back into the caller's array because it is passed ByRef.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_MissingFont(imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, pgWidth As Integer, pgHeight As Integer, PageDPIx As Integer, PageDPIy As Integer, imageDPIx As Integer, imageDPIy As Integer)

        'whack out character orientation rotation/skew - for now
        Dim c_x As Double
        Dim c_y As Double
        ' Passes the inline position, the baseline position plus the temporary baseline offset,
        ' and both rotations to AFP2DC_GetXYfromIB, which fills c_x and c_y with the page-unit
        ' start point.
        AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, c_x, c_y)

        Dim YskewPixels As Integer
        Dim XskewPixels As Integer
        Dim flagX As Double
        Dim flagY As Double
        YskewPixels = 0
        XskewPixels = 0
        ' Ratio of page units to image pixels. With a page resolution of 1440 and an image
        ' resolution of 240 it is 6. Page coordinates are divided by it before drawing, and pixel
        ' sizes are multiplied by it to move in page units.
        flagX = PageDPIx / imageDPIx
        flagY = PageDPIy / imageDPIy


        ' A font that has a code page file is converted only when its default or space character
        ' value is 64. A font without one decides from the code page part of its internal ID.
        If currAFPfont.CP_FileName <> "" Then
            If currAFPfont.DefaultCharVal = 64 Or currAFPfont.SpaceCharVal = 64 Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        Else
            Dim codePageStr As String
            ' internalID is the coded font, code page and character set names joined together.
            ' When the coded font name was empty, as in fonts loaded through AFP2DC_DoMDR, the
            ' first eight characters are the code page name.
            codePageStr = modAFP.AFP_ebcdic2ascii_String(currAFPfont.internalID)
            codePageStr = Trim(Left(codePageStr, 8))

            ' A code page name ending in "437" leaves the bytes unchanged, one ending in "500" is
            ' always converted, and any other name is converted only when the bytes test as
            ' EBCDIC.
            If Right(codePageStr, 3) = "437" Then
            ElseIf Right(codePageStr, 3) = "500" Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            Else
                If modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) Then
                    modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
                End If
            End If

        End If


        ' Points to image pixels: at an image resolution of 240 the factor is 240/72 = 3.33, so
        ' the 9-point fallback becomes a 30-pixel font height.
        Dim imageToPDF_Vscale As Single
        'use nominal 240 pixels (180, 300, 360, 720) as converting from 240 resolution afpcreated fonts to 72 point size screen display
        imageToPDF_Vscale = CSng(imageDPIy / 72)


        'fill in attributes
        '--------------------------------------------------------
        'required: convert the outline point size to point height for font selection
        Dim attrib_pointHeight As Double = 9 'if something goes wrong
        ' Zero or negative outline point sizes, including a template font that never got one, keep
        ' the 9-point default so the measured height is never zero.
        If currAFPfont.mcfOutlinePointSize > 0 Then
            attrib_pointHeight = currAFPfont.mcfOutlinePointSize
        End If
        '--------------------------------------------------------

        Dim textString As String
        Dim widthPixels As Integer
        Dim heightPixels As Integer

        ' Only the first ptxTRNtextLength bytes become the string that is measured and drawn.
        ' widthPixels and heightPixels come back from TTF_GetTextDimensions in image pixels at the
        ' same font height that hDC_DrawText uses.
        textString = ArrayB_GetString(ptxTRNtextBytes, 0, ptxTRNtextLength)

        'nominally 'Courier New'
        TTF_GetTextDimensions(textString, "Courier New", CInt(attrib_pointHeight * imageToPDF_Vscale), False, False, False, False,
                                   widthPixels, heightPixels)


        '---------------------------------------------------------------------------
        'c_x and c_y currently hold the incoming x,y coordinates - we need to adjust them should we have an ORIENTATION value
        'change SPP (start print point) X Y into TRN X Y based upon the Rot value - presumes we will be drawing all chars in a string in one direction only (H or Vert)
        Dim newX As Double
        Dim newY As Double
        ' Moves the start point back along the baseline by the text height in page units, because
        ' the text is drawn from its top edge. For example, 30 pixels at a flagY of 6 gives a
        ' baseline move of -180; with inline 0 and baseline 90 this gives newY = c_y - 180.
        AFP2DC_CoordinateMove(c_x, c_y, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, 0, CInt((0 - heightPixels) * flagY), newX, newY)
        '---------------------------------------------------------------------------

        If Not AFP2DC_CurrTextState.SupressionEnabled Then
            ' Page coordinates are divided back into image pixels. The inline rotation is negated
            ' to become the drawing angle, and underline and overstrike come from the current text
            ' state.
            hDC_DrawText(imageDC, textString, CInt(newX / flagX), CInt(newY / flagY), "Courier New", CInt(attrib_pointHeight * imageToPDF_Vscale), False, False, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, 0 - AFP2DC_CurrTextState.ILRotation, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Blue))
        End If

        ' Advances the start point by the measured width along the inline direction. c_x and c_y
        ' are local, so the advance does not reach the caller.
        AFP2DC_CoordinateMove(c_x, c_y, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, widthPixels, 0, c_x, c_y)
    End Sub

    ''' <summary>
    ''' Fills the given rectangle with ImageColor as a placeholder where an image cannot be
    ''' rendered. The right and bottom edges are the position plus the width and height.
    ''' </summary>
    Private Sub AFP2DC_DrawUnsupportedImageBox(imageDC As IntPtr, imageXpos As Integer, imageYpos As Integer,
                                        ImageWidth As Integer, ImageHeight As Integer, Optional ImageColor As Integer = &H7F7F7F)
        'draw empty box
        hDC_DrawRect(imageDC, imageXpos, imageYpos, imageXpos + ImageWidth, imageYpos + ImageHeight, ImageColor, True)
    End Sub

    ''' <summary>
    ''' Moves a point by ILmove along the inline direction and BLmove along the baseline direction
    ''' for the given pair of rotations. Example: inline 90 and baseline 180 with ILmove 10 and
    ''' BLmove 5 give newX = posX - 5 and newY = posY + 10. A handled inline rotation paired with an
    ''' unhandled baseline leaves newX and newY as the caller passed them, and any other inline
    ''' value copies the position unchanged. posX and posY are passed by value, so they may be the
    ''' same variables as newX and newY.
    ''' </summary>
    Public Sub AFP2DC_CoordinateMove(posX As Double, posY As Double, pgWidth As Integer, pgHeight As Integer, RotationIL As Integer, RotationBL As Integer, ILmove As Integer, BLmove As Integer, ByRef newX As Double, ByRef newY As Double)
        'resting place is left IB & BASE
        Select Case RotationIL
            Case 0
                If RotationBL = 90 Then
                    newX = posX + ILmove
                    newY = posY + BLmove
                ElseIf RotationBL = 270 Then
                    newX = posX + ILmove
                    newY = posY - BLmove
                End If
            Case 90
                If RotationBL = 180 Then
                    newX = posX - BLmove
                    newY = posY + ILmove
                ElseIf RotationBL = 0 Then
                    newX = posX + BLmove
                    newY = posY + ILmove
                End If
            Case 180
                If RotationBL = 270 Then
                    newX = posX - ILmove
                    newY = posY - BLmove
                ElseIf RotationBL = 90 Then
                    newX = posX - ILmove
                    newY = posY + BLmove
                End If
            Case 270
                If RotationBL = 0 Then
                    newX = posX + BLmove
                    newY = posY - ILmove
                ElseIf RotationBL = 180 Then
                    newX = posX - BLmove
                    newY = posY - ILmove
                End If
            Case Else
                newX = posX
                newY = posY
        End Select
    End Sub

#End Region

#Region "Text In/Out Methods"
    ''' <summary>
    ''' Single scaling point for every metric: the stored font value times the multiplier worked out
    ''' in AFP2DC_GetCharPositioningInfo.
    ''' </summary>
    Private Function AFP2DC_GetCharMetricValue(inpVal As Double, relativeMult As Double) As Double
        Return inpVal * relativeMult
    End Function
    ''' <summary>
    ''' Returns the placement metrics for one character, scaled from font units into page units. It
    ''' first settles which character slot to use and reports that slot through retAdjustedCharVal.
    ''' It then picks a multiplier from the font's resolution fields and scales increment, baseline
    ''' offset, underline, ascender, descender, A/B/C spaces and image size. Finally it derives a
    ''' character height from those values.
    ''' </summary>
    Private Sub AFP2DC_GetCharPositioningInfo(ByRef theAFPfont As AFPfont, theCharVal As Integer, pageVarSpaceInc As Integer, PageDPIx As Integer, PageDPIy As Integer,
                                              ByRef retCharIncrement As Double, ByRef retCharAspace As Double,
                                              ByRef retCharBspace As Double, ByRef retCharCspace As Double,
                                              ByRef retCharBaseLineOffset As Double, ByRef retCharAscender As Double, ByRef retCharDescender As Double, ByRef retCharImageWidth As Double, ByRef retCharImageHeight As Double, ByRef retAdjustedCharVal As Integer,
                                              ByRef retULpos As Double, ByRef retULwidth As Double, ByRef retCharHeight As Double)
        Dim relativeMult As Double
        Dim charVal As Integer
        '    first, lets check if the char val to draw is bad - if so then use the default char

        charVal = theCharVal

        ' An out-of-range value, or a slot with no name or an Offset of -1, falls back to
        ' DefaultCharVal. If that value is also out of range, slot 0 is used. Example: 70000 in a
        ' 65536-slot table with DefaultCharVal 32 resolves to 32.
        If charVal < 0 OrElse charVal >= theAFPfont.Chars.Length Then
            charVal = theAFPfont.DefaultCharVal
        ElseIf Len(theAFPfont.Chars(charVal).CharName) = 0 Or theAFPfont.Chars(charVal).Offset = -1 Then
            charVal = theAFPfont.DefaultCharVal
        End If
        If charVal < 0 OrElse charVal >= theAFPfont.Chars.Length Then
            charVal = 0
        End If
        retAdjustedCharVal = charVal

        '12 point font = 12 * 240pixels / 72 points = 40 pixels; 
        '20 point font = 20 * 240pixels / 72 points = 66pixels; 
        '36 point font = 36 * 240pixels / 72 points = 120pixels

        'relative multiplier

        'NominalVSize in seconds of unit Not centipoints as assumed in original VB6 code 

        If theAFPfont.dpiX = 0 Then
            'Note that IF FND defined with dpiX and dpiY other than 240 pixels per inch, then we need to adjust the scale factor as such 
            relativeMult = (theAFPfont.NominalVSize * PageDPIx) / (72000)
            ' Fonts with no stored resolution scale by NominalVSize in thousandths of a point:
            ' NominalVSize 1000 at a page resolution of 1440 gives 0.001 * 20 * 1000 = 20.
            relativeMult = (0.001 * (PageDPIx / 72)) * CDbl(theAFPfont.NominalVSize)
        Else
            ' Any font with a nonzero dpiX, including the outline and TrueType fonts set to 1000,
            ' uses its stored metrics unscaled.
            relativeMult = CDbl(1)

        End If


        ' For the space character, a page variable space increment is used as given, without
        ' scaling, unless it is still the &HFFFF initial value or zero. Otherwise the font's own
        ' space increment is scaled.
        If charVal = theAFPfont.SpaceCharVal Then
            If pageVarSpaceInc <> &HFFFF And pageVarSpaceInc <> 0 Then
                'init value is FFFF - if no value provided the use the coded font space default value
                retCharIncrement = pageVarSpaceInc
            Else
                retCharIncrement = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.SpaceCharInc), relativeMult)
            End If
        Else
            retCharIncrement = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).Increment), relativeMult)
        End If
        retCharBaseLineOffset = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).BLoffset), relativeMult)

        retULpos = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.ULpos), relativeMult)
        retULwidth = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.ULwidth), relativeMult)

        'canvas heights are larger to accodate the BL offset and FND units 'Ascender' 
        retCharAscender = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).Ascender), relativeMult)
        retCharDescender = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).Descender), relativeMult)

        retCharAspace = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).aSpace), relativeMult)
        retCharBspace = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).bSpace), relativeMult)
        retCharCspace = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).cSpace), relativeMult)

        retCharImageWidth = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).NumCols), relativeMult)
        retCharImageHeight = AFP2DC_GetCharMetricValue(CDbl(theAFPfont.Chars(charVal).NumRows), relativeMult)
        ' Height is ascender plus descender, plus one more unit when the descender is positive: 30
        ' and 8 give 39.
        retCharHeight = retCharAscender + retCharDescender
        If retCharDescender > 0 Then
            retCharHeight = retCharAscender + retCharDescender + 1
        End If

        ' When bSpace is nonzero, the height is replaced by the row count scaled by bSpace over
        ' the column count: 40 rows, a bSpace of 24 and 20 columns give 48. Unscaled fonts take
        ' the plain row count, and a zero bSpace gives a height of 0. Loaded raster characters
        ' store bSpace plus one, so a found character reaches this branch unless its stored bSpace
        ' was -1.
        If retCharBspace <> 0 Then
            'properly scale char dot matrix image height and width to character diagonal sizes asserted by the font's aspect ratios relative to the NominalFontSizes set
            retCharHeight = CDbl(theAFPfont.Chars(charVal).NumRows) * (CDbl(retCharBspace) / CDbl(theAFPfont.Chars(charVal).NumCols))

            If relativeMult = 1 Then retCharHeight = CDbl(theAFPfont.Chars(charVal).NumRows)


        Else
            retCharHeight = 0
        End If
    End Sub

    ''' <summary>
    ''' Paints a one-bit pattern of imgWidth by imgHeight, repeated across an imgFillWidth by
    ''' imgFillHeight area at imgXpos, imgYpos. Each set bit is drawn in ColorTable(1) at its own
    ''' offset and again at every multiple of the pattern size that stays inside the fill area.
    ''' Clear bits draw nothing. imgYpos comes back as the row after the last one reached.
    ''' </summary>
    Private Sub AFP2DC_DrawTiledImage(ByRef imgDataBytes() As Byte, imgDataLen As Integer, imgWidth As Integer, imgHeight As Integer, imgFillWidth As Integer, imgFillHeight As Integer, imgDC As IntPtr,
                               ByRef imgXpos As Integer, ByRef imgYpos As Integer,
                               ByRef ColorTable() As Integer, rowsPaddedTo8Bits As Boolean)

        'make bit string configuration
        Dim onBitMasks(0 To 7) As Byte
        Dim onBitMaski As Integer
        ' Builds the single-bit masks by doubling, so index j tests bit j.
        onBitMasks(0) = 1
        For onBitMaski = 1 To 7
            onBitMasks(onBitMaski) = onBitMasks(onBitMaski - 1) + onBitMasks(onBitMaski - 1) 'makes: 1 2 4 8 16 32 64 128
        Next

        Dim tempInt As Integer
        Dim i As Integer
        Dim j As Integer
        Dim R As Integer
        Dim C As Integer

        'use temporary variable
        Dim tempImagePosX As Integer = imgXpos
        Dim tempImagePosY As Integer = imgYpos

        'draw tiles column by column starting from first column to last column
        Dim tempByte As Integer
        ' Never reads past the real array, even when imgDataLen claims more bytes.
        For i = 0 To Math.Min(imgDataLen, imgDataBytes.Length) - 1
            tempByte = imgDataBytes(i)

            'read row bottom to top - left to right bits
            For j = 7 To 0 Step -1
                tempInt = tempByte And onBitMasks(j)
                ' Bits are taken from bit 7 down to bit 0, so the high bit of each byte is the
                ' leftmost pixel.
                If (tempByte And onBitMasks(j)) = onBitMasks(j) Then   'if bit = 1 then draw a blank square - spaces to tile down value

                    'draw tiles columns down
                    For C = 0 To CInt((imgFillHeight - 1)) Step imgHeight
                        'draw tile rows across
                        For R = 0 To CInt((imgFillWidth - 1)) Step imgWidth

                            'fill pixels with on bit in block context
                            If tempImagePosX + R < imgXpos + imgFillWidth Then 'is in range? before X boundary
                                If tempImagePosY + C < imgYpos + imgFillHeight Then 'is in range? before Y boundary
                                    ' Every copy of a set bit is checked against the right and
                                    ' bottom edges of the fill area, so partial tiles at the edges
                                    ' are clipped.
                                    hDC_SetPixel(imgDC, tempImagePosX + R, tempImagePosY + C, ColorTable(1))
                                End If
                            End If
                        Next
                    Next
                End If

                tempImagePosX = tempImagePosX + 1

                ' At the end of a pattern row, the position wraps to the left edge and moves down
                ' one row. With padded rows, the remaining bits of that byte are dropped: a
                ' 10-pixel row uses all 8 bits of its first byte and 2 of its second, then skips
                ' 6.
                If tempImagePosX >= imgWidth + imgXpos Then 'reached end previous row
                    tempImagePosX = imgXpos
                    tempImagePosY = tempImagePosY + 1
                    If rowsPaddedTo8Bits Then
                        Exit For
                    End If
                End If
            Next
        Next
        ' Returns the row reached so the caller can continue below the drawn pattern.
        imgYpos = tempImagePosY
    End Sub


    ''' <summary>
    ''' Adds a loaded font to the per-file cache searched by AFP2DC_GetAFPfont_FromFontName_v4. A
    ''' new AFP file name unloads the installed outlines and empties the cache first. A font whose
    ''' internalID is already present is not added again.
    ''' </summary>
    Private Sub AFP2DC_AddFontResToArray(currentAFPfilename As String, ByRef AFPfont_ToAdd As AFPfont)
        If StrComp(currentAFPfilename, AFPread_RES_CurrentFN, CompareMethod.Text) <> 0 Then
            'setup once
            On Error Resume Next
            ' Errors while unloading outlines are ignored so the cache is still reset.
            AFP2DC_UnloadOutlines()
            ReDim AFPread_RES_AFPfonts(0)
            AFPread_RES_AFPfontCount = 0
            On Error GoTo 0
        End If

        'see if already exists
        Dim ExistingArrayLast As Integer
        Dim x As Integer
        ExistingArrayLast = ArrayAFPfont_GetUBound(AFPread_RES_AFPfonts)
        For x = 0 To AFPread_RES_AFPfontCount - 1
            If AFPread_RES_AFPfonts(x).internalID = AFPfont_ToAdd.internalID Then
                Exit Sub
            End If
        Next

        ' After a reset the array has a single slot, so UBound is 0. The code treats this as
        ' empty, starts the count at 0 and records the file name the cache belongs to.
        If ExistingArrayLast < 1 Then
            ExistingArrayLast = -1
            AFPread_RES_AFPfontCount = 0
            AFPread_RES_CurrentFN = currentAFPfilename
        End If

        ' Grows by 400 slots when full. Right after a reset the last index -1 becomes 399; when
        ' the count reaches 400 with a last index of 399, the array grows to 799.
        If AFPread_RES_AFPfontCount > ExistingArrayLast Then
            ExistingArrayLast = ExistingArrayLast + 400
            ReDim Preserve AFPread_RES_AFPfonts(ExistingArrayLast)
        End If

        If AFPread_RES_AFPfontCount <= ExistingArrayLast Then
            AFPread_RES_AFPfonts(AFPread_RES_AFPfontCount) = AFPfont_ToAdd
            AFPread_RES_AFPfontCount = AFPread_RES_AFPfontCount + 1
        End If
    End Sub

    ''' <summary>
    ''' Walks structured fields from csOffset, reading each header with AFPfile_ReadField, and
    ''' gathers the data of every dataFieldType field into one array. It stops at endFieldType, at a
    ''' length under 9, or when fewer than 9 bytes remain. A 20-byte field adds 11 bytes. An empty
    ''' array means no matching field came before the stop.
    ''' </summary>
    Private Function AFP2DC_GetFieldsData(csFileNumber As Long, csOffset As Long, dataFieldType As Integer, endFieldType As Integer) As Byte()
        'the data (after the 9 introducer bytes) of every dataFieldType field from csOffset up to endFieldType, joined
        Dim allData As New List(Of Byte)
        Dim csFileSize As Long = FileNum_GetFileSize(csFileNumber)
        Dim sfType As Integer, sfLen As Integer
        Do While csOffset <= csFileSize - 8
            modAFP.AFPfile_ReadField("", csOffset, sfType, sfLen, csFileNumber, False)
            If sfLen < 9 Or sfType = endFieldType Then Exit Do
            If sfType = dataFieldType Then
                Dim sfBytes(sfLen - 1) As Byte
                ' Reads the whole field, header included, into a buffer sized to its length, so
                ' the data copy below starts at index 9.
                FileNum_Binary_GetBytes(csFileNumber, csOffset, -1, sfBytes)
                For i As Integer = 9 To sfLen - 1
                    allData.Add(sfBytes(i))
                Next
            End If
            csOffset += sfLen
        Loop
        Return allData.ToArray
    End Function

    ''' <summary>
    ''' Searches the installed outlines by the name they were requested under, not the installed
    ''' family name, and returns a copy of the first match.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FindInstalled(fontFamilyName As String, ByRef retInstalledInfo As AFP2DC_InstalledFont) As Boolean
        For fIdx As Integer = 0 To AFPread_RES_OutlineCount - 1
            If AFPread_RES_OutlinesLoaded(fIdx).FontFamilyNameOriginal = fontFamilyName Then
                retInstalledInfo = AFPread_RES_OutlinesLoaded(fIdx)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Grows the installed-font list by one slot when the count reaches its upper bound. The first
    ''' call creates a single slot. Entries stay until AFP2DC_UnloadOutlines removes them.
    ''' </summary>
    Private Sub AFP2DC_GetAFPfont_AddInstalled(installedInfo As AFP2DC_InstalledFont)
        'AFP2DC_UnloadOutlines uninstalls these fonts and deletes their files
        If AFPread_RES_OutlinesLoaded Is Nothing Then ReDim AFPread_RES_OutlinesLoaded(0)
        If AFPread_RES_OutlineCount > UBound(AFPread_RES_OutlinesLoaded) Then ReDim Preserve AFPread_RES_OutlinesLoaded(AFPread_RES_OutlineCount)
        AFPread_RES_OutlinesLoaded(AFPread_RES_OutlineCount) = installedInfo
        AFPread_RES_OutlineCount += 1
    End Sub

    Private Sub AFP2DC_GetAFPfont_InstallOutline(csFileName As String, csOffset As Long, csFileNumber As Long, ByRef retInstalledInfo As AFP2DC_InstalledFont)
        '========================================================================================================
        ' A Type 1 outline font character set (pattern technology 31) carries its font program (a PFB) in the
        ' Font Patterns (FNG) fields (see PFB_GetFromFontObjects). It is written to a temporary .PFB, a .PFM is
        ' built for it, and the pair is installed privately under its /FontName.
        '========================================================================================================
        retInstalledInfo = Nothing
        ' The font program is extracted by PFB_GetFromFontObjects from the joined data of every
        ' field of the first type found before the end type. Without any data, nothing is
        ' installed and retInstalledInfo stays Nothing.
        Dim pfbBytes() As Byte = PFB_GetFromFontObjects(AFP2DC_GetFieldsData(csFileNumber, csOffset, &HD3EE89, &HD3A989))
        Dim pfbLen As Integer = pfbBytes.Length
        If pfbLen = 0 Then Exit Sub

        'the font name stands in the clear-text first segment: /FontName /Name def
        Dim pfbHeader As String = System.Text.Encoding.ASCII.GetString(pfbBytes, 0, Math.Min(pfbLen, 4000))
        ' Only the first 4000 bytes are read as ASCII. The name runs up to the next space or
        ' slash, so "/FontName /MyFace def" gives "MyFace".
        Dim nameMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(pfbHeader, "/FontName\s*/([^\s/]+)")
        If Not nameMatch.Success Then Exit Sub
        Dim fontName As String = nameMatch.Groups(1).Value
        ' An outline already installed under this name is reused, and no files are written.
        If AFP2DC_GetAFPfont_FindInstalled(fontName, retInstalledInfo) Then Exit Sub

        ' Putting the current outline count in the name keeps files apart within a run, for
        ' example "AFP2DC_2_MyFace.PFB" and ".PFM".
        Dim basePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "AFP2DC_" & AFPread_RES_OutlineCount & "_" & fontName)
        Dim pfbFile As String = basePath & ".PFB"
        Dim pfmFile As String = basePath & ".PFM"
        System.IO.File.WriteAllBytes(pfbFile, pfbBytes)
        'PFBfile_BuildPFMfile closes both streams
        If Not PFBfile_BuildPFMfile(New System.IO.FileStream(pfbFile, System.IO.FileMode.Open, System.IO.FileAccess.Read), New System.IO.FileStream(pfmFile, System.IO.FileMode.Create)) OrElse Not PFM_InstallFontFilePrivate(pfmFile, pfbFile) Then
            ' Because of OrElse, the private install is tried only after the PFM was built. A
            ' failure in either step removes both temporary files and leaves retInstalledInfo as
            ' Nothing.
            File_Delete(pfbFile)
            File_Delete(pfmFile)
            Exit Sub
        End If
        ' The PFM is file 1 and the PFB is file 2. Both the requested and the installed family
        ' name are the /FontName, because that name selects the installed font.
        retInstalledInfo.FontFileName1 = pfmFile
        retInstalledInfo.FontFileName2 = pfbFile
        retInstalledInfo.FontFamilyNameOriginal = fontName
        retInstalledInfo.FontFamilyNameInstalled = fontName
        AFP2DC_GetAFPfont_AddInstalled(retInstalledInfo)
    End Sub

    ''' <summary>
    ''' Installs a TrueType font resource, skipping all file work when the resource name is already
    ''' installed. The font data is taken from the fields of the first type found before the end
    ''' type. Less than 12 bytes of data is treated as no font, and retInstalledInfo stays Nothing.
    ''' </summary>
    Private Sub AFP2DC_GetAFPfont_InstallTTF(csFileName As String, csOffset As Long, ttfResourceName As String, csFileNumber As Long, ByRef retInstalledInfo As AFP2DC_InstalledFont)
        '========================================================================================================
        ' A TrueType/OpenType font resource is an object container: the font file is the data of its Object
        ' Container Data (OCD) fields. It is written to a temporary .TTF and installed privately; the installed
        ' family name is the one in the font's name table.
        '========================================================================================================
        retInstalledInfo = Nothing
        If AFP2DC_GetAFPfont_FindInstalled(ttfResourceName, retInstalledInfo) Then Exit Sub
        Dim ttfBytes() As Byte = AFP2DC_GetFieldsData(csFileNumber, csOffset, &HD3EE92, &HD3A992)
        If ttfBytes.Length < 12 Then Exit Sub

        ' A random file name component keeps repeated resources from colliding in the temporary
        ' folder.
        Dim ttfFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "AFP2DC_" & AFPread_RES_OutlineCount & "_" & System.IO.Path.GetRandomFileName() & ".TTF")
        System.IO.File.WriteAllBytes(ttfFile, ttfBytes)
        If Not TTFfile_InstallFontFilePrivate(ttfFile) Then
            File_Delete(ttfFile)
            Exit Sub
        End If

        Dim psName As String = "", familyName As String = "", nameFamily As String = "", nameSubFamily As String = "", nameUnique As String = "", nameFull As String = ""
        Dim bbX As Integer, bbY As Integer, bbW As Integer, bbH As Integer, italicAngle As Integer, ascent As Integer, descent As Integer, capHeight As Integer, stemV As Integer
        Dim fontFlags As Integer, maxWidth As Integer, avgWidth As Integer, missingWidth As Integer, weightClass As Integer, widthClass As Integer, firstChar As Integer, lastChar As Integer
        Dim charWidths() As Integer = New Integer(0) {}
        ' Reads the font's name table from the installed file. Only the family names are used
        ' here; when the table's family name is empty, the family name from the general info is
        ' used.
        TTFread_GetInfoForPDF(ttfFile, psName, bbX, bbY, bbW, bbH, italicAngle, ascent, descent, capHeight, stemV, fontFlags, maxWidth, avgWidth, missingWidth,
                              familyName, weightClass, widthClass, firstChar, lastChar, charWidths, nameFamily, nameSubFamily, nameUnique, nameFull)
        If nameFamily = "" Then nameFamily = familyName

        retInstalledInfo.FontFileName1 = ttfFile
        retInstalledInfo.FontFileName2 = ""
        ' The resource name is what later lookups match; the name-table family is what drawing
        ' code must select.
        retInstalledInfo.FontFamilyNameOriginal = ttfResourceName
        retInstalledInfo.FontFamilyNameInstalled = nameFamily
        AFP2DC_GetAFPfont_AddInstalled(retInstalledInfo)
    End Sub

    ''' <summary>
    ''' Builds a font's character table from an installed TrueType file's advance widths, so text in
    ''' that font can be measured like a character-set font. It always returns True; the result of
    ''' the metric read is not checked.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FromFontName_v4_FromTTFres(ByRef retFont As AFPfont, outlineFontName As String, ttfInstalledInfo As AFP2DC_InstalledFont) As Boolean
        'We try and retrieve /read font metrics from a installed .ttf file. 

        'local vars
        Dim psName As String = ""
        Dim bbX As Integer, bbY As Integer, bbW As Integer, bbH As Integer, italicAngle As Integer, ascent As Integer, descent As Integer
        Dim capHeight As Integer, stemV As Integer, fontFlags As Integer, maxWidth As Integer, avgWidth As Integer, missingWidth As Integer
        Dim familyName As String = ""
        Dim weightClass As Integer, widthClass As Integer, firstChar As Integer, lastChar As Integer
        Dim charWidths(0 To 0) As Integer

        Dim controlvBnRetVal As Boolean
        Dim nameFamily As String = ""
        Dim ttfFileName As String

        'retrieve font metrics from the installed TrueType font file

        ttfFileName = ttfInstalledInfo.FontFileName1

        Dim tempDFLTHvalue As Integer
        Dim tempMAXW As Integer
        Dim tempMAXH As Integer
        Dim i_CHARS As Integer

        Dim nameSubFamily As String = ""
        Dim nameUnique As String = ""
        Dim nameFull As String = ""

        controlvBnRetVal = TTFread_GetInfoForPDF(ttfFileName, psName,
                                       bbX, bbY, bbW, bbH, italicAngle,
                                       ascent, descent,
                                       capHeight, stemV, fontFlags, maxWidth, avgWidth, missingWidth,
                                       familyName, weightClass, widthClass, firstChar, lastChar, charWidths,
                                       nameFamily, nameSubFamily, nameUnique, nameFull)


        'check existing def against this new info. to see if maximum values need to be increased 
        ReDim retFont.Chars(charWidths.Length - 1)
        '//Put charWidths into chars

        tempDFLTHvalue = firstChar
        ' These values come from the bounding-box fields; only tempMAXH is stored, in MaxH, and
        ' the table's maximum width goes to MaxW.
        tempMAXW = Math.Abs(bbY - bbH)
        tempMAXH = Math.Abs(bbH - bbY)


        ' Only codes inside firstChar..lastChar that also fit both arrays get a width. With
        ' firstChar 32, lastChar 255 and 256 widths, slots 32 through 255 are filled. Setting
        ' Offset to 1 keeps the slots clear of the Offset -1 fallback in
        ' AFP2DC_GetCharPositioningInfo.
        For i_CHARS = Math.Max(firstChar, 0) To Math.Min(lastChar, Math.Min(charWidths.Length, retFont.Chars.Length) - 1)
            retFont.Chars(i_CHARS).Increment = charWidths(i_CHARS)
            retFont.Chars(i_CHARS).Offset = 1    'initialized as unknown here
        Next

        ' Code 32 becomes the default and space character when it has a positive width. Otherwise
        ' firstChar is used.
        If retFont.Chars.Length > 32 Then
            If retFont.Chars(32).Increment > 0 Then   'always prefer std space char if exists 
                tempDFLTHvalue = 32
            End If
        End If

        ' A nonzero dpiX makes AFP2DC_GetCharPositioningInfo use a multiplier of 1, so widths are
        ' used as read from the file.
        retFont.dpiX = 1000 'setting to PFM gives huge circles
        retFont.dpiY = 1000


        retFont.DefaultCharVal = tempDFLTHvalue
        retFont.SpaceCharVal = tempDFLTHvalue
        If tempDFLTHvalue >= 0 AndAlso tempDFLTHvalue < retFont.Chars.Length Then
            retFont.SpaceCharInc = retFont.Chars(tempDFLTHvalue).Increment
        End If
        retFont.fntFontName = outlineFontName
        retFont.TypeFaceName = outlineFontName
        retFont.fntTechnology = 31
        retFont.MaxW = maxWidth
        retFont.MaxH = tempMAXH

        ' Both names point at the TrueType file. A non-empty CP_FileName sends the missing-font
        ' draw down its code-page-file branch instead of reading the internal ID.
        retFont.CS_FileName = ttfInstalledInfo.FontFileName1
        retFont.CP_FileName = ttfInstalledInfo.FontFileName1


        'NEW added property
        retFont.InstalledFontInfo = ttfInstalledInfo

        Return True
    End Function

    ''' <summary>
    ''' Returns the AFPfont for a coded font, or for a code page and character set pair. The font is
    ''' served from the per-file cache when this file already loaded the same name triple. Otherwise
    ''' the coded font is resolved to its code page and character set, code-page names are read and
    ''' joined to character-set metrics, and outline or TrueType programs are installed when PFM
    ''' conversion is on. The result is cached, except when no character set resource is found or
    ''' the TrueType early return is taken.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FromFontName_v4(afpFileName As String, openAFPfileNumber As Long, Optional afpCodedFontName As String = "", Optional afpCodePageName As String = "", Optional afpCharSetName As String = "", Optional afpOutlinePtSize As Double = 0, Optional ExternalResourcePaths As String = "") As AFPfont
        '########################################################################################################
        '##
        '##	AFP2DC_GetAFPfont_FromFontName
        '##
        '########################################################################################################
        ' *  Opens the FND and sets up info for text processing
        '########################################################################################################
        '##
        '##      INPUTS:    AFPfileName path
        '##                 coded font, code page and char set names to look for
        '##
        'DESCRIPTION:
        '# Opens FND and loads Object info
        '# Applies FND info for text processing
        '# Calls AFPread_GetObjectInfo_BFN() to accomplish the above

        '==========================================================================

        'standard coded font to check against if already loaded
        Dim i As Integer
        Dim codedFontID As String = ""
        Dim CodedFontName As String
        Dim templateAFPfont As clsConvert_AFP2DC.AFPfont = Nothing


        ' The joined names are the cache key and become the font's internalID, so two requests
        ' naming the same resources through different parts do not share an entry.
        codedFontID = afpCodedFontName & afpCodePageName & afpCharSetName

        'check if already loaded
        If StrComp(afpFileName, AFPread_RES_CurrentFN, CompareMethod.Text) = 0 Then
            If AFPread_RES_AFPfontCount > 0 Then

                For i = 0 To AFPread_RES_AFPfontCount - 1
                    If AFPread_RES_AFPfonts(i).internalID = codedFontID Then
                        templateAFPfont = AFPread_RES_AFPfonts(i)
                        templateAFPfont.mcfOutlinePointSize = afpOutlinePtSize
                        Return templateAFPfont
                    End If
                Next
            End If
        End If

        'if reach here then need to load coded font
        Dim CFok As Boolean
        Dim CF_ResourceFile As String
        Dim CP_ResourceFile As String
        Dim chars_ResourceFile As String
        Dim CF_CodePageName As String
        Dim CF_CharSetName As String
        Dim CF_dbcsSection As Integer
        Dim CP_Starts_CF As Long
        Dim CP_Starts_CS As Long
        Dim CP_Starts_chars As Long


        ' Starts from an empty font with 65536 character slots and default and space values of 32,
        ' so early returns still give usable defaults.
        AFP2DC_GetEmptyAFPfont(templateAFPfont)


        templateAFPfont.internalID = afpCodedFontName & afpCodePageName & afpCharSetName

        CodedFontName = ""
        CF_ResourceFile = ""
        CF_dbcsSection = 0
        CF_CodePageName = ""
        CP_ResourceFile = ""
        CF_CharSetName = ""
        chars_ResourceFile = ""

        If Len(afpCodedFontName) <> 0 Then
            ' When a coded font resource is found, the code page and character set names it refers
            ' to replace the ones passed in.
            CFok = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, CF_ResourceFile, CP_Starts_CF, 0, ExternalResourcePaths, False, 66)

            If CFok Then
                'just set Outline font name to Coded Font

                CodedFontName = afpCodedFontName

                'now get CP filename
                Dim cfOpenFileNum As Long
                ' The reader is given the already open AFP file when the coded font lives in it.
                ' Otherwise -1 is passed.
                If CF_ResourceFile = afpFileName Then
                    cfOpenFileNum = openAFPfileNumber
                Else
                    'file not yet open - open in Read mode
                    cfOpenFileNum = -1
                End If

                CFok = modAFP.AFPread_GetCodedFontInfo(CF_ResourceFile, afpCodedFontName, CF_CodePageName, CF_CharSetName, Nothing, Nothing, True, CP_Starts_CF, cfOpenFileNum, CF_dbcsSection)
                If CFok Then
                    afpCodePageName = CF_CodePageName
                    afpCharSetName = CF_CharSetName
                End If
            End If
        End If

        ' The return values are not checked. An empty resource file name is what later steps test.
        CFok = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodePageName, CP_ResourceFile, CP_Starts_CS, 0, ExternalResourcePaths, False, 65)
        CFok = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCharSetName, chars_ResourceFile, CP_Starts_chars, 0, ExternalResourcePaths, False, 64)

        If Len(afpCodedFontName) <> 0 Then
            ' A provisional display name without &HFF bytes, converted to ASCII. It is replaced by
            ' the raw name once a character set resource is known to exist.
            templateAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(&HFF), "")))
        Else
            templateAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCharSetName, Chr(&HFF), "")))
        End If
        templateAFPfont.mcfOutlinePointSize = afpOutlinePtSize

        ' Without a character set resource the template is returned with only its name and point
        ' size set, and it is not cached.
        If Len(chars_ResourceFile) = 0 Then
            Return templateAFPfont
        End If

        Dim FontUsingName As String
        If Len(afpCodedFontName) <> 0 Then
            FontUsingName = afpCodedFontName
        Else
            FontUsingName = afpCodePageName & ":" & afpCharSetName
        End If

        ' Fonts without a coded font name are named "codepage:charset" from the raw names.
        templateAFPfont.fntFontName = FontUsingName

        'get the code page info  AND the char set Info
        CF_CodePageName = afpCodePageName
        CF_CharSetName = afpCharSetName

        Dim CPCSchars() As String
        Dim CPCSnumbers() As Integer
        ReDim CPCSchars(0)
        ReDim CPCSnumbers(0)

        Dim dbcsFirstVal As String
        Dim dbcsLastVal As String
        Dim dbcsEnabled As Boolean
        Dim dbcsByteLength As Integer
        Dim dbcsSectionVal As UInteger
        Dim cpOpenFileNum As Long
        Dim cpDefaultCharVal As Integer
        Dim cpSpaceCharVal As Integer
        Dim cpCharCount As Integer

        dbcsFirstVal = ""
        dbcsLastVal = ""
        dbcsEnabled = True
        dbcsByteLength = 0

        dbcsSectionVal = 0
        cpOpenFileNum = -1

        'set ptr val to get all if the file needs to be open (open and close fast and file gets reopened by another lookup usually)
        If StrComp(afpFileName, CP_ResourceFile, CompareMethod.Text) = 0 Then
            cpOpenFileNum = openAFPfileNumber
        End If

        If CP_ResourceFile <> "" Then
            ' Fills parallel arrays of character names and code points and returns the default and
            ' space character values and the highest code point. With no code page file these stay
            ' at their initial values, and the count stays 0.
            modAFP.AFPread_GetCodePageInfo_v2(CP_ResourceFile, CP_Starts_CS,
                              CPCSchars, CPCSnumbers,
                              dbcsFirstVal,
                              cpDefaultCharVal,
                              dbcsEnabled,
                              dbcsByteLength,
                              cpSpaceCharVal,
                              dbcsLastVal,
                              cpCharCount,
                              dbcsSectionVal, cpOpenFileNum)
        End If

        ' Slots 0 through cpCharCount, one per code point the code page can name.
        ReDim templateAFPfont.Chars(cpCharCount)


        'open and read the char set file if it's different from the AFP file otherwise read chars from the open AFP file
        Dim fp As Long
        Dim filelen As Long

        ' A character set in another file is opened separately here and must be closed on every
        ' exit, either after the TrueType return or after the metrics are read.
        If StrComp(afpFileName, chars_ResourceFile, CompareMethod.Text) <> 0 Then
            FileNum_OpenBINARY_ReadOnly(chars_ResourceFile, fp, 100000)
        Else
            fp = openAFPfileNumber
        End If

        filelen = FileNum_GetFileSize(fp)

        Dim objStartPos As Long


        objStartPos = CP_Starts_chars

        Dim tmpSTR As String
        Dim GID As Integer
        Dim ttfResourceName As String
        Dim ttfInstalledInfo As AFP2DC_InstalledFont
        Dim isTTFresource As Boolean

        tmpSTR = ""
        GID = 0
        ttfResourceName = ""
        ttfInstalledInfo = Nothing

        ' A TrueType object resource is installed first. With PFM conversion on, the font is built
        ' from the TrueType widths and returned without caching. With it off, loading continues as
        ' a character set with IsTTFobjectResource set.
        isTTFresource = modAFP.AFPread_Field_IsTTFobjectResource(afpFileName, CP_Starts_chars, ttfResourceName, fp)
        If isTTFresource Then
            templateAFPfont.IsTTFobjectResource = True
            AFP2DC_GetAFPfont_InstallTTF(chars_ResourceFile, CP_Starts_chars, ttfResourceName, fp, ttfInstalledInfo)
            If AFP2DC_EnablePFMconversion Then
                AFP2DC_GetAFPfont_FromFontName_v4_FromTTFres(templateAFPfont, ttfResourceName, ttfInstalledInfo)
                If StrComp(afpFileName, chars_ResourceFile, CompareMethod.Text) <> 0 Then
                    FileNum_Close(fp)
                End If
                Return templateAFPfont
            End If
        End If

        Dim fndOnDiskRasterizer As Byte
        Dim fndOnDiskDPIx As Integer 'multiple of 240
        Dim fndOnDiskDPIy As Integer 'multiple of 240
        Dim fndOnDiskMaxW As Integer
        Dim fndOnDiskMaxH As Integer
        Dim fndOnDiskXUnitBase As Integer
        Dim fndOnDiskYUnitBase As Integer
        Dim fndOnDiskNomSizeV As Double
        Dim fndOnDiskULpos As Integer
        Dim fndOnDiskULwidth As Double
        Dim fndOnDiskAscender As Integer
        Dim fndOnDiskDescender As Integer
        Dim fndOnDiskSpaceCharInc As Integer
        Dim fndOnDiskDflHincr As Integer
        Dim fndOnDiskSpaceCharID As Integer
        Dim fndOnDiskDflBLoffset As Integer
        Dim fndOnDiskOffBitmapID As Integer

        ' Reads the font-wide descriptor from the character set: resolution, technology, maximum
        ' box, underline, nominal size, space increment, and the default increment and baseline
        ' offset.
        modAFP.AFPread_GetObjectInfo_BFN(chars_ResourceFile, CP_Starts_chars, tmpSTR, fndOnDiskDPIx, fndOnDiskDPIy, fndOnDiskRasterizer,
                                         fndOnDiskMaxW, fndOnDiskMaxH, fndOnDiskXUnitBase, fndOnDiskYUnitBase, 0, 0, "",
                                         fndOnDiskULpos, fndOnDiskULwidth, fndOnDiskAscender, fndOnDiskDescender, fndOnDiskNomSizeV,
                                         fndOnDiskSpaceCharInc, fndOnDiskDflHincr, fndOnDiskSpaceCharID, fndOnDiskDflBLoffset, fndOnDiskOffBitmapID,
                                         0, 0, fp, False)

        Dim instFndBfnChars() As String
        Dim instFndBfnAspaces() As Integer
        Dim instFndBfnBspaces() As Integer
        Dim instFndBfnCspaces() As Integer
        Dim instFndBfnBLoffsets() As Integer
        Dim instFndBfnIncrements() As Integer
        Dim instFndBfnCount As Integer
        Dim instFndBfnAscenders() As Integer
        Dim instFndBfnDescenders() As Integer
        Dim instFndBfnNumCols() As Integer
        Dim instFndBfnNumRows() As Integer
        Dim instFndBfnOffsets() As Long

        ReDim instFndBfnChars(0)
        ReDim instFndBfnAspaces(0)
        ReDim instFndBfnBspaces(0)
        ReDim instFndBfnCspaces(0)
        ReDim instFndBfnBLoffsets(0)
        ReDim instFndBfnIncrements(0)
        ReDim instFndBfnAscenders(0)
        ReDim instFndBfnDescenders(0)
        ReDim instFndBfnNumCols(0)
        ReDim instFndBfnNumRows(0)
        ReDim instFndBfnOffsets(0)

        ' Reads per-character metrics as parallel arrays indexed alike, keyed by character name in
        ' instFndBfnChars.
        modAFP.AFPread_GetObjectInfo_BFN_Chars_Indexed(afpFileName, CP_Starts_chars, "", instFndBfnChars, instFndBfnOffsets,
                                                       instFndBfnNumCols, instFndBfnNumRows,
                                                       instFndBfnAspaces, instFndBfnBspaces, instFndBfnCspaces,
                                                       instFndBfnBLoffsets, instFndBfnIncrements,
                                                       instFndBfnAscenders, instFndBfnDescenders,
                                                       instFndBfnCount, fp)

        ' For technology 31 with PFM conversion on, the outline program is installed.
        ' InstalledFontInfo stays Nothing if that fails.
        If fndOnDiskRasterizer = 31 Then
            If AFP2DC_EnablePFMconversion Then
                Dim outlineInstalledInfo As AFP2DC_InstalledFont = Nothing
                AFP2DC_GetAFPfont_InstallOutline(chars_ResourceFile, CP_Starts_chars, fp, outlineInstalledInfo)
                templateAFPfont.InstalledFontInfo = outlineInstalledInfo
            End If
        End If

        If StrComp(afpFileName, chars_ResourceFile, CompareMethod.Text) <> 0 Then
            FileNum_Close(fp)
        End If

        templateAFPfont.DefaultCharVal = cpDefaultCharVal
        templateAFPfont.SpaceCharVal = cpSpaceCharVal
        templateAFPfont.CF_FileName = CF_ResourceFile
        templateAFPfont.CP_FileName = CP_ResourceFile
        templateAFPfont.CS_FileName = chars_ResourceFile
        templateAFPfont.mcfOutlinePointSize = afpOutlinePtSize
        templateAFPfont.dbcsSection = CF_dbcsSection
        templateAFPfont.dpiX = fndOnDiskDPIx
        templateAFPfont.dpiY = fndOnDiskDPIy
        templateAFPfont.fntTechnology = fndOnDiskRasterizer
        tmpSTR = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(tmpSTR, Chr(&HFF), "")))
        templateAFPfont.TypeFaceName = Replace(tmpSTR, vbNullChar, "")
        templateAFPfont.NominalVSize = CSng(fndOnDiskNomSizeV)
        templateAFPfont.SpaceCharInc = fndOnDiskSpaceCharInc
        templateAFPfont.ULpos = fndOnDiskULpos
        templateAFPfont.ULwidth = fndOnDiskULwidth

        ' Clears the table again so every slot starts empty before the metrics are joined in.
        ReDim templateAFPfont.Chars(cpCharCount)    'init in case see duplicates char IDs

        Dim tempFound As Integer
        Dim fndCharID As Integer

        ' For each code point, the code-page entry with that number gives a character name, and
        ' that name finds the character-set metrics. For example, code point 65 found at index k
        ' in CPCSnumbers takes the name CPCSchars(k), and a match at index m copies the arrays'
        ' values at m into Chars(65). Code points not in the code page stay unnamed and fall back
        ' to the default character when drawn.
        For i = 0 To cpCharCount
            tempFound = ArrayInt_FindItem(CPCSnumbers, i, 0)
            If tempFound = -1 Then
                Continue For
            End If
            templateAFPfont.Chars(i).CharName = CPCSchars(tempFound)
            ' The search starts at the previous match and wraps around, which is quick when both
            ' resources list names in the same order. A miss restarts the next search at 0.
            fndCharID = ArrayS_FindItem(instFndBfnChars, CPCSchars(tempFound), fndCharID, True)
            If fndCharID = -1 Then
                fndCharID = 0
            Else
                templateAFPfont.Chars(i).Increment = instFndBfnIncrements(fndCharID)
                templateAFPfont.Chars(i).BLoffset = instFndBfnBLoffsets(fndCharID)
                ' Nonzero default increment and baseline offset from the descriptor override the
                ' per-character values for every found character.
                If fndOnDiskDflHincr <> 0 Then templateAFPfont.Chars(i).Increment = fndOnDiskDflHincr
                If fndOnDiskDflBLoffset <> 0 Then templateAFPfont.Chars(i).BLoffset = fndOnDiskDflBLoffset
                templateAFPfont.Chars(i).aSpace = instFndBfnAspaces(fndCharID)
                ' bSpace is kept one above the stored value, which AFP2DC_GetCharPositioningInfo
                ' relies on when it treats a zero bSpace as no height.
                templateAFPfont.Chars(i).bSpace = instFndBfnBspaces(fndCharID) + 1
                templateAFPfont.Chars(i).cSpace = instFndBfnCspaces(fndCharID)
                templateAFPfont.Chars(i).Ascender = instFndBfnAscenders(fndCharID)
                templateAFPfont.Chars(i).Descender = instFndBfnDescenders(fndCharID)
                templateAFPfont.Chars(i).NumCols = instFndBfnNumCols(fndCharID)
                templateAFPfont.Chars(i).NumRows = instFndBfnNumRows(fndCharID)
                templateAFPfont.Chars(i).Offset = instFndBfnOffsets(fndCharID)
            End If
        Next

        templateAFPfont.MaxW = fndOnDiskMaxW
        templateAFPfont.MaxH = fndOnDiskMaxH

        ' When the descriptor gave no space increment, the space character's own increment is used
        ' if that slot is inside the table.
        If templateAFPfont.SpaceCharInc = 0 Then
            If templateAFPfont.SpaceCharVal <= templateAFPfont.Chars.Length - 1 Then
                templateAFPfont.SpaceCharInc = templateAFPfont.Chars(templateAFPfont.SpaceCharVal).Increment
            End If
        End If

        ' Outline fonts are given a resolution of 1000 so their metrics are not scaled by
        ' NominalVSize when characters are placed.
        If templateAFPfont.fntTechnology = 31 Then
            templateAFPfont.dpiX = 1000
            templateAFPfont.dpiY = 1000
        End If

        AFP2DC_AddFontResToArray(afpFileName, templateAFPfont)
        Return templateAFPfont
    End Function

    ''' <summary>
    ''' Returns the index of the first entry equal to StringToFind at or after startIdx, or -1. When
    ''' loopSearch is set, entries before startIdx are then searched as well, even after a match, so
    ''' an equal entry before startIdx is the one returned.
    ''' </summary>
    Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, StringToFind As String, startIdx As Integer, Optional loopSearch As Boolean = False) As Integer
        '# returns either "item number" if found otherwise -1 if not found

        Dim UB As Integer
        Dim LB As Integer
        Dim i As Integer
        'default values

        UB = -1

        On Error Resume Next
        ' An uninitialised array makes UBound fail; the error is ignored, so UB stays -1 and the
        ' forward search does not run.
        UB = UBound(ArrayToSearch)
        LB = LBound(ArrayToSearch)
        On Error GoTo 0

        ArrayS_FindItem = -1
        For i = startIdx To UB
            If ArrayToSearch(i) = StringToFind Then
                ArrayS_FindItem = i
                Exit For
            End If
        Next
        If loopSearch Then

            If startIdx <> 0 Then
                For i = 0 To startIdx - 1
                    If ArrayToSearch(i) = StringToFind Then
                        ArrayS_FindItem = i
                        Exit For
                    End If
                Next
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the index of the first entry equal to valToFind at or after startIdx, or -1 when
    ''' there is none or the array is uninitialised.
    ''' </summary>
    Private Function ArrayInt_FindItem(ByRef ArrayToSearch() As Integer, valToFind As Integer, startIdx As Integer) As Integer
        '# returns either "item number" if found otherwise -1 if not found
        Dim UB As Integer
        Dim LB As Integer
        Dim i As Integer
        'default values

        UB = -1

        On Error Resume Next
        UB = UBound(ArrayToSearch)
        LB = LBound(ArrayToSearch)
        On Error GoTo 0

        ArrayInt_FindItem = -1
        For i = startIdx To UB
            If ArrayToSearch(i) = valToFind Then
                ArrayInt_FindItem = i
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the first index at or after startIdx where the whole byte sequence matches, or -1. A
    ''' match that would run past the end is rejected: searching for 1,2 in 5,1,2 gives 1, and in
    ''' 5,1 gives -1. bytesToFind must hold at least one byte.
    ''' </summary>
    Private Function ArrayByte_FindItem(ByRef ArrayToSearch() As Byte, ByRef bytesToFind() As Byte, startIdx As Integer) As Integer
        '# returns either "item number" if found otherwise -1 if not found

        Dim UB As Integer
        Dim LB As Integer
        Dim i As Integer
        Dim j As Integer
        Dim tempFound As Boolean

        'default values
        UB = -1

        On Error Resume Next
        UB = UBound(ArrayToSearch)
        LB = LBound(ArrayToSearch)
        On Error GoTo 0

        ArrayByte_FindItem = -1
        For i = startIdx To UB
            If ArrayToSearch(i) = bytesToFind(0) Then
                tempFound = True
                For j = 1 To bytesToFind.Length - 1
                    If j + i > UB Then
                        tempFound = False
                        Exit For
                    End If
                    If ArrayToSearch(i + j) <> bytesToFind(j) Then
                        tempFound = False
                        Exit For
                    End If
                Next
                If tempFound Then
                    ArrayByte_FindItem = i
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Resets a font to its unloaded state: 65536 unnamed character slots, "UNKNOWN" as name, zero
    ''' resolution, and 32 as default and space character. SpaceCharInc is set to -1.
    ''' </summary>
    Private Sub AFP2DC_GetEmptyAFPfont(ByRef theAFPfont As AFPfont)
        ReDim theAFPfont.Chars(65535)
        ReDim theAFPfont.FNGoffsets(0)
        theAFPfont.CF_FileName = ""
        theAFPfont.CP_FileName = ""
        theAFPfont.CS_FileName = ""
        theAFPfont.fntFontName = "UNKNOWN"
        theAFPfont.fntTechnology = 0
        theAFPfont.TypeFaceName = ""
        theAFPfont.dpiX = 0
        theAFPfont.dpiY = 0
        theAFPfont.MaxH = 0
        theAFPfont.MaxW = 0
        theAFPfont.CharRotation = 0
        theAFPfont.DefaultCharVal = 32
        theAFPfont.SpaceCharInc = -1
        theAFPfont.SpaceCharVal = 32
        theAFPfont.ULpos = 0
        theAFPfont.ULwidth = 0
        theAFPfont.outlineHScale = 0
        theAFPfont.outlineVSize = 0
        theAFPfont.mcfOutlinePointSize = 0
        theAFPfont.dbcsSection = 0
    End Sub

    ''' <summary>
    ''' Loads the fonts listed in a map field's data into the page font array. Each font is indexed
    ''' by its position in the list and loaded from its code page and character set names with no
    ''' coded font name, so cached entries are keyed by those two names. When the field lists no
    ''' fonts, the array is cut to a single slot.
    ''' </summary>
    Private Sub AFP2DC_DoMDR(ByRef fieldData() As Byte, fieldLength As Integer,
                            ByRef AFPpageFontArray() As AFPfont,
                              afpFileName As String, openAFPfileNumber As Long, Optional ExternalResourcePaths As String = "")

        Dim CodedFonts() As String
        Dim CodedFontsCodePages() As String
        Dim CodedFontsCharSets() As String
        Dim CodedFontsSPTs() As Double

        'derived 
        Dim CodedFontsCnt As Integer
        Dim newFontID As Integer
        Dim x As Integer

        ReDim CodedFonts(0)
        ReDim CodedFontsCodePages(0)
        ReDim CodedFontsCharSets(0)
        ReDim CodedFontsSPTs(0)

        modAFP.AFP_GetMDRinfo_Bytes_GetFonts(fieldData, fieldLength, CodedFontsCodePages, CodedFontsCharSets, CodedFontsSPTs, CodedFontsCnt, newFontID)

        If CodedFontsCnt > 0 Then 'font exists in MAP - so we can create a temporary Font if it's new

            ' Grows the page font array, keeping what it holds, so index newFontID fits.
            If newFontID > AFPpageFontArray.Length - 1 Then
                ReDim Preserve AFPpageFontArray(newFontID)
            End If

            ' Stops at the shortest of the returned lists and at newFontID: with newFontID 3 and
            ' two entries per list, only slots 0 and 1 are loaded.
            For x = 0 To Math.Min(newFontID, Math.Min(CodedFontsCharSets.Length, Math.Min(CodedFontsCodePages.Length, CodedFontsSPTs.Length)) - 1)
                ' Entries without a character set name keep whatever font was already in that
                ' slot.
                If Len(CodedFontsCharSets(x)) <> 0 Then
                    AFPpageFontArray(x) = AFP2DC_GetAFPfont_FromFontName_v4(afpFileName, openAFPfileNumber, "",
                                                              CodedFontsCodePages(x), CodedFontsCharSets(x),
                                                              CodedFontsSPTs(x), ExternalResourcePaths)
                End If

            Next
        Else
            'else as we are not using MDR as much, nor as reliably, we are just using the data stream FNP call
            ReDim AFPpageFontArray(0)
        End If
    End Sub

#End Region

End Class
