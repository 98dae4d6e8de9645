Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable



    ''' <summary>
    ''' Reads the structured fields of one bar code object, starting at afpFileOffset, until the
    ''' end-object field or the end of the file. It gathers position, area, descriptor and colour
    ''' settings and draws each bar code data field into a device context created on the first data
    ''' field. It returns that context with its size, resolution and page position through the ByRef
    ''' arguments. On entry retAreaXrot is the rotation used to place the image; on exit it holds
    ''' the object's own rotation. It always returns True.
    ''' </summary>
    Public Function AFP2DC_DrawBBC_PRV(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As IntPtr, ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer, ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer, ByRef retObjNumBytes As Integer, ByVal drawDebugMarks As Boolean, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByRef retWidthTest As Integer, ByRef retHeightTest As Integer, Optional ByVal force1bit As Boolean = False, Optional ByVal testDimensionsOnly As Boolean = False) As Boolean

        Dim OBPxpos As Integer
        Dim OBPypos As Integer
        Dim OBProt As Integer
        Dim OBPyRot As Integer
        Dim OBPcontentXpos As Integer
        Dim OBPcontentYpos As Integer
        Dim OBPcontentXrot As Integer
        Dim OBPcontentYrot As Integer

        Dim OBDwidth As Integer
        Dim OBDheight As Integer
        Dim OBDresX As Integer
        Dim OBDresY As Integer

        Dim BDDresX As Integer
        Dim BDDresY As Integer
        Dim BDDwidth As Integer
        Dim BDDheight As Integer
        Dim BDDtype As Integer
        Dim BDDmodifier As Integer
        Dim BDDfontID As Integer
        Dim BDDcolor As Integer
        Dim BDDmoduleWidth As Double
        Dim BDDelementHeight As Double
        Dim BDDheightMultiplier As Integer
        Dim BDDwideNarrowRatio As Double

        Dim FontCharBoxID As Byte

        Dim bdaFlag1 As Boolean
        Dim bdaFlag2 As Boolean
        Dim bdaFlag3 As Boolean
        Dim bdaFlag4 As Boolean
        Dim bdaXoffset As Integer
        Dim bdaYoffset As Integer
        Dim bdaDataLen As Integer

        Dim fieldID As Integer
        Dim fieldLenBytesCnt As Integer

        Dim BDAareaWidth As Integer
        Dim BDAareaHeight As Integer

        Dim rotX As Double
        Dim rotY As Double

        Dim dmIsEBCDIC As Boolean
        Dim dmFlagB As Boolean
        Dim dmParam1 As Integer
        Dim dmParam2 As Integer
        Dim dmParam3 As Integer
        Dim dmParam4 As Integer
        Dim dmFlagC As Boolean
        Dim dmFlagD As Boolean
        Dim dmFlagE As Boolean
        Dim dmParam5 As Integer
        Dim dmParam6 As Integer

        ' Both outputs start from a known state, so a caller that hits the end field at once gets
        ' no context and a byte count of zero.
        retImgDC = IntPtr.Zero
        retObjNumBytes = 0
        Dim initialFileOffset As Long
        initialFileOffset = afpFileOffset

        Dim ImgTxtCnt As Integer = 0
        Dim bdaData(0) As Byte
        Dim ItmTxt As String = ""
        Dim ImgTxt(0) As String
        Dim MaxSpaceBetween2d As Integer = 7000000
        Dim MaxSpaceBetween2dY As Integer = 10000
        Dim myOBPdata() As Byte
        ' Two-entry palette: index 0 is the white background and index 1 is the bar colour. Index
        ' 1 is later replaced by the bar code data descriptor's colour, and it is the colour
        ' passed to every draw routine.
        Dim myColorCodeArray(1) As Integer
        myColorCodeArray(0) = ColorTranslator.ToOle(Color.White)
        myColorCodeArray(1) = ColorTranslator.ToOle(Color.Black)

        Dim isDCcreated As Boolean
        isDCcreated = False

        Dim tempSplxWidth As Double
        Dim tempSplxHeight As Double

        ' Each pass reads one field header and handles only the IDs listed below. Any other field
        ' is skipped by the length added at the foot of the loop, and that length is also summed
        ' into retObjNumBytes.
        While afpFileOffset <= afpFileSize
            modAFP.AFPfile_ReadField("", afpFileOffset, fieldID, fieldLenBytesCnt, afpFileNumber)

            Select Case fieldID

                Case &HD3A9EB 'end bar code object
                    Exit While

                Case &HD3AC6B 'object area position
                    ReDim myOBPdata(0 To fieldLenBytesCnt - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, myOBPdata)
                    modAFP.AFP_GetOBPinfo_Bytes(myOBPdata, OBPxpos, OBPypos, OBProt, OBPyRot, OBPcontentXpos, OBPcontentYpos, OBPcontentXrot, OBPcontentYrot, 0)

                Case &HD3A66B 'object area descriptor
                    ReDim myOBPdata(0 To fieldLenBytesCnt - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, myOBPdata)
                    modAFP.AFP_GetOBDinfo_Bytes(myOBPdata, fieldLenBytesCnt, OBDwidth, OBDheight, OBDresX, OBDresY, 0, -1)

                    ' A width or height of 0 or 65535 means the object gives no size, so the page
                    ' size is used instead.
                    If OBDwidth = 0 Or OBDwidth = 65535 Then OBDwidth = pgWidth
                    If OBDheight = 0 Or OBDheight = 65535 Then OBDheight = pgHeight

                Case &HD3A6EB 'bar code data descriptor
                    ReDim myOBPdata(0 To fieldLenBytesCnt - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, myOBPdata)
                    ' The resolution, size, type and module settings read here feed both the
                    ' scaling and the choice of draw routine in the data field branch, so this
                    ' field must come before the data field to take effect.
                    modAFP.AFP_GetBDDinfo_Bytes(myOBPdata, fieldLenBytesCnt, BDDresX, BDDresY, BDDwidth, BDDheight, BDDtype, BDDmodifier, BDDfontID, BDDcolor, BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio)

                    'note from docu " Bar Code image color 1; typically the image color is black (value 1 "
                    myColorCodeArray(1) = modAFP.AFP_ColorCode2ColorRGB(BDDcolor, 0, 0, 0)

                Case &HD3ABEB 'process map bar code object, defines specific PSEUDO-font for a specific 1D barcode
                    ReDim myOBPdata(0 To fieldLenBytesCnt - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, myOBPdata)
                    modAFP.AFP_GetMBCinfo_Bytes(myOBPdata, fieldLenBytesCnt, FontCharBoxID)

                Case &HD3EEEB 'bar code data

                    ReDim myOBPdata(0 To fieldLenBytesCnt - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, myOBPdata)
                    modAFP.AFP_GetBDAinfo_Bytes(myOBPdata, fieldLenBytesCnt, BDDtype, bdaFlag1, bdaFlag2, bdaFlag3, bdaFlag4, bdaXoffset, bdaYoffset, bdaData, bdaDataLen)

                    ' With no bar code width of its own, the area falls back to the object area.
                    ' The X offset is first rescaled into object-area units, for example 300 at
                    ' 1440 dpi becomes 300 * 240 / 1440 = 50 at 240 dpi. The same is then done for
                    ' height.
                    If BDDwidth = 0 Or BDDwidth = 65535 Then
                        bdaXoffset = bdaXoffset * OBDresX / BDDresX
                        BDDwidth = OBDwidth
                        BDDresX = OBDresX
                    End If
                    If BDDheight = 0 Or BDDheight = 65535 Then
                        bdaYoffset = bdaYoffset * OBDresY / BDDresY
                        BDDheight = OBDheight
                        BDDresY = OBDresY
                    End If

                    ' The raw data bytes become a string; each data field adds one entry to
                    ' ImgTxt, which grows by one slot at a time.
                    ItmTxt = ArrayB_GetString(bdaData, 0, bdaDataLen)
                    ReDim Preserve ImgTxt(ImgTxtCnt)
                    ImgTxt(ImgTxtCnt) = ItmTxt
                    ImgTxtCnt = ImgTxtCnt + 1

                    ' The context is built only on the first data field. Later data fields in the
                    ' same object draw into it with the size and resolution fixed at that point.
                    If Not isDCcreated Then
                        If pgWidth <> 0 Then
                            Dim origWidth As Integer = BDDwidth
                            Dim maxRes As Integer = 200
                            If BDDtype = 28 Then
                                maxRes = 200
                            Else
                                maxRes = 200
                            End If
                            ' When X resolution exceeds 200 dpi, size, both resolutions and both
                            ' offsets are all divided by the same factor taken from X. For
                            ' example, at 1440 dpi the factor is 7.2, so a width of 2880 becomes
                            ' 400 and the resolution becomes 200. This step is skipped when
                            ' pgWidth is 0.
                            If BDDresX > maxRes Then
                                Dim scaleFactor As Double = BDDresX / maxRes
                                BDDwidth = BDDwidth / scaleFactor
                                BDDheight = BDDheight / scaleFactor
                                BDDresX = BDDresX / scaleFactor
                                BDDresY = BDDresY / scaleFactor
                                bdaXoffset = bdaXoffset / scaleFactor
                                bdaYoffset = bdaYoffset / scaleFactor
                            End If
                        End If
                        ' In dimension-test mode no context is made, so retImgDC stays IntPtr.Zero
                        ' while the draw routines below are still called.
                        If Not testDimensionsOnly Then
                            ' A 1-bit context with the two-colour palette is used only when
                            ' force1bit is set and debug marks are off. Debug marks always take
                            ' the 24-bit path with a white fill.
                            If force1bit AndAlso Not drawDebugMarks Then
                                retImgDC = hDC_Create_WithColorTable(BDDwidth, BDDheight, 1, myColorCodeArray, RGB(255, 255, 255))
                            Else
                                retImgDC = hDC_Create(BDDwidth, BDDheight, 24, RGB(255, 255, 255), True)
                            End If
                        End If
                        isDCcreated = True
                    End If

                    ' Every type except 28 is converted from EBCDIC here. Type 28 is converted
                    ' further down, and only when its own special-function flag says the data is
                    ' EBCDIC.
                    If BDDtype <> 28 Then ItmTxt = modAFP.AFP_ebcdic2ascii_String(ItmTxt)

                    ' The bar code type chooses the draw routine. BDAareaWidth and BDAareaHeight
                    ' are handed to each call and are not set anywhere else in this method, so the
                    ' area size returned at the end comes from these calls.
                    Select Case BDDtype
                        Case 1
                            AFP2DC_DrawBBC_Code39(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 2
                            AFP2DC_DrawBBC_MSI(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 3
                            AFP2DC_DrawBBC_UPCA(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 5
                            AFP2DC_DrawBBC_UPCE(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 6
                            AFP2DC_DrawBBC_UPC2(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 7
                            AFP2DC_DrawBBC_UPC5(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 8
                            AFP2DC_DrawBBC_EAN8(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 9
                            AFP2DC_DrawBBC_EAN13(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 10
                            AFP2DC_DrawBBC_2of5ind(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 11
                            AFP2DC_DrawBBC_2of5mat(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 12
                            AFP2DC_DrawBBC_2of5int(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 13
                            AFP2DC_DrawBBC_Codabar(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 17
                            AFP2DC_DrawBBC_Code128(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 22
                            AFP2DC_DrawBBC_EAN2(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 23
                            AFP2DC_DrawBBC_EAN5(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 24
                            AFP2DC_DrawBBC_Postnet(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 26
                            AFP2DC_DrawBBC_RM4SCC(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 33
                            AFP2DC_DrawBBC_Code93(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 34
                            AFP2DC_DrawBBC_OneCodeIMB(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, drawDebugMarks)
                        Case 27
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, False)
                        Case 28
                            Dim dmSymbolSize As New Size
                            ' The special-function bytes of the same data field give the EBCDIC
                            ' flag, the symbol size and further settings. Only the symbol size and
                            ' the first parameter are passed on.
                            modAFP.AFP_GetBDAinfo_SpecialFunctions_DataMatrix(myOBPdata, fieldLenBytesCnt, dmIsEBCDIC, dmFlagB, dmSymbolSize, dmParam1, dmParam2, dmParam3, dmParam4, dmFlagC, dmFlagD, dmFlagE, dmParam5, dmParam6)
                            If dmIsEBCDIC Then ItmTxt = modAFP.AFP_ebcdic2ascii_String(ItmTxt)
                            ' The drawable size is reduced by the data offsets. The last argument
                            ' is True when pgWidth is 0 or only dimensions are wanted.
                            AFP2DC_DrawBBC_DataMatrix_DLL(retImgDC, ItmTxt, BDDwidth - bdaXoffset, BDDheight - bdaYoffset, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, True, dmSymbolSize, dmParam1, pgWidth = 0 Or testDimensionsOnly)
                        Case 29
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, True)
                        Case 30
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, True)
                        Case 31
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, False)
                        Case 32
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, True)
                        Case 35
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, False)
                        Case 36
                            AFP2DC_DrawBBC_Unsupported(retImgDC, ItmTxt, BDDwidth, BDDheight, BDDresX, BDDresY, myColorCodeArray(1), BDDmoduleWidth, BDDelementHeight, BDDheightMultiplier, BDDwideNarrowRatio, BDDmodifier, 0, 0, BDAareaWidth, BDAareaHeight, False)
                    End Select

            End Select

            ' Moves past the field just handled, whether or not its ID was recognised.
            afpFileOffset = afpFileOffset + fieldLenBytesCnt
            retObjNumBytes = retObjNumBytes + fieldLenBytesCnt
        End While


        retWidthTest = bdaXoffset + BDAareaWidth + 1
        retHeightTest = bdaYoffset + BDAareaHeight + 1


        retImgDCwidth = BDDwidth
        retImgDCheight = BDDheight
        retImgDCdpiX = BDDresX
        retImgDCdpiY = BDDresY
        retImgXpos = OBPxpos
        retImgYpos = OBPypos

        ' Placement uses the rotation the caller passed in. Offsets are scaled from bar code units
        ' back to object-area units; for example, at rotation 0, an X position of 1000 with offset
        ' 50, 240 dpi area and 200 dpi bar code gives 1000 + CInt(50 * 240 / 200) = 1060.
        Select Case retAreaXrot
            Case 0
                ' Unrotated: both offsets are added along their own axes.
                retImgXpos = OBPxpos + CInt(bdaXoffset * OBDresX / BDDresX)
                retImgYpos = OBPypos + CInt(bdaYoffset * OBDresY / BDDresY)
            Case 90
                ' At 90 degrees the Y offset moves the image left and the X offset moves it down.
                retImgXpos = OBPxpos - CInt(bdaYoffset * OBDresX / BDDresX)
                retImgYpos = OBPypos + CInt(bdaXoffset * OBDresX / BDDresX)
                retImgYpos = retImgYpos
            Case 180
                ' At 180 degrees both offsets are subtracted.
                retImgXpos = OBPxpos - CInt(bdaXoffset * OBDresX / BDDresX)
                retImgYpos = OBPypos - CInt(bdaYoffset * OBDresY / BDDresY)
                retImgYpos = retImgYpos
            Case 270
                ' At 270 degrees the Y offset moves right, the X offset moves up, and the area
                ' height is added to the Y position.
                retImgXpos = OBPxpos + CInt(bdaYoffset * OBDresX / BDDresX)
                retImgYpos = OBPypos - CInt(bdaXoffset * OBDresX / BDDresX) + BDAareaHeight
        End Select

        ' The returned width and height are the drawn area size, replacing the descriptor size set
        ' just above.
        retImgDCwidth = BDAareaWidth
        retImgDCheight = BDAareaHeight

        retWidthTest = BDAareaWidth
        retHeightTest = BDAareaHeight

        ' From here retAreaXrot reports the rotation read from the object area position field, not
        ' the value supplied on entry.
        retAreaXrot = OBProt

        If retAreaXrot <> 0 Then
            Rotation_RotatePointAroundPoint(retImgXpos, retImgYpos, OBProt, rotX, rotY, 0, 0, True)
            rotX = rotX
        End If

        ' Leaving through the end-object case skips the advance inside the loop, so that field's
        ' length is added here.
        afpFileOffset = afpFileOffset + fieldLenBytesCnt 'setup file offset for return prevent end endList error.
        Return True
    End Function
    ''' <summary>
    ''' Returns the error-correction codeword count for an ECC 200 symbol size. The size is given as
    ''' "columnsxrows", for example "16x16" gives 12 and "32x8" gives 11. The key must match one
    ''' entry exactly; rectangular sizes are listed only with the larger number first. Any other
    ''' string reaches the end without a Return, so the function yields the Long default of 0.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetECCcodeWordCount(ByVal boxSize As String) As Long

        Select Case boxSize
            Case "10x10"
                Return 5

            Case "12x12"
                Return 7

            Case "14x14"
                Return 10

            Case "16x16"
                Return 12

            Case "18x18"
                Return 14

            Case "20x20"
                Return 18

            Case "22x22"
                Return 20

            Case "24x24"
                Return 24

            Case "26x26"
                Return 28

            Case "32x32"
                Return 36

            Case "36x36"
                Return 42

            Case "40x40"
                Return 48

            Case "44x44"
                Return 56

            Case "48x48"
                Return 68

            Case "52x52"
                Return 84

            Case "64x64"
                Return 112

            Case "72x72"
                Return 144

            Case "80x80"
                Return 192

            Case "88x88"
                Return 224

            Case "96x96"
                Return 272

            Case "104x104"
                Return 336

            Case "120x120"
                Return 408

            Case "132x132"
                Return 496

            Case "144x144"
                Return 620

            Case "18x8"
                Return 7

            Case "32x8"
                Return 11

            Case "26x12"
                Return 14

            Case "36x12"
                Return 18

            Case "36x16"
                Return 24

            Case "48x16"
                Return 28

        End Select
    End Function
    ''' <summary>
    ''' Encodes inputString as Data Matrix ECC 200 codewords, and returns them as a string with one
    ''' character per codeword. It uses ASCII mode with digit pairing, upper shift for single high
    ''' characters, and a Base 256 latch for runs of four or more high characters. The result is
    ''' then padded to the data capacity of boxSize, and the padding and Base 256 bytes are
    ''' randomised. boxSize is ByRef: when empty, it is filled with the size chosen from the
    ''' codeword count.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_StringToCodeWords(ByVal inputString As String, ByRef boxSize As String) As String

        ' Codewords are kept as decimal text, so only entries written as the literal "231" can be
        ' seen as a latch later on. Values stored through Str carry a leading space, so a data
        ' byte equal to 231 never matches.
        Dim cw(0 To 60000) As String
        Dim cwCnt As Integer
        Dim strLen As Integer

        strLen = Len(inputString)
        cwCnt = 0

        Dim ch As String
        Dim chCode As Integer
        Dim nextCh As String
        Dim nextChCode As Integer
        Dim singleValue As Integer
        Dim pairValue As Integer
        Dim cwRunLength As Integer
        Dim encMode As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim CwValue As String = ""

        Dim padCodeWordCount As Integer
        Dim GR2stcwNo As Integer
        Dim DataCodeWordCount As Integer
        Dim randomValue As Integer
        Dim charValue As Integer
        Dim runLen1 As Integer
        Dim runLen2 As Integer
        Dim runTotal As Integer

        'Each character is coded as its value plus 1, two digits in a row are coded in one code word.
        For i = 1 To strLen
            ' The loop counter is moved forward inside the body to consume paired digits and whole
            ' Base 256 runs.
            ch = Mid(inputString, i, 1)
            chCode = Asc(ch)
            If encMode = 0 Then
                ' A digit followed by another digit is stored as one codeword: the two-digit
                ' number plus 130, for example "42" gives 172. The check i < strLen makes sure a
                ' next character exists.
                If chCode > 47 And chCode < 58 And i < strLen Then
                    nextCh = Mid(inputString, i + 1, 1)
                    nextChCode = Asc(nextCh)
                    If nextChCode > 47 And nextChCode < 58 Then
                        pairValue = Val(ch & nextCh) + 130
                        cw(cwCnt) = Str(pairValue)
                        cwCnt = cwCnt + 1
                        i = i + 1
                    Else
                        ' A digit followed by a non-digit is stored on its own as code plus 1, for
                        ' example "7" (55) gives 56.
                        singleValue = chCode + 1
                        cw(cwCnt) = Str(singleValue)
                        cwCnt = cwCnt + 1
                    End If
                ElseIf chCode < 128 Then
                    ' Any other character below 128 is stored as code plus 1, for example "A" (65)
                    ' gives 66.
                    cw(cwCnt) = Str(chCode + 1)
                    cwCnt = cwCnt + 1
                ElseIf chCode > 127 Then
                    ' Counts how many high characters follow from position i, to choose between
                    ' Base 256 and upper shift.
                    cwRunLength = 0
                    For j = i To strLen
                        If Asc(Mid(inputString, j, 1)) > 127 Then
                            cwRunLength = cwRunLength + 1
                        Else
                            Exit For
                        End If
                    Next
                    ' Four or more high characters are written as latch 231, then a length field,
                    ' then the raw codes. Shorter runs use the upper shift below.
                    If cwRunLength >= 4 Then
                        cw(cwCnt) = "231"
                        cwCnt = cwCnt + 1
                        encMode = 5
                        ' Lengths under 250 fit in one byte. Longer runs are capped at 1555 and
                        ' split into two bytes; for example, 300 becomes 300 \ 250 + 249 = 250
                        ' followed by 300 Mod 250 = 50.
                        If cwRunLength < 250 Then
                            cw(cwCnt) = Str(cwRunLength)
                            cwCnt = cwCnt + 1
                        Else
                            If cwRunLength > 1555 Then cwRunLength = 1555
                            cw(cwCnt) = Str(cwRunLength \ 250 + 249)
                            cwCnt = cwCnt + 1
                            cw(cwCnt) = Str(cwRunLength Mod 250)
                            cwCnt = cwCnt + 1
                        End If
                        For j = i To i + cwRunLength - 1
                            cw(cwCnt) = Str(Asc(Mid(inputString, j, 1)))
                            cwCnt = cwCnt + 1
                        Next
                        encMode = 0
                        ' Jumps to the last character of the run so that Next lands on the first
                        ' character after it.
                        i = i + cwRunLength - 1
                    Else
                        ' A single high character becomes upper shift 235 followed by code minus
                        ' 127, for example 200 gives 235 then 73.
                        cw(cwCnt) = "235"
                        cwCnt = cwCnt + 1
                        cw(cwCnt) = Str(chCode - 127)
                        cwCnt = cwCnt + 1
                    End If
                End If
            End If
            If i > strLen Then Exit For
        Next


        'BOX SIZE DETERMINATION
        If boxSize = "" Then
            ' The automatic size depends only on how many codewords were produced before padding.
            boxSize = AFP2DC_DrawBBC_DataMatrix_GetAutoSize(cwCnt, 0, 0)
        End If


        'ECC 200 PADDING PROCESS
        padCodeWordCount = 0
        DataCodeWordCount = AFP2DC_DrawBBC_DataMatrix_GetDataCodeWordCount(boxSize)
        ' Free data capacity is filled with pad value 129. GR2stcwNo records the index of the
        ' second pad, because the first pad stays 129 and only later pads are randomised. For
        ' example, with 3 codewords and capacity 8, pads fill indexes 3 to 7 and GR2stcwNo is 4.
        If cwCnt < DataCodeWordCount Then
            For i = 1 To DataCodeWordCount - cwCnt
                cw(cwCnt) = "129"
                If i = 2 Then GR2stcwNo = cwCnt
                cwCnt = cwCnt + 1
                padCodeWordCount = padCodeWordCount + 1
            Next
        End If


        'generate prepad 2 value if needed
        If GR2stcwNo <> 0 And padCodeWordCount >= 2 Then
            For i = 1 To padCodeWordCount - 1
                ' i + GR2stcwNo is the 1-based position p of the pad. The pad becomes 129 + (149 *
                ' p Mod 253 + 1), wrapped above 254. For example, at p = 5, 745 Mod 253 = 239,
                ' giving 129 + 240 = 369, which wraps to 115.
                randomValue = 149 * (i + GR2stcwNo) Mod 253 + 1
                charValue = Val(cw(i - 1 + GR2stcwNo)) + randomValue
                If charValue > 254 Then
                    cw(i - 1 + GR2stcwNo) = Str(charValue - 254)
                Else
                    cw(i - 1 + GR2stcwNo) = Str(charValue)
                End If
            Next
        End If


        ' Randomising Base 256 runs comes after padding; it only touches the positions that follow
        ' each literal "231" latch.
        For i = 0 To cwCnt
            If cw(i) = "231" Then
                ' Rebuilds the run length written during encoding and counts its length bytes in
                ' runTotal. For example, 250 then 50 gives (250 - 249) * 250 + 50 = 300, plus 2
                ' length bytes = 302.
                runLen1 = Val(cw(i + 1))
                If runLen1 > 249 Then
                    runLen2 = Val(cw(i + 2))
                    runTotal = (runLen1 - 249) * 250 + runLen2
                    runTotal = runTotal + 2
                Else
                    runTotal = runLen1
                    runTotal = runTotal + 1
                End If

                For k = i + 1 To i + runTotal
                    ' Each byte at 0-based index k is offset by 149 * (k + 1) Mod 255 + 1 and
                    ' wrapped to 0..255. For example, at k = 1 a value of 5 gets 298 Mod 255 + 1 =
                    ' 44, giving 49. Trim removes the space that Str adds.
                    randomValue = 149 * (k + 1) Mod 255 + 1
                    charValue = Val(cw(k)) + randomValue
                    If charValue > 255 Then
                        cw(k) = Trim(Str(charValue - 256))
                    Else
                        cw(k) = Trim(Str(charValue))
                    End If
                Next
                ' Skips the bytes just randomised so they are not tested again for a latch value.
                i = i + runTotal
            End If
        Next


        'convert to text string
        '------------------------- Convert the code Word array back into a string.
        For i = 1 To cwCnt
            ' Val drops the leading space that Str adds, and Chr turns each codeword value into
            ' one character. The result is cwCnt characters long.
            CwValue = CwValue & Chr(Val(cw(i - 1)))
        Next

        AFP2DC_DrawBBC_DataMatrix_StringToCodeWords = CwValue
    End Function

End Class
