Option Strict Off
Option Explicit On

Imports System.IO


Partial Friend Class clsConvert_AFP2DC : Implements IDisposable

    '==================================================================================================================
    Private Function AFP2DC_DoBPT(imageDC As IntPtr, pgWidth As Integer, pgHeight As Integer, afpFileNumber As Long, ByRef afpFileOffset As Long, afpFileSize As Long _
                                  , ByRef mcfAFPfontArray() As AFPfont, PageDPIx As Integer, PageDPIy As Integer, imageDPIx As Integer, imageDPIy As Integer, mmapSupressionID As Integer, lndOffsetIL As Integer, lndOffsetBL As Integer _
                                  , lndOrientIL As Integer, lndOrientBL As Integer) As Boolean
        '==================================================================================================================
        ' @-DESC:
        '   A Begin Presentation Text Object is used to create presentable, line-by-line text. Text lines are first constructed
        '   in presentation space with a text-orientation that is parallel to the presentation page X or Y axes. Line, character,
        '   and variable spacing properties are established at the Begin Text Object command. Information needed to place the text
        '   object on the page is provided by other commands. A Begin Presentation Text Object must be paired with an End Presentation
        '   Text Object in a presentation text data object. One or more script data can be nested between the Begin Presentation Text Object
        '   and End Presentation Text Object.
        ' 
        ' @-NOTE:
        '   BPT      EBCDIC      ASCII
        '   hex      Character   Character
        '  --------------------------------------
        '   11       DC1         DC1



        'Clear the AFP2DC text state structure
        AFP2DC_ClearTextState(AFP2DC_CurrTextState)

        'Copy LineNord object LND offset and direcion values - these values should not change for this BPT
        AFP2DC_CurrTextState.LND_OffsetIL = lndOffsetIL : lndOffsetIL = 0
        ' The LND offsets and orientations are copied into the text state, which ClearTextState
        ' has just reset. The parameter copies of the two offsets are set to zero, so the DBR and
        ' DIR draw calls below get zero offsets, and the LND offsets reach drawing only through
        ' AFP2DC_CurrTextState.
        AFP2DC_CurrTextState.LND_OffsetBL = lndOffsetBL : lndOffsetBL = 0
        AFP2DC_CurrTextState.LND_OrientIL = lndOrientIL
        AFP2DC_CurrTextState.LND_OrientBL = lndOrientBL

        'Loop through all subcommands - starting with the BPT header 
        Dim origFileOffset As Long = afpFileOffset

        'Get font array-based upper bound idx value 
        Dim objArrayId As Integer = ArrayAFPfont_GetUBound(mcfAFPfontArray)

        'Declare text tempvars
        Dim colorR As Integer, colorG As Integer, colorB As Integer
        ' These temporaries are declared outside the field loop. TRN_Byte, TRN_Length, rule sizes
        ' and tempAFPfont keep their values from one subcommand to the next, and across PTX
        ' fields, until this BPT ends.
        Dim varColorSpec As String = ""
        Dim TRN_Byte(0) As Byte, TRN_Length As Integer
        Dim rpsRepeatLength As Integer
        Dim ruleWidth As Integer
        ' tempAFPfont holds the font chosen by the last SCFL (&HF0) in this BPT. Each text draw
        ' uses it, and it is then written back to its slot in mcfAFPfontArray.
        Dim tempAFPfont As AFPfont

        ' This is the ratio of page units to image pixels. For example, PageDPIx 1440 and
        ' imageDPIx 300 give 4.8. A 2550-pixel page width then becomes 12240 page units, so all
        ' text positions below are kept in page units.
        Dim pageUnitsPerPixelX As Single = CSng(PageDPIx / imageDPIx)
        Dim pageUnitsPerPixelY As Single = CSng(PageDPIy / imageDPIy)
        pgWidth = CInt(pgWidth * pageUnitsPerPixelX)
        pgHeight = CInt(pgHeight * pageUnitsPerPixelY)

        ' thisLength is shared by the loop and the code after it. Once the loop exits, it still
        ' holds the length of the field that ended it, which the final offset step uses.
        Dim SF As Integer, thisLength As Integer, ruleLength As Integer

        ' The BPT fields are read one after another until the End field of this BPT is met or the
        ' offset passes the file size.
        While True
            ' Once the offset passes the end of the file there is nothing more to read, so the
            ' loop stops and the function still returns True.
            If afpFileOffset > afpFileSize Then Exit While

            'Read the field type 
            modAFP.AFPfile_ReadField("", afpFileOffset, SF, thisLength, afpFileNumber)
            ' segmentLength starts as the field's own length. For a PTX it is handed to the
            ' segmented read below, and the value left in it is what moves afpFileOffset at the
            ' end of the iteration.
            Dim segmentLength As Integer = thisLength

            'Process the correct control sequence function based on datatype and datafield contents
            If SF = &HD3A99B Then
                ' D3A99B is the End field that pairs with the BPT D3A89B (A8 becomes A9). Leaving
                ' here skips the segment step, so the offset is moved past this field after the
                ' loop instead.
                Exit While
            ElseIf SF = &HD3EE9B Then
                'Create data arrary to hold complete data object (which may be segmented)
                Dim objectData() As Byte : ReDim objectData(thisLength - 1)

                'Read all object data - including segmented object data
                Dim tmpLengthRead As Integer
                ' The PTX data may be split over several segmented fields. All of it is gathered
                ' into objectData so that control sequences can be parsed across segment
                ' boundaries.
                modAFP.AFPfile_ReadFieldData_Segmented("", afpFileOffset, objectData, thisLength, tmpLengthRead, segmentLength, afpFileNumber)

                'Loop through data object one objField at a time (one subcommand)
                Dim currOffset As Integer = 0
                If tmpLengthRead > 1 Then tmpLengthRead = tmpLengthRead
                ' Each pass parses one control sequence starting at currOffset. The sequence's
                ' FieldLength then moves currOffset on to the next one.
                While currOffset < thisLength - 1
                    'Get the position of the next subcommand
                    Dim OBJfunction As Integer, FieldLength As Integer, ExtensionFlag As Boolean
                    ' OBJfunction is the control sequence function code. FieldLength is the number
                    ' of bytes to skip. ExtensionFlag chooses, in Case Else, between raw text and
                    ' a control sequence that is not handled here.
                    modAFP.AFPfield_ReadControlSequence_Bytes(objectData, currOffset, OBJfunction, FieldLength, ExtensionFlag)
                    Dim idx As Integer, idy As Integer

                    'Get the suppression flag status if it is enabled
                    Dim SupVal As Integer
                    Dim SuiVal As Integer
                    Dim tempBLdelta As Integer
                    Dim tbmIsMove As Boolean

                    ' Each Case either updates AFP2DC_CurrTextState or draws using it. Position
                    ' sequences change ILposition and BLposition, and the draw calls then read
                    ' those values, so the order of sequences in the data decides where text and
                    ' rules land.
                    Select Case OBJfunction
                        Case &HF2
                            ' Suppression is only switched on when the BSU carries a positive ID
                            ' equal to mmapSupressionID. A BSU with ID 0, or with a different ID,
                            ' leaves the current state unchanged.
                            modAFP.PTOCA_GetBSUinfo_Bytes(objectData, currOffset, SupVal)
                            If SupVal > 0 And SupVal = mmapSupressionID Then AFP2DC_CurrTextState.SupressionEnabled = True
                        Case &HF4
                            modAFP.PTOCA_GetESUinfo_Bytes(objectData, currOffset, SuiVal)
                            ' The ESU clears suppression whatever ID it carries, so nested or
                            ' mismatched suppression IDs all end at the first ESU.
                            AFP2DC_CurrTextState.SupressionEnabled = False

                        Case &HC6
                            modAFP.PTOCA_GetAMIinfo_Bytes(objectData, currOffset, SuiVal)
                            ' AMI sets an absolute inline position, replacing the current one. RMI
                            ' (&HC8) adds to it instead.
                            AFP2DC_CurrTextState.ILposition = SuiVal

                        Case &HD2
                            modAFP.PTOCA_GetAMBinfo_Bytes(objectData, currOffset, SuiVal)
                            AFP2DC_CurrTextState.BLposition = SuiVal

                        Case &HC8
                            modAFP.PTOCA_GetRMIinfo_Bytes(objectData, currOffset, SuiVal)
                            ' RMI is relative. For example, an ILposition of 500 and an RMI of 120
                            ' give 620, and a negative value moves back.
                            AFP2DC_CurrTextState.ILposition = AFP2DC_CurrTextState.ILposition + SuiVal

                        Case &HD4
                            modAFP.PTOCA_GetRMBinfo_Bytes(objectData, currOffset, SuiVal)
                            AFP2DC_CurrTextState.BLposition = AFP2DC_CurrTextState.BLposition + SuiVal

                        Case &HF6
                            modAFP.PTOCA_GetSTOinfo_Bytes(objectData, currOffset, idx, idy)

                            Dim textIL As Double, textBL As Double
                            ' STO changes the text orientation without moving the current point.
                            ' The current IL/BL position is first turned into reference-corner x,y
                            ' using the old rotations.
                            AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, textIL, textBL)

                            AFP2DC_CurrTextState.ILRotation = idx
                            AFP2DC_CurrTextState.BLrotation = idy

                            ' The same x,y point is converted back into IL/BL using the new
                            ' rotations. The text position stays at the same physical spot on the
                            ' page, now expressed in the new axes.
                            AFP2DC_GetIBfromXY(textIL, textBL, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)

                        Case &HC0
                            modAFP.PTOCA_GetSIMinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.ILmargin)

                        Case &HD0
                            modAFP.PTOCA_GetSBIinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.BLincrement)

                        Case &HD8
                            ' This starts a new line. The baseline moves down by BLincrement and
                            ' the inline position returns to ILmargin. For example, BLposition
                            ' 1000 with an increment of 240 becomes 1240, and ILposition goes back
                            ' to the SIM margin.
                            AFP2DC_CurrTextState.BLposition = AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.BLincrement
                            AFP2DC_CurrTextState.ILposition = AFP2DC_CurrTextState.ILmargin

                        Case &HE6
                            ' DBR draws a baseline-direction rule of ruleLength by ruleWidth at
                            ' the current position, in the current colour. It is skipped while
                            ' suppression is on, but the sequence is still parsed so that
                            ' currOffset advances.
                            modAFP.PTOCA_GetDBRinfo_Bytes(objectData, currOffset, ruleLength, ruleWidth)

                            If Not AFP2DC_CurrTextState.SupressionEnabled Then
                                AFP2DC_DoBPT_DrawDBR(imageDC, pgWidth, pgHeight, CInt(AFP2DC_CurrTextState.ILposition), CInt(AFP2DC_CurrTextState.BLposition), AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ruleLength, ruleWidth, AFP2DC_CurrTextState.ColorRGB, pageUnitsPerPixelX, pageUnitsPerPixelY, lndOffsetIL, lndOffsetBL)
                            End If

                        Case &HE4
                            modAFP.PTOCA_GetDIRinfo_Bytes(objectData, currOffset, ruleLength, ruleWidth)

                            If Not AFP2DC_CurrTextState.SupressionEnabled Then
                                AFP2DC_DoBPT_DrawDIR(imageDC, pgWidth, pgHeight, CInt(AFP2DC_CurrTextState.ILposition), CInt(AFP2DC_CurrTextState.BLposition), AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ruleLength, ruleWidth, AFP2DC_CurrTextState.ColorRGB, pageUnitsPerPixelX, pageUnitsPerPixelY, lndOffsetIL, lndOffsetBL)
                            End If

                        Case &HDA
                            ' TRN carries text bytes. They are drawn with the current font, and
                            ' the array slot is only updated when FontNumber is inside 0 to
                            ' objArrayId, so a bad font number cannot index past the array.
                            modAFP.PTOCA_GetTRNinfo_Bytes(objectData, currOffset, TRN_Byte, TRN_Length)

                            AFP2DC_DoBPT_DrawText(imageDC, TRN_Byte, TRN_Length, tempAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, TRN_Length)
                            If AFP2DC_CurrTextState.FontNumber >= 0 AndAlso AFP2DC_CurrTextState.FontNumber <= objArrayId Then
                                mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber) = tempAFPfont
                            End If

                        Case &HEE
                            modAFP.PTOCA_GetRPSinfo_Bytes(objectData, currOffset, TRN_Byte, TRN_Length, rpsRepeatLength)

                            ' RPS passes rpsRepeatLength as the last argument in place of
                            ' TRN_Length. The font is not written back to the array here, unlike
                            ' the TRN path.
                            AFP2DC_DoBPT_DrawText(imageDC, TRN_Byte, TRN_Length, tempAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, rpsRepeatLength)

                        Case &HC2
                            modAFP.PTOCA_GetSIAinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.CharIncAdjust)

                        Case &H74
                            modAFP.PTOCA_GetSTCinfo_Bytes(objectData, currOffset, colorR, colorG, colorB, varColorSpec)
                            ' The spot colour name BROWN is replaced by the file state's
                            ' colorForSpot, which the caller can override. An unknown or empty
                            ' colour name falls back to the fixed RGB 100,125,100 on the next
                            ' line.
                            If varColorSpec = "BROWN" Then colorR = AFP2DC_CurrFileState.colorForSpot.R : colorG = AFP2DC_CurrFileState.colorForSpot.G : colorB = AFP2DC_CurrFileState.colorForSpot.B
                            If varColorSpec = "UNKNOWN" Or varColorSpec = "" Then colorR = 100 : colorG = 125 : colorB = 100
                            ' RGB builds the same integer colour format as ColorTranslator.ToOle
                            ' used in ClearTextState, so ColorRGB can be passed straight to the
                            ' rule and text drawers.
                            AFP2DC_CurrTextState.ColorRGB = RGB(colorR, colorG, colorB)

                        Case &H80
                            Dim colormodel As Byte, byteSpec1 As Integer, byteSpec2 As Integer, byteSpec3 As Integer, byteSpec4 As Integer
                            modAFP.PTOCA_GetSECinfo_Bytes(objectData, currOffset, colorR, colorG, colorB, colormodel, byteSpec1, byteSpec2, byteSpec3, byteSpec4)
                            ' SEC gives colour-model and component bytes as well, but only the RGB
                            ' values it returns are used for the text colour.
                            AFP2DC_CurrTextState.ColorRGB = RGB(colorR, colorG, colorB)

                        Case &H72
                            modAFP.PTOCA_GetOVSinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.OS_CharVal, AFP2DC_CurrTextState.OS_Enabled, AFP2DC_CurrTextState.OS_BypassRMI, AFP2DC_CurrTextState.OS_BypassAMI, AFP2DC_CurrTextState.OS_BypassSpace)

                        Case &H76
                            modAFP.PTOCA_GetUSCinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.UL_BypassRMI, AFP2DC_CurrTextState.UL_BypassAMI, AFP2DC_CurrTextState.UL_BypassSpace)

                        Case &HC4
                            modAFP.PTOCA_GetSVIinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.VarSpaceInc)

                        Case &HF0
                            modAFP.PTOCA_GetSCFLinfo_Bytes(objectData, currOffset, AFP2DC_CurrTextState.FontNumber)

                            'Reset Current Font variable
                            If AFP2DC_CurrTextState.FontNumber >= 0 AndAlso AFP2DC_CurrTextState.FontNumber <= objArrayId Then
                                ' SCFL picks the active font from the array by local ID. An ID
                                ' outside the array bounds gives an empty font instead, so later
                                ' text is drawn with that empty font rather than failing.
                                tempAFPfont = mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber)
                            Else
                                AFP2DC_GetEmptyAFPfont(tempAFPfont)
                            End If

                        ' &HF8 and &H2B are matched only so that they skip the raw-text handling
                        ' in Case Else. Nothing is done with them beyond advancing by their
                        ' length.
                        Case &HF8

                        Case &H2B

                        Case &H78
                            modAFP.PTOCA_GetTBMinfo_Bytes(objectData, currOffset, tempBLdelta, tbmIsMove)
                            ' TBM with no move resets the temporary baseline offset to 0. With a
                            ' move, the delta is added, so successive moves accumulate. For
                            ' example, +30 then -10 gives 20.
                            If tbmIsMove = False Then
                                AFP2DC_CurrTextState.tempBLoffset = 0
                            Else
                                AFP2DC_CurrTextState.tempBLoffset = AFP2DC_CurrTextState.tempBLoffset + tempBLdelta
                            End If


                        ' Any other function code lands here. With the extension flag clear, the
                        ' bytes from currOffset are taken as raw text. With it set, the sequence
                        ' is skipped by its FieldLength.
                        Case Else
                            'The either TLE or TRN
                            'Then the start of a raw byte datastream inside the BTP
                            If ExtensionFlag = False Then
                                'All subsequent bytes until the '2B D3' end of TLE/TRN OR next TLE/TRN are datastream

                                'Look for the next 2B D3 to end the loop
                                Dim idxe As Integer = 1, foundFirstPctBytes2 As Integer = -1
                                ' The scan looks from the byte after currOffset for the 2B D3
                                ' pair. idxe counts the text bytes before it. For example, with
                                ' text at 10 to 12 and 2B D3 at 13, idxe ends at 3.
                                For idx = (currOffset + 1) To (thisLength - 1 - 1)
                                    If objectData(idx) = &H2B Then
                                        If objectData(idx + 1) = &HD3 Then
                                            foundFirstPctBytes2 = idx
                                            Exit For
                                        End If
                                    End If
                                    idxe = idxe + 1
                                Next idx
                                ' Without a 2B D3 pair the text runs to the end of the data, and
                                ' one more byte is counted. For example, with thisLength 20 and
                                ' currOffset 10, the eight scanned bytes give 9, plus 1 gives 10,
                                ' which is bytes 10 to 19.
                                If foundFirstPctBytes2 = -1 Then idxe = idxe + 1

                                ReDim TRN_Byte(idxe - 1)
                                Array.Copy(objectData, currOffset, TRN_Byte, 0, TRN_Byte.Length)
                                TRN_Length = TRN_Byte.Length

                                AFP2DC_DoBPT_DrawText(imageDC, TRN_Byte, TRN_Length, tempAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, TRN_Length)
                                If AFP2DC_CurrTextState.FontNumber >= 0 AndAlso AFP2DC_CurrTextState.FontNumber <= objArrayId Then
                                    mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber) = tempAFPfont
                                End If

                                ' FieldLength is set to the raw text's length, so the step below
                                ' lands exactly on the 2B D3 that starts the next control
                                ' sequence.
                                FieldLength = idxe

                            Else
                                'The type of structured field that follows the BPT is unknown - and should be skipped

                            End If

                            Exit Select
                    End Select

                    'Increment the internal fields read ptr
                    currOffset = currOffset + FieldLength
                End While
            End If

            ' The file offset steps by segmentLength rather than thisLength, so that after a
            ' segmented PTX it lands past all the segments the data was gathered from.
            afpFileOffset = afpFileOffset + segmentLength
        End While

        ' At this point the last field read is the End field of the BPT, so adding its length
        ' leaves afpFileOffset on the first field after this text object for the caller.
        afpFileOffset = afpFileOffset + thisLength

        Return True
    End Function

    ''' <summary>
    ''' This only forwards to modAFP.AFPcoordinate_GetXYfromIB. DoBPT calls it together with
    ''' AFP2DC_GetIBfromXY around a rotation change.
    ''' </summary>
    Public Sub AFP2DC_GetXYfromIB(coordinateIL As Double, coordinateBL As Double, RotationIL As Integer, RotationBL As Integer, pageWidth As Integer, pageHeight As Integer, ByRef coordinateX As Double, ByRef coordinateY As Double)
        '==================================================================================================================
        '
        ' @-NOTE:
        '   Change the current text Inline (IL) and Baseline (BL) values into Reference Corner (x,y) coordinates; the
        '   reverse of AFP2DC_GetIBfromXY. The reader's AFPcoordinate_GetXYfromIB does it.
        '==================================================================================================================
        modAFP.AFPcoordinate_GetXYfromIB(coordinateIL, coordinateBL, RotationIL, RotationBL, pageWidth, pageHeight, coordinateX, coordinateY)
    End Sub

    Public Sub AFP2DC_GetIBfromXY(coordinateX As Double, coordinateY As Double, RotationIL As Integer, RotationBL As Integer, pageWidth As Integer, pageHeight As Integer, ByRef coordinateIL As Double, ByRef coordinateBL As Double)
        '==================================================================================================================
        '
        ' @-NOTE:
        '   Change the coordiantes from Reference Corner (x,y) into the current text Inline (IL) and Baseline (BL) values.
        '   This is only done when a BL/IL position is updated; so the value can be reused when needed - sig performance improvements.
        '==================================================================================================================
        Select Case RotationIL
            ' For inline direction 0 with baseline direction 90, IL and BL equal x and y. With
            ' baseline direction 270 the baseline counts up from the bottom, so y = 100 on a page
            ' 1000 high gives BL 900.
            Case 0
                If RotationBL = 90 Then
                    coordinateIL = coordinateX
                    coordinateBL = coordinateY
                ElseIf RotationBL = 270 Then
                    coordinateIL = coordinateX
                    coordinateBL = pageHeight - coordinateY
                End If
            ' At 90 degrees the inline axis runs along y and the baseline along x. With baseline
            ' direction 180, BL is measured back from the right edge: x = 200 on a page 2000 wide
            ' gives BL 1800.
            Case 90
                If RotationBL = 180 Then
                    coordinateBL = pageWidth - coordinateX
                    coordinateIL = coordinateY
                ElseIf RotationBL = 0 Then
                    coordinateBL = coordinateX
                    coordinateIL = coordinateY
                End If
            ' At 180 degrees the inline position is measured back from the right edge. The
            ' baseline is measured either from the bottom (BL 270) or from the top (BL 90).
            Case 180
                If RotationBL = 270 Then
                    coordinateIL = pageWidth - coordinateX
                    coordinateBL = pageHeight - coordinateY
                ElseIf RotationBL = 90 Then
                    coordinateIL = pageWidth - coordinateX
                    coordinateBL = coordinateY
                End If
            ' At 270 degrees the inline position runs up from the bottom edge, IL = pageHeight -
            ' y. The baseline is x itself or its distance from the right edge. Baseline values not
            ' listed in any case leave both outputs as passed in.
            Case 270
                If RotationBL = 0 Then
                    coordinateBL = coordinateX
                    coordinateIL = pageHeight - coordinateY
                ElseIf RotationBL = 180 Then
                    coordinateBL = pageWidth - coordinateX
                    coordinateIL = pageHeight - coordinateY
                End If

            ' Any inline rotation other than 0, 90, 180 or 270 falls back to the identity mapping,
            ' so positions pass through unchanged.
            Case Else
                coordinateIL = coordinateX
                coordinateBL = coordinateY
        End Select
    End Sub

    Private Function ArrayB_GetString(ByRef byteArray() As Byte, strStartPos As Integer, strLength As Integer) As String
        ' A length of zero or less returns an empty string without touching the array. Otherwise
        ' the bytes are decoded with the system default ANSI code page, with no EBCDIC
        ' translation.
        If strLength < 1 Then Return ""

        Return Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)
    End Function

    ''' <summary>
    ''' The state is reset to defaults at the start of each BPT, so text settings never carry over
    ''' from one text object to the next. DoBPT copies the LND values in afterwards.
    ''' </summary>
    Private Sub AFP2DC_ClearTextState(ByRef currTextState As AFP2DC_PTOCAstate)
        currTextState.SupressionEnabled = False
        currTextState.tempBLoffset = 0

        'Inline Direction = left to right; Baseline Direction = bottom to top
        currTextState.ILposition = 0
        currTextState.BLposition = 0
        currTextState.ILRotation = 0
        ' Inline rotation 0 with baseline rotation 90 is the combination that AFP2DC_GetIBfromXY
        ' maps straight to x,y.
        currTextState.BLrotation = 90


        currTextState.ILmargin = 0

        ' Font number 0 is selected by default. DoBPT's tempAFPfont is not loaded from it until an
        ' SCFL arrives.
        currTextState.FontNumber = 0

        'DEFAULT COLOR IS BLACK
        currTextState.ColorRGB = ColorTranslator.ToOle(Color.Black)
        currTextState.VarSpaceInc = &HFFFF
        currTextState.CharIncAdjust = 0
        currTextState.UL_Enabled = False
        currTextState.UL_BypassRMI = False
        currTextState.UL_BypassAMI = False
        currTextState.UL_BypassSpace = False
        currTextState.OS_Enabled = False
        currTextState.OS_BypassRMI = False
        currTextState.OS_BypassAMI = False
        currTextState.OS_BypassSpace = False
        ' An OS_CharVal of -1, with OS_Enabled False, keeps overstrike off until an OVS sequence
        ' sets it.
        currTextState.OS_CharVal = -1

        'Reset the inter-BPT LND splines offset values to zero (no IL/BL offset)
        currTextState.LND_OffsetBL = 0
        currTextState.LND_OffsetIL = 0
        currTextState.LND_OrientIL = 0
        ' The LND values are reset to no offset and orientation 0/90. DoBPT then overwrites them
        ' with its parameters straight after calling this.
        currTextState.LND_OrientBL = 90
    End Sub

    'These are the two main entry points (functions) that allow external code to convert AFP objects to various image formats
    Public Function Convert_AFPtoDC(ByVal afpFileName As String, imageDC As IntPtr, ByVal afpFileOffset As Long, ByVal afpPageWidth As Integer, ByVal afpPageHeight As Integer, Optional ByVal scaleImageDPIx As Integer = 0, Optional ByVal scaleImageDPIy As Integer = 0, Optional ByVal imageOffsetX As Integer = 0, Optional ByVal imageOffsetY As Integer = 0, Optional ByVal ExternalResourcePaths As String = "", Optional pvtCurrAFPobjType As Integer = 13871279, Optional colorForSpot As Integer = -1, Optional openFileNum As Long = -1) As Boolean
        ' This forwards every argument unchanged to the DC loader, so both names behave the same.
        Return AFP2DC_GDIplus_AFPtoDC_Loader(afpFileName, imageDC, afpFileOffset, afpPageWidth, afpPageHeight, scaleImageDPIx, scaleImageDPIy, imageOffsetX, imageOffsetY, ExternalResourcePaths, pvtCurrAFPobjType, colorForSpot, openFileNum)

    End Function

    Public Function AFP2DC_GDIplus_AFPtoDC_Loader(ByVal afpFileName As String, imageDC As IntPtr, ByVal afpFileOffset As Long, ByVal afpPageWidth As Integer, ByVal afpPageHeight As Integer, Optional ByVal scaleImageDPIx As Integer = 0, Optional ByVal scaleImageDPIy As Integer = 0, Optional ByVal imageOffsetX As Integer = 0, Optional ByVal imageOffsetY As Integer = 0, Optional ByVal ExternalResourcePaths As String = "", Optional pvtCurrAFPobjType As Integer = 13871279, Optional colorForSpot As Integer = -1, Optional openFileNum As Long = -1) As Boolean
        ' The bitmap selected into the DC is copied into a GDI+ Bitmap and drawn on there. It is
        ' then painted back onto the DC at 0,0, so the DC only shows the result after the second
        ' copy.
        Dim bmhBitMap As IntPtr = modDC.hDC_GetHBitMap(imageDC)
        Dim bmpBitMap As Bitmap = Image.FromHbitmap(bmhBitMap)
        Dim boolRes As Boolean = AFP2DC_GDIplus_AFPtoDC(afpFileName, bmpBitMap, afpFileOffset, afpPageWidth, afpPageHeight, scaleImageDPIx, scaleImageDPIy, imageOffsetX, imageOffsetY, ExternalResourcePaths, pvtCurrAFPobjType, colorForSpot, openFileNum)
        modDC.hDC_DrawImageObjectScaled(imageDC, bmpBitMap, 0, 0, 0, 0, False)
        bmpBitMap.Dispose() : bmpBitMap = Nothing
        Return boolRes
    End Function

    Public Sub AFP2DC_SetAFPfileResourceArray_FromObject(objAFP As clsAFP)
        modAFP.SetFileResourceArray_FromObject(objAFP)
    End Sub

    'Creates an individual image file for each AFP page (and renames it)
    Public Function Convert_AFPtoTIF(ByVal afpFileName As String, ByVal tifFileName As String, ByRef afpAllPageOffsets As Long(), ByVal afpPgStartIdx As Integer, ByVal numPagesToConvert As Integer, Optional ByVal scaleImageDPI As Integer = 0, Optional ByVal colorForSpot As Integer = -1, Optional openFileNum As Long = -1, Optional tifEncodingType As System.Windows.Media.Imaging.TiffCompressOption = System.Windows.Media.Imaging.TiffCompressOption.Ccitt4, Optional doShading As Boolean = True) As Boolean
        ' This starts the walk at a page begin field. It is the same default that Convert_AFPtoDC
        ' and Convert_AFPtoImage use.
        Dim pvtCurrAFPobjType As Integer = 13871279

        Dim pgImage As Drawing.Image = Nothing

        ' The output file is created, or truncated, before any page is read, so a failure part-way
        ' still leaves a file holding the pages written so far.
        Dim fs As FileStream = New FileStream(tifFileName, FileMode.Create, FileAccess.ReadWrite)

        Dim i As Integer = 0

        Dim res As Boolean = True

        Try
        ' Pages are taken from afpAllPageOffsets by index, starting at afpPgStartIdx. The indices
        ' must lie within the array for the whole range requested.
        For i = afpPgStartIdx To afpPgStartIdx + numPagesToConvert - 1

            Dim pgWidth As Integer, pgHeight As Integer, pgDPIx As Integer, pgDPIy As Integer
            modAFP.AFPread_GetPageDimensions(afpFileName, afpAllPageOffsets(i), pgWidth, pgHeight, pgDPIx, pgDPIy, , , openFileNum)

            Dim bmpWidth As Integer = pgWidth
            Dim bmpHeight As Integer = pgHeight
            Dim bmpDPIx As Integer = pgDPIx
            Dim bmpDPIy As Integer = pgDPIy

            'Change the page image dimmensions if a scaling factor is required
            If scaleImageDPI > 0 AndAlso scaleImageDPI < pgDPIx AndAlso scaleImageDPI < pgDPIy Then
                bmpWidth = CInt((pgWidth * scaleImageDPI) / pgDPIx)
                bmpHeight = CInt((pgHeight * scaleImageDPI) / pgDPIy)
                bmpDPIx = scaleImageDPI
                bmpDPIy = scaleImageDPI

                pgWidth = bmpWidth
                pgHeight = bmpHeight
                pgDPIx = bmpDPIx
                pgDPIy = bmpDPIy
            End If

            Dim bmpApgImage As Bitmap
            ' The page is drawn onto a white 24-bit bitmap at the page size and resolution,
            ' possibly scaled. That resolution is passed on as the image DPI for drawing.
            bmpApgImage = New Bitmap(pgWidth, pgHeight, Imaging.PixelFormat.Format24bppRgb)
            modDC.Image_Clear(bmpApgImage, Color.White)
            bmpApgImage.SetResolution(pgDPIx, pgDPIy)

            res = AFP2DC_GDIplus_AFPtoDC(afpFileName, bmpApgImage, afpAllPageOffsets(i), pgWidth, pgHeight, pgDPIx, pgDPIy, 0, 0, "", pvtCurrAFPobjType, colorForSpot, openFileNum)
            ' A failed page stops the loop and returns False. The code after the loop still
            ' flushes the pages already saved into the TIFF.
            If res = False Then Exit For

            If tifEncodingType = System.Windows.Media.Imaging.TiffCompressOption.Ccitt3 Or tifEncodingType = System.Windows.Media.Imaging.TiffCompressOption.Ccitt4 Then
                If Not doShading Then
                    'NO SHADING HALFTONE
                    Dim tempImg As System.Drawing.Image = Nothing
                    ' For CCITT output without shading, grey values are forced to black or white
                    ' at threshold 128 before the 1-bit conversion. Otherwise shading is kept
                    ' until that later step.
                    modDC.Image_24bit_ToBlackAndWhite24bit(bmpApgImage, tempImg, 128)
                    bmpApgImage.Dispose() : bmpApgImage = tempImg
                End If
            End If

            bmpApgImage.SetResolution(pgDPIx, pgDPIy)
            ' The image makes a round trip through a WPF BitmapImage and back to a Bitmap before
            ' the final 1-bit conversion. The resolution is set again after each step.
            Dim bms As System.Windows.Media.Imaging.BitmapImage = modWPFimaging.BitmapImage_FromBitmap(bmpApgImage)
            bmpApgImage.Dispose() : bmpApgImage = modWPFimaging.BitmapImage2Bitmap(bms)

            Dim tempImgObj As System.Drawing.Image = Nothing
            modDC.Image_24bit_ToBlackAndWhite1bit(bmpApgImage, tempImgObj)
            bmpApgImage.Dispose() : bmpApgImage = tempImgObj

            Dim encoderParams As Imaging.EncoderParameters = Nothing
            Dim imgCodecInfo As Imaging.ImageCodecInfo = Nothing
            bmpApgImage.SetResolution(pgDPIx, pgDPIy)
            modDC.Image_GetTIFFCodec(1, encoderParams, imgCodecInfo, True)

            ' The first page starts the TIFF through Save with the codec parameters. Each later
            ' page is appended with SaveAdd to that same first image object, and the final Flush
            ' closes the multi-frame set.
            If i = afpPgStartIdx Then
                ' The first page is copied into its own Bitmap, so that pgImage stays the single
                ' object that all later SaveAdd calls and the final Flush go through.
                pgImage = New System.Drawing.Bitmap(bmpApgImage)
                CType(pgImage, Bitmap).SetResolution(pgDPIx, pgDPIy)
                pgImage.Save(fs, imgCodecInfo, encoderParams)
            Else
                'Append the current page to the multipage image
                pgImage.SaveAdd(bmpApgImage, encoderParams)
            End If
        Next

            If pgImage IsNot Nothing Then
                Dim flushParams As New Imaging.EncoderParameters(1)
                flushParams.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.Flush))
                pgImage.SaveAdd(flushParams)
            End If
        Finally
            ' This cleanup runs even when a page throws. The image object is disposed before the
            ' stream is flushed and closed.
            If pgImage IsNot Nothing Then pgImage.Dispose() : pgImage = Nothing
            fs.Flush() : fs.Close() : fs.Dispose()
        End Try
        Return res
    End Function

    Public Function Convert_AFPtoImage(ByVal afpFileName As String, ByVal pgImageObject As Drawing.Image, ByVal afpFileOffset As Long, ByVal afpPageWidth As Integer, ByVal afpPageHeight As Integer, Optional ByVal scaleImageDPIx As Integer = 0, Optional ByVal scaleImageDPIy As Integer = 0, Optional ByVal imageOffsetX As Integer = 0, Optional ByVal imageOffsetY As Integer = 0, Optional ByVal ExternalResourcePaths As String = "", Optional pvtCurrAFPobjType As Integer = 13871279, Optional colorForSpot As Integer = -1, Optional openFileNum As Long = -1) As Boolean
        Return AFP2DC_GDIplus_AFPtoDC(afpFileName, pgImageObject, afpFileOffset, afpPageWidth, afpPageHeight, scaleImageDPIx, scaleImageDPIy, imageOffsetX, imageOffsetY, ExternalResourcePaths, pvtCurrAFPobjType, colorForSpot, openFileNum)
    End Function

    '==================================================================================================================
    ' AFP2DC_GDIplus_AFPtoDC: draws the page or object that starts at afpFileOffset onto pgImageObject.
    '   afpPageWidth/afpPageHeight are the image's size in pixels at scaleImageDPIx/Y (0: the page's own resolution);
    '   imageOffsetX/Y move everything drawn, in pixels. pvtCurrAFPobjType is the type of the field at afpFileOffset
    '   (BPG by default). colorForSpot replaces the spot colour brown (-1 keeps it). openFileNum is an open file
    '   number of afpFileName, or -1 to open it here.
    '==================================================================================================================
    Public Function AFP2DC_GDIplus_AFPtoDC(ByVal afpFileName As String, ByVal pgImageObject As Drawing.Image, ByVal afpFileOffset As Long, ByVal afpPageWidth As Integer, ByVal afpPageHeight As Integer, Optional ByVal scaleImageDPIx As Integer = 0, Optional ByVal scaleImageDPIy As Integer = 0, Optional ByVal imageOffsetX As Integer = 0, Optional ByVal imageOffsetY As Integer = 0, Optional ByVal ExternalResourcePaths As String = "", Optional pvtCurrAFPobjType As Integer = 13871279, Optional colorForSpot As Integer = -1, Optional openFileNum As Long = -1) As Boolean
        ' Without an image, or with an offset below 1, nothing is opened and False is returned.
        ' Offsets are therefore taken to start at 1.
        If pgImageObject Is Nothing Or afpFileOffset < 1 Then Return False

        Dim afpFileNumber As Long = openFileNum
        ' A file number below 1 means the file is opened here. The same test on openFileNum later
        ' decides whether to close it, so a caller's open file is never closed.
        If afpFileNumber < 1 Then
            If Not FileNum_OpenBINARY_ReadOnly(afpFileName, afpFileNumber, 0) Then Return False
        End If
        Dim afpFileSize As Long = FileNum_GetFileSize(afpFileNumber)

        ' The file state is shared with the drawing routines. DoBPT's STC handling reads
        ' colorForSpot from it, so it must be set before any fields are drawn.
        AFP2DC_CurrFileState.afpFileName = afpFileName
        AFP2DC_CurrFileState.afpFileSize = afpFileSize
        AFP2DC_CurrFileState.afpFileNumber = afpFileNumber
        AFP2DC_CurrFileState.startFieldType = pvtCurrAFPobjType
        If colorForSpot = -1 Then
            ' With -1 the spot colour comes from modAFP.AFP_ColorCode2ColorRGB for colour code
            ' &H10. Any other value is read as an OLE colour.
            AFP2DC_CurrFileState.colorForSpot = ColorTranslator.FromOle(modAFP.AFP_ColorCode2ColorRGB(&H10, 0, 0, 0))
        Else
            AFP2DC_CurrFileState.colorForSpot = ColorTranslator.FromOle(colorForSpot)
        End If

        'Page resolution (L-units per inch) and the image resolution it is drawn at
        Dim pgWidth As Integer, pgHeight As Integer, PageDPIx As Integer, PageDPIy As Integer
        modAFP.AFPread_GetPageDimensions(afpFileName, afpFileOffset, pgWidth, pgHeight, PageDPIx, PageDPIy, , , afpFileNumber)
        ' A missing image DPI takes the page's DPI, and a missing page DPI takes the image's. For
        ' example, page 1440 with scale 0 draws at 1440. If both are 0, the function closes and
        ' returns False.
        If scaleImageDPIx < 1 Then scaleImageDPIx = PageDPIx
        If scaleImageDPIy < 1 Then scaleImageDPIy = PageDPIy
        If PageDPIx < 1 Then PageDPIx = scaleImageDPIx
        If PageDPIy < 1 Then PageDPIy = scaleImageDPIy
        If PageDPIx < 1 Or PageDPIy < 1 Then
            If openFileNum < 1 Then FileNum_Close(afpFileNumber)
            Return False
        End If

        Dim pageFontMap() As AFPfont = AFPread_PageFontMap
        AFP2DC_GDIplus_DrawFields(afpFileName, afpFileNumber, afpFileSize, pgImageObject, afpFileOffset, afpPageWidth, afpPageHeight, PageDPIx, PageDPIy, scaleImageDPIx, scaleImageDPIy, imageOffsetX, imageOffsetY, ExternalResourcePaths, pageFontMap)

        If openFileNum < 1 Then FileNum_Close(afpFileNumber)
        Return True
    End Function

    '==================================================================================================================
    ' Walks the structured fields from afpFileOffset to the end field of the one found there (a page, overlay, page
    ' segment or resource) and draws what they hold. A single data object (image, graphics, bar code, object
    ' container) found there is drawn alone. Positions are page L-units at PageDPIx/Y; the image is at imageDPIx/Y.
    '==================================================================================================================
    Private Sub AFP2DC_GDIplus_DrawFields(ByVal afpFileName As String, ByVal afpFileNumber As Long, ByVal afpFileSize As Long, ByVal pgImage As Drawing.Image, ByVal afpFileOffset As Long,
                                         ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                         ByVal imageOffsetX As Integer, ByVal imageOffsetY As Integer, ByVal ExternalResourcePaths As String, ByRef pageFontMap() As AFPfont)
        Dim sfType As Integer, sfLen As Integer
        Dim startType As Integer = -1
        Dim endType As Integer = -1
        Dim objStartOffset As Long
        Dim objBytesRead As Integer
        Dim retDC As IntPtr, retMaskDC As IntPtr
        Dim dcWidth As Integer, dcHeight As Integer, dcDPIx As Integer, dcDPIy As Integer
        Dim objXpos As Integer, objYpos As Integer, objXrot As Integer, transColor As Integer
        Dim bbcBytesRead As Long
        Dim resName As String = "", resFile As String = ""
        Dim resOffset As Long
        Dim posX As Integer, posY As Integer, posRot As Integer

        Do While afpFileOffset <= afpFileSize - 7
            modAFP.AFPfile_ReadField("", afpFileOffset, sfType, sfLen, afpFileNumber, False)
            ' A zero or negative length cannot advance the offset, so the walk stops there to
            ' avoid looping forever.
            If sfLen < 1 Then Exit Do
            If startType = -1 Then
                ' the field found first sets where the walk ends: its End field (D3A8xx -> D3A9xx)
                startType = sfType
                ' The End field is found by changing the middle byte to A9. For example, BPG
                ' D3A8AF gives D3A9AF. The walk then covers exactly the object that starts at the
                ' given offset.
                endType = (sfType And &HFF00FF) Or &HA900
            ElseIf sfType = endType Then
                Exit Do
            End If
            ' The start offset and read count are reset for each field, so the advance rule after
            ' the Select can tell whether a drawer moved the offset itself.
            objStartOffset = afpFileOffset
            objBytesRead = 0
            retDC = IntPtr.Zero : retMaskDC = IntPtr.Zero

            Select Case sfType
                Case &HD3AB8A, &HD3B18A 'MCF
                    Dim mcfData(sfLen - 1) As Byte
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, mcfData)
                    AFP2DC_DoMCF(mcfData, sfLen, pageFontMap, afpFileName, afpFileNumber, ExternalResourcePaths)
                Case &HD3ABC3 'MDR
                    Dim mdrData(sfLen - 1) As Byte
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, mdrData)
                    AFP2DC_DoMDR(mdrData, sfLen, pageFontMap, afpFileName, afpFileNumber, ExternalResourcePaths)
                Case &HD3A89B 'BPT: text, read up to and past its EPT
                    ' The LND offsets are passed as 0 and the orientations as 0/90, which match
                    ' the defaults in AFP2DC_ClearTextState.
                    AFP2DC_GDIplus_DoBPT(pgImage, pgWidth, pgHeight, afpFileNumber, afpFileOffset, afpFileSize, pageFontMap, PageDPIx, PageDPIy, imageDPIx, imageDPIy, 0, 0, 0, 0, 90)
                Case &HD3A87B 'BII: IM image, read up to and past its EII
                    AFP2DC_GDIplus_DoBII(afpFileName, pgImage, afpFileNumber, afpFileOffset, sfType, afpFileSize, PageDPIx, PageDPIy, imageDPIx, imageDPIy, objBytesRead, imageOffsetX, imageOffsetY)
                Case &HD3A8FB 'BIM: IOCA image
                    AFP2DC_DrawBIM_v3(afpFileNumber, afpFileOffset, afpFileSize, retDC, dcWidth, dcHeight, dcDPIx, dcDPIy, objXpos, objYpos, objXrot, objBytesRead, transColor, retMaskDC)
                    ' The IOCA drawer returns a DC and a mask DC. The image DC is drawn and
                    ' destroyed by AFP2DC_GDIplus_DrawDC, and the mask DC is destroyed here.
                    AFP2DC_GDIplus_DrawDC(pgImage, retDC, dcWidth, dcHeight, dcDPIx, dcDPIy, objXpos, objYpos, PageDPIx, PageDPIy, imageDPIx, imageDPIy, imageOffsetX, imageOffsetY, transColor)
                    modDC.hDC_Destroy(retMaskDC)
                Case &HD3A892 'BOC: object container
                    AFP2DC_DrawBOC(afpFileNumber, afpFileOffset, afpFileSize, 0, retDC, dcWidth, dcHeight, dcDPIx, dcDPIy, objXpos, objYpos, objXrot, objBytesRead)
                    ' Object containers are drawn with transColor -1, so no colour is keyed out.
                    AFP2DC_GDIplus_DrawDC(pgImage, retDC, dcWidth, dcHeight, dcDPIx, dcDPIy, objXpos, objYpos, PageDPIx, PageDPIy, imageDPIx, imageDPIy, imageOffsetX, imageOffsetY, -1)
                Case &HD3A8BB 'BGR: GOCA graphics, drawn straight onto the image
                    AFP2DC_DrawBGR_3(afpFileNumber, afpFileOffset, afpFileSize, pgImage, imageDPIx, imageDPIy, PageDPIx, PageDPIy, objBytesRead)
                Case &HD3A8EB 'BBC: bar code, drawn straight onto the image
                    AFP2DC_DrawBBC_3(afpFileNumber, afpFileOffset, afpFileSize, pgImage, imageDPIx, imageDPIy, PageDPIx, PageDPIy, bbcBytesRead)
                    ' The bar code drawer reports its byte count as a Long, and it is narrowed
                    ' here for the shared advance rule below.
                    objBytesRead = CInt(bbcBytesRead)
                Case &HD3AF5F, &HD3AFD8 'IPS, IPO: a page segment or an overlay from the resources, at its origin
                    Dim incData(sfLen - 1) As Byte
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, incData)
                    If sfType = &HD3AF5F Then
                        modAFP.AFP_GetIPSinfo_Bytes(incData, resName, posX, posY)
                    Else
                        modAFP.AFP_GetIPOinfo_Bytes(incData, sfLen, resName, posX, posY, posRot)
                    End If
                    ' The IPS looks up a resource of type &HFB and the IPO one of type &HFC. The
                    ' position is scaled from page units to pixels. For example, 1440 units at
                    ' page DPI 1440 and image DPI 300 give 300 pixels, added to the current
                    ' offset, so nested includes add up.
                    If modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, resName, resFile, resOffset, 0, ExternalResourcePaths, False, If(sfType = &HD3AF5F, &HFB, &HFC)) AndAlso resOffset > 0 Then
                        AFP2DC_GDIplus_DrawResource(resFile, resOffset, afpFileName, afpFileNumber, pgImage, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy,
                                                    imageOffsetX + CInt(posX * imageDPIx / PageDPIx), imageOffsetY + CInt(posY * imageDPIy / PageDPIy), ExternalResourcePaths)
                    End If
                Case &HD3AFC3 'IOB: a data object or page segment from the resources, at the object area position
                    Dim iobData(sfLen - 1) As Byte
                    Dim iobType As Integer, iobXrot As Integer, iobYrot As Integer, iobW As Integer, iobH As Integer, iobCX As Integer, iobCY As Integer
                    Dim iobDPIx As Integer, iobDPIy As Integer, iobOffset As Long, iobPaginated As Boolean, iobTypeOID As String = "", iobRGB As Integer
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, iobData)
                    modAFP.AFP_GetIOBinfo_Bytes(iobData, sfLen, resName, iobType, posX, posY, iobXrot, iobYrot, iobW, iobH, iobCX, iobCY, iobDPIx, iobDPIy, iobOffset, iobPaginated, iobTypeOID, iobRGB)
                    ' the IOB object type as a resource type: page segment, graphics, bar code, image, object container
                    Dim iobResType As Integer = iobType
                    ' IOB object types are mapped to resource types for the lookup. Types not
                    ' listed are used as they stand.
                    Select Case iobType
                        Case &H5F : iobResType = &HFB
                        Case &HBB : iobResType = &H3
                        Case &HEB : iobResType = &H5
                        Case &HFB : iobResType = &H6
                    End Select
                    If modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, resName, resFile, resOffset, 0, ExternalResourcePaths, False, iobResType) AndAlso resOffset > 0 Then
                        AFP2DC_GDIplus_DrawResource(resFile, resOffset, afpFileName, afpFileNumber, pgImage, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy,
                                                    imageOffsetX + CInt(posX * imageDPIx / PageDPIx), imageOffsetY + CInt(posY * imageDPIy / PageDPIy), ExternalResourcePaths)
                    End If
            End Select

            ' The object drawers move afpFileOffset past what they read, or give the bytes they read; any other field
            ' is passed by its length. A data object found first is drawn alone.
            If afpFileOffset <= objStartOffset Then afpFileOffset = objStartOffset + If(objBytesRead > 0, objBytesRead, sfLen)
            ' A page, overlay or segment begin field only matches startType once, at the start.
            ' When the object found first is a text, image, graphics, bar code or container
            ' object, the walk ends after drawing it.
            If sfType = startType Then
                Select Case sfType
                    Case &HD3A89B, &HD3A87B, &HD3A8FB, &HD3A892, &HD3A8BB, &HD3A8EB
                        Exit Do
                End Select
            End If
        Loop
    End Sub

    '==================================================================================================================
    ' Draws a page segment or overlay resource, which may sit in another file, with its origin at imageOffsetX/Y.
    '==================================================================================================================
    Private Sub AFP2DC_GDIplus_DrawResource(ByVal resFileName As String, ByVal resOffset As Long, ByVal afpFileName As String, ByVal afpFileNumber As Long, ByVal pgImage As Drawing.Image,
                                            ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                            ByVal imageOffsetX As Integer, ByVal imageOffsetY As Integer, ByVal ExternalResourcePaths As String)
        Dim resFileNumber As Long = afpFileNumber
        ' The resource file is compared with the main file's name ignoring case. A different file
        ' is opened here and closed afterwards, while the main file's number is reused and left
        ' open.
        If StrComp(resFileName, afpFileName, CompareMethod.Text) <> 0 Then
            If Not FileNum_OpenBINARY_ReadOnly(resFileName, resFileNumber, 0) Then Exit Sub
        End If
        ' the resource has its own font maps
        Dim resFontMap() As AFPfont = New AFPfont(0) {}
        ' Drawing recurses through AFP2DC_GDIplus_DrawFields with a fresh one-entry font map, so
        ' fonts mapped inside the resource do not change the page's map.
        AFP2DC_GDIplus_DrawFields(resFileName, resFileNumber, FileNum_GetFileSize(resFileNumber), pgImage, resOffset, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, imageOffsetX, imageOffsetY, ExternalResourcePaths, resFontMap)
        If resFileNumber <> afpFileNumber Then FileNum_Close(resFileNumber)
    End Sub

    '==================================================================================================================
    ' Draws the bitmap of an object DC onto the page image at the object's position (page L-units), scaled from the
    ' DC's resolution to the image's, then destroys the DC. Pixels of transColor (-1: none) are left out.
    '==================================================================================================================
    Private Sub AFP2DC_GDIplus_DrawDC(ByVal pgImage As Drawing.Image, ByRef objDC As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByVal dcDPIx As Integer, ByVal dcDPIy As Integer,
                                      ByVal objXpos As Integer, ByVal objYpos As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer,
                                      ByVal imageOffsetX As Integer, ByVal imageOffsetY As Integer, ByVal transColor As Integer)
        ' A zero handle draws nothing and returns, so callers can pass the DC from a drawer that
        ' produced no output.
        If objDC = IntPtr.Zero Then Exit Sub
        If dcDPIx < 1 Then dcDPIx = PageDPIx
        If dcDPIy < 1 Then dcDPIy = PageDPIy
        Dim objBitmap As Bitmap = Image.FromHbitmap(modDC.hDC_GetHBitMap(objDC))
        If dcWidth < 1 Then dcWidth = objBitmap.Width
        If dcHeight < 1 Then dcHeight = objBitmap.Height
        ' The position goes from page units to image pixels and the size from DC DPI to image DPI.
        ' For example, x 720 at 1440 page DPI and 300 image DPI gives 150. A width of 600 at 240
        ' DPI gives 750.
        Dim destRect As New Rectangle(imageOffsetX + CInt(objXpos * imageDPIx / PageDPIx), imageOffsetY + CInt(objYpos * imageDPIy / PageDPIy),
                                      CInt(dcWidth * imageDPIx / dcDPIx), CInt(dcHeight * imageDPIy / dcDPIy))
        Dim objAttribs As New Imaging.ImageAttributes
        If transColor <> -1 Then
            Dim keyColor As Color = ColorTranslator.FromOle(transColor)
            ' The key colour is both the low and high bound, so only pixels of exactly that colour
            ' are left undrawn.
            objAttribs.SetColorKey(keyColor, keyColor)
        End If
        Dim g As Graphics = Graphics.FromImage(pgImage)
        ' The source rectangle is limited to the bitmap's real size, so a reported DC size larger
        ' than the bitmap cannot read past its edge.
        g.DrawImage(objBitmap, destRect, 0, 0, Math.Min(dcWidth, objBitmap.Width), Math.Min(dcHeight, objBitmap.Height), GraphicsUnit.Pixel, objAttribs)
        g.Dispose()
        objAttribs.Dispose()
        objBitmap.Dispose()
        ' The DC is destroyed here. Callers must not use the handle they passed in after this
        ' call.
        modDC.hDC_Destroy(objDC)
    End Sub


End Class
