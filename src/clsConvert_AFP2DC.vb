Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    ''' <summary>
    ''' Raster-operation code for a GDI BitBlt-style call; nothing shown in this class passes it.
    ''' </summary>
    Private Const SRCPAINT As Integer = 15597702
    Private Const SRCCOPY As Integer = &HCC0020

    ''' <summary>
    ''' Shared per-instance resource-reading state; the methods shown here neither read nor write
    ''' it.
    ''' </summary>
    Private AFPread_RES_CurrentFN As String
    Private AFPread_RES_AFPfonts() As AFPfont

    Private AFPread_RES_AFPfontCount As Integer

    Private AFPread_RES_OutlinesLoaded() As AFP2DC_InstalledFont

    ''' <summary>
    ''' Running estimate of the bytes held by the image cache, at 4 bytes per pixel.
    ''' AFP2DC_GDIplus_CachedImages_Add adds to it and checks it before each new entry. For example,
    ''' a cached 1000×800 image adds 3,200,000.
    ''' </summary>
    Private AFP2DC_CachedImageTotalSizeBytes As Long

    ''' <summary>
    ''' WPF colour contexts for CMYK and RGB. Nothing shown here reads them.
    ''' </summary>
    Dim AFP2DC_ColorContext_CMYK As Windows.Media.ColorContext

    Dim AFP2DC_ColorContext_RGB As Windows.Media.ColorContext

    ''' <summary>
    ''' Per-file state. Text colour handling reads colorForSpot from it when a Set Text Color names
    ''' the spot colour "BROWN".
    ''' </summary>
    Dim AFP2DC_CurrFileState As AFP2DC_FileState

    ''' <summary>
    ''' Text-drawing state for the presentation text block being drawn. AFP2DC_GDIplus_DoBPT clears
    ''' it on entry, and its control sequences update it as they are walked. Because it is a field
    ''' and not a local, the drawing helpers and nested calls see the same position, rotation,
    ''' colour and font number.
    ''' </summary>
    Dim AFP2DC_CurrTextState As AFP2DC_PTOCAstate

    ''' <summary>
    ''' Guard flag of the standard IDisposable pattern, so that cleanup runs once.
    ''' </summary>
    Private disposedValue As Boolean

#Region "GDI+ Routines"

    ''' <summary>
    ''' Linear search of the image cache by the resource's file offset. A match increments
    ''' resTimesUsed and returns the cached Image object itself, so callers share one instance.
    ''' Offsets below 1 are treated as "no resource" and return Nothing at once, as does a miss.
    ''' </summary>
    Private Function AFP2DC_GDIplus_CachedImages_Find(resOffset As Long) As System.Drawing.Image
        Dim arrPos As Integer
        If resOffset < 1 Then Return Nothing

        For arrPos = 0 To AFP2DC_CachedImageCount - 1
            If AFP2DC_CachedImageArray(arrPos).resOffset = resOffset Then
                AFP2DC_CachedImageArray(arrPos).resTimesUsed += 1
                Return AFP2DC_CachedImageArray(arrPos).resImage
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Caches a copy of objImage under its file offset and returns its index, or -1 when the image
    ''' is not cached. An image with 100,000 pixels or fewer is never cached: 300×300 (90,000) is
    ''' refused, but 400×300 (120,000) is stored. An offset already present returns its existing
    ''' index without adding a second entry.
    ''' </summary>
    Private Function AFP2DC_GDIplus_CachedImages_Add(resOffset As Long, objImage As System.Drawing.Image) As Integer
        Dim arrPos As Integer
        Dim imgSize As Integer
        If objImage.Width * objImage.Height <= 100000 Then Return -1

        If resOffset < 1 Then Return -1
        ' The search, the growth of the array and the count update happen under one lock, so two
        ' callers cannot append to the same slot.
        SyncLock AFP2DC_CachedImageArray
            For arrPos = 0 To AFP2DC_CachedImageCount - 1
                If AFP2DC_CachedImageArray(arrPos).resOffset = resOffset Then
                    Return arrPos
                End If
            Next
            ' The limit is checked before the new image is added. The total can therefore exceed
            ' 70,000,000 by up to one image before AFP2DC_GDIplus_CachedImages_Unload is called on
            ' the next add.
            If AFP2DC_CachedImageTotalSizeBytes > 70000000 Then
                AFP2DC_GDIplus_CachedImages_Unload()
            End If
            imgSize = objImage.Width * objImage.Height * 4

            ReDim Preserve AFP2DC_CachedImageArray(AFP2DC_CachedImageCount)
            AFP2DC_CachedImageArray(AFP2DC_CachedImageCount).resOffset = resOffset
            ' Stores a new Bitmap built from objImage rather than objImage itself. The caller
            ' keeps ownership of its own image and may dispose it after this call.
            AFP2DC_CachedImageArray(AFP2DC_CachedImageCount).resImage = New Bitmap(objImage)
            AFP2DC_CachedImageArray(AFP2DC_CachedImageCount).resTimesUsed = 1
            ' The count is advanced only after the slot is filled. Returning Count − 1 below
            ' therefore yields the index of the entry just written.
            AFP2DC_CachedImageCount = AFP2DC_CachedImageCount + 1

            AFP2DC_CachedImageTotalSizeBytes += imgSize
        End SyncLock
        Return AFP2DC_CachedImageCount - 1
    End Function

    ''' <summary>
    ''' Reverses the string one Char (UTF-16 code unit) at a time, so "AB1" becomes "1BA".
    ''' </summary>
    Private Function String_Reverse(targetString As String) As String
        Dim charArray() As Char = targetString.ToCharArray
        Array.Reverse(charArray)
        Return New String(charArray)
    End Function

    ''' <summary>
    ''' Renders one presentation text block onto imageDC. It reads structured fields from
    ''' afpFileOffset until the End Presentation Text field or the end of the file. Within each
    ''' Presentation Text Data field it walks the control sequences, updating AFP2DC_CurrTextState
    ''' and drawing rules and text. A GDI device context is taken from imageDC lazily, on the first
    ''' drawing operation, and released once at the end. On return, afpFileOffset has moved past the
    ''' block.
    ''' </summary>
    Private Function AFP2DC_GDIplus_DoBPT(imageDC As System.Drawing.Image,
                                          pgWidth As Integer, pgHeight As Integer,
                                          afpFileNumber As Long, ByRef afpFileOffset As Long, afpFileSize As Long,
                                          ByRef mcfAFPfontArray() As AFPfont,
                                          PageDPIx As Integer, PageDPIy As Integer, imageDPIx As Integer, imageDPIy As Integer,
                                          mmapSupressionID As Integer,
                                          lndOffsetIL As Integer, lndOffsetBL As Integer, lndOrientIL As Integer, lndOrientBL As Integer) As Boolean
#Region "Function Variables"
        Dim gHDC As System.Drawing.Graphics = Nothing
        Dim doSetTextState As Boolean
        Dim hDC As IntPtr = IntPtr.Zero

        ' The state must be cleared before the landscape values are stored. Otherwise, position,
        ' rotation, font and colour from the previous block would carry over.
        AFP2DC_ClearTextState(AFP2DC_CurrTextState)
        AFP2DC_CurrTextState.LND_OffsetIL = lndOffsetIL
        AFP2DC_CurrTextState.LND_OffsetBL = lndOffsetBL
        AFP2DC_CurrTextState.LND_OrientIL = lndOrientIL
        AFP2DC_CurrTextState.LND_OrientBL = lndOrientBL
        ' After being copied into the text state, the landscape offsets are zeroed locally. The
        ' rule helpers below therefore receive 0 for lndOffsetIL and lndOffsetBL.
        lndOffsetIL = 0 ''''Don't use offsets
        lndOffsetBL = 0 ''''Don't use offsets
        Dim currFileOffset As Long = afpFileOffset
        Dim mcfAFPfontArrayUbound As Integer
        Dim tdrPOSHreal As Integer, tdrPOSVreal As Integer
        Dim txtTRNtextBytes As Integer
        Dim trnText(0) As Byte
        Dim BLrotation As Integer, ILrotation As Integer
        Dim tempBLoffset As Integer ''''in PTOCA
        Dim retIsRepeatChar As Boolean
        Dim RealImageOffsetIL As Integer, RealImageOffsetBL As Integer
        Dim bpt_RepCharLen As Integer
        Dim mStartX As Double, mStartY As Double
        Dim currFONT As AFPfont
        ' Starts with an empty font object until a Set Coded Font Local selects one from
        ' mcfAFPfontArray.
        currFONT = New AFPfont
        mcfAFPfontArrayUbound = ArrayAFPfont_GetUBound(mcfAFPfontArray)
#End Region
        Dim resVarLen As Integer
        Dim resType As Integer
        Dim sectLen As Integer
        Dim mmapUniqueID As Integer
        Dim trnHasRepChar As Boolean
        Dim sinStartByte As Integer
        Dim isMcid As Boolean
        Dim resIsSegmented As Boolean
        Dim resNumberOfSegs As Integer
        Dim resLengthOfSegs As Integer
        Dim sinSegStartPos As Integer
        Dim resDataBuffer() As Byte
        Dim sinEndOfSegs As Integer
        Dim sinPosy As Integer
        Dim sinPosx As Integer
        Dim sinRotationBL As Integer
        Dim sinRotationIL As Integer
        Dim ruleLength As Integer
        Dim uscEnabled As Integer
        Dim ovsEnabled As Integer
        Dim tempBLoffsetImpliedBefore As Integer
        Dim tempBLoffsetImplied As Integer
        Dim ruleWidth As Integer
        Dim sixPtrBytes As Integer
        Dim tmpOffsetBL As Integer
        Dim rps_RepeatChar() As Byte
        Dim rps_RepeatCharBytes As Integer
        Dim rps_RepeatCharLength As Integer
        Dim rps_SupressChar As Integer
        Dim trnPtrBytes As Integer
        Dim ptocaBIN() As Byte
        Dim ptocaLEN As Integer
        Dim lenRead As Integer
        Dim rcsType As Integer
        Dim rcsLen As Integer
        Dim sicEnableBIN As Boolean
        Dim ovsCharVal As Integer
        Dim ovsBypassRMI As Integer
        Dim ovsBypassAMI As Integer
        Dim ovsBypassSpace As Integer
        Dim sinCharIncrValue As Integer
        Dim varSpaceValue As Integer
        Dim spotColor As String = ""
        Dim spotBIN As Integer
        Dim colorR As Integer, colorG As Integer, colorB As Integer, colorCOLORCODE As Byte
        Dim colorP1 As Integer, colorP2 As Integer, colorP3 As Integer, colorP4 As Integer
        Dim scsAFPfontBytes As Integer

        Dim ptrDCx As Double
        Dim ptrDCy As Double
        Dim tdrPOSH As Integer
        Dim tdrPOSV As Integer
        Dim fntSelectSET_LND_SCA_Found As Boolean


        ' Converts between image pixels and page units. For example, PageDPIx 1440 and imageDPIx
        ' 300 give 4.8, so a 2550-pixel width becomes 12240 page units. An imageDPI of 0 makes the
        ' ratio infinite, and the CInt below then throws.
        Dim imageDPI_toPageDPIratioX As Single = PageDPIx / imageDPIx
        Dim imageDPI_toPageDPIratioY As Single = PageDPIy / imageDPIy
        ' From here on, pgWidth and pgHeight are in page units. This matches the inline and
        ' baseline positions that the control sequences use, so coordinate conversion and the rule
        ' scaling both work in the same space.
        pgWidth = CInt(pgWidth * imageDPI_toPageDPIratioX)
        pgHeight = CInt(pgHeight * imageDPI_toPageDPIratioY)

        Do While True
            ' The read loop also ends when the offset passes the file size, covering a block whose
            ' End Presentation Text field is never found.
            If afpFileOffset > afpFileSize Then Exit Do
#Region "Read PTOCs"
            Dim boolDummy As Boolean = False
            ' Reads only the field header: its type into resType and its length into ptocaLEN. The
            ' following data read depends on both.
            modAFP.AFPfile_ReadField("", afpFileOffset, resType, ptocaLEN, afpFileNumber, boolDummy)
            lenRead = ptocaLEN
            ' On the End Presentation Text field, the loop exits before lenRead is added. The step
            ' after the loop handles moving past that field.
            If resType = &HD3A99B Then Exit Do '''' End Presentation Text
            If resType = &HD3EE9B Then '''' Presentation Text Data
                ReDim ptocaBIN(ptocaLEN - 1)
                ' Loads the whole field body, across segments, into ptocaBIN. The control-sequence
                ' walk below indexes this buffer from 0.
                modAFP.AFPfile_ReadFieldData_Segmented("", afpFileOffset, ptocaBIN, ptocaLEN, trnPtrBytes, lenRead, afpFileNumber)
                sixPtrBytes = 0
                If trnPtrBytes > 1 Then trnPtrBytes = trnPtrBytes
                Dim sixPtrBytes_new As Integer = sixPtrBytes

                ' Walks control sequences while at least two bytes remain. Each iteration parses
                ' one sequence at sixPtrBytes_new and then advances by rcsLen at the bottom of the
                ' loop.
                Do While sixPtrBytes_new < ptocaLEN - 1 '''' rcsLen = length of the control sequence
                    ' Returns the function type in rcsType and the sequence length in rcsLen.
                    ' sicEnableBIN tells the Case Else branch whether the bytes form a real
                    ' control sequence or raw text.
                    modAFP.AFPfield_ReadControlSequence_Bytes(ptocaBIN, sixPtrBytes_new, rcsType, rcsLen, sicEnableBIN)
                    Select Case rcsType
                        Case &HF2 '''' Begin Suppression (BSU)
                            Call modAFP.PTOCA_GetBSUinfo_Bytes(ptocaBIN, sixPtrBytes_new, mmapUniqueID)
                            ' Suppression is turned on only when the sequence's ID is non-zero and
                            ' equals the ID passed in by the caller. Any other ID leaves drawing
                            ' as it was.
                            If mmapUniqueID > 0 And mmapUniqueID = mmapSupressionID Then AFP2DC_CurrTextState.SupressionEnabled = True
                        Case &HF4 '''' End Suppression (ESU)
                            Call modAFP.PTOCA_GetESUinfo_Bytes(ptocaBIN, sixPtrBytes_new, mmapUniqueID)
                            ' End Suppression clears the flag whatever ID it carries.
                            AFP2DC_CurrTextState.SupressionEnabled = False
                        Case &HC6 '''' Absolute Move Inline (AMI)
                            Call modAFP.PTOCA_GetAMIinfo_Bytes(ptocaBIN, sixPtrBytes_new, sinPosx)
                            AFP2DC_CurrTextState.ILposition = sinPosx
                        Case &HD2 '''' Absolute Move Baseline (AMB)
                            Call modAFP.PTOCA_GetAMBinfo_Bytes(ptocaBIN, sixPtrBytes_new, sinPosy)
                            AFP2DC_CurrTextState.BLposition = sinPosy
                        Case &HC8 '''' Relative Move Inline (RMI)
                            Call modAFP.PTOCA_GetRMIinfo_Bytes(ptocaBIN, sixPtrBytes_new, sinPosx)
                            AFP2DC_CurrTextState.ILposition += sinPosx ''' relative
                        Case &HD4 '''' Relative Move Baseline (RMB)
                            Call modAFP.PTOCA_GetRMBinfo_Bytes(ptocaBIN, sixPtrBytes_new, sinPosy)
                            AFP2DC_CurrTextState.BLposition += sinPosy ''' relative
                        Case &HF6 '''' Set Text Orientation (STO)
                            Call modAFP.PTOCA_GetSTOinfo_Bytes(ptocaBIN, sixPtrBytes_new, sinRotationIL, sinRotationBL)
                            ' Changing orientation keeps the current physical point fixed. The
                            ' position is converted to X/Y under the old rotation, the new
                            ' rotation is stored, and X/Y is then converted back to
                            ' inline/baseline under the new one. Without this, later relative
                            ' moves would start from a point in the wrong axis system.
                            AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, ptrDCx, ptrDCy)
                            AFP2DC_CurrTextState.ILRotation = sinRotationIL
                            AFP2DC_CurrTextState.BLrotation = sinRotationBL
                            AFP2DC_GetIBfromXY(ptrDCx, ptrDCy, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)
                        Case &HC0 '''' Set Inline Margin (SIM)
                            Call modAFP.PTOCA_GetSIMinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.ILmargin)
                        Case &HD0 '''' Set Baseline Increment (SBI)
                            Call modAFP.PTOCA_GetSBIinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.BLincrement)
                        Case &HD8 '''' Begin Line (new line)
                            ' A new line advances the baseline by the last Set Baseline Increment
                            ' and returns inline to the last Set Inline Margin. Both are 0 after
                            ' the reset at entry until they are set.
                            AFP2DC_CurrTextState.BLposition += AFP2DC_CurrTextState.BLincrement
                            AFP2DC_CurrTextState.ILposition = AFP2DC_CurrTextState.ILmargin
                        Case &HE6 '''' Draw Baseline Rule (DBR)
                            Call modAFP.PTOCA_GetDBRinfo_Bytes(ptocaBIN, sixPtrBytes_new, ruleLength, ruleWidth)
                            ' While suppression is on, the rule is parsed (so the pointer still
                            ' advances) but not drawn. Only the two rule cases check this flag
                            ' here.
                            If AFP2DC_CurrTextState.SupressionEnabled = True Then
                            Else
                                ' Lazily creates the Graphics and the HDC on first use and reuses
                                ' them for every later drawing call in this block.
                                If hDC = IntPtr.Zero Then
                                    gHDC = Graphics.FromImage(imageDC)
                                    hDC = gHDC.GetHdc
                                End If
                                Call AFP2DC_DoBPT_DrawDBR(hDC, pgWidth, pgHeight, CInt(AFP2DC_CurrTextState.ILposition), CInt(AFP2DC_CurrTextState.BLposition), AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ruleLength, ruleWidth, AFP2DC_CurrTextState.ColorRGB, imageDPI_toPageDPIratioX, imageDPI_toPageDPIratioY, lndOffsetIL, lndOffsetBL)
                            End If
                        Case &HE4 '''' Draw Inline Rule (DIR)
                            Call modAFP.PTOCA_GetDIRinfo_Bytes(ptocaBIN, sixPtrBytes_new, ruleLength, ruleWidth)
                            If AFP2DC_CurrTextState.SupressionEnabled = True Then
                            Else
                                If hDC = IntPtr.Zero Then
                                    gHDC = Graphics.FromImage(imageDC)
                                    hDC = gHDC.GetHdc
                                End If
                                Call AFP2DC_DoBPT_DrawDIR(hDC, pgWidth, pgHeight, CInt(AFP2DC_CurrTextState.ILposition), CInt(AFP2DC_CurrTextState.BLposition), AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ruleLength, ruleWidth, AFP2DC_CurrTextState.ColorRGB, imageDPI_toPageDPIratioX, imageDPI_toPageDPIratioY, lndOffsetIL, lndOffsetBL)
                            End If
                        Case &HDA '''' Transparent Data (TRN)
                            Call modAFP.PTOCA_GetTRNinfo_Bytes(ptocaBIN, sixPtrBytes_new, trnText, txtTRNtextBytes)
                            ' Compares the field's file position plus the in-field pointer and 9
                            ' with a fixed offset; the branch only reassigns afpFileOffset to
                            ' itself.
                            If afpFileOffset + sixPtrBytes_new + 9 = 1806569 Then
                                afpFileOffset = afpFileOffset
                            End If
                            If hDC = IntPtr.Zero Then
                                gHDC = Graphics.FromImage(imageDC)
                                hDC = gHDC.GetHdc
                            End If
                            ' For Transparent Data, the text length is also passed as the repeat
                            ' length, so the bytes are drawn exactly once.
                            Call AFP2DC_DoBPT_DrawText(hDC, trnText, txtTRNtextBytes, currFONT, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, txtTRNtextBytes)
                        Case &HEE '''' Repeat String (RPS)
                            Call modAFP.PTOCA_GetRPSinfo_Bytes(ptocaBIN, sixPtrBytes_new, trnText, txtTRNtextBytes, bpt_RepCharLen)
                            If hDC = IntPtr.Zero Then
                                gHDC = Graphics.FromImage(imageDC)
                                hDC = gHDC.GetHdc
                            End If
                            ' For Repeat String, the target length bpt_RepCharLen is passed
                            ' separately from the pattern byte count. This lets the drawing
                            ' routine fill a longer run than the bytes supplied.
                            Call AFP2DC_DoBPT_DrawText(hDC, trnText, txtTRNtextBytes, currFONT, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, bpt_RepCharLen)
                        Case &HC2 '''' Set Intercharacter Adjustment (SIA)
                            Call modAFP.PTOCA_GetSIAinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.CharIncAdjust)
                        Case &H74 '''' Set Text Color (STC)
                            Call modAFP.PTOCA_GetSTCinfo_Bytes(ptocaBIN, sixPtrBytes_new, colorR, colorG, colorB, spotColor)
                            ' The spot name "BROWN" is replaced by the per-file colour in
                            ' AFP2DC_CurrFileState. An unknown or empty spot name falls back to
                            ' RGB(100,125,100). RGB() packs red into the low byte of the Integer
                            ' that the drawing helpers receive.
                            If spotColor = "BROWN" Then colorR = AFP2DC_CurrFileState.colorForSpot.R : colorG = AFP2DC_CurrFileState.colorForSpot.G : colorB = AFP2DC_CurrFileState.colorForSpot.B
                            If spotColor = "UNKNOWN" Or spotColor = "" Then colorR = 100 : colorG = 125 : colorB = 100
                            AFP2DC_CurrTextState.ColorRGB = RGB(colorR, colorG, colorB)

                        Case &H80 '''' Set Extended Text Color (SEC)
                            Call modAFP.PTOCA_GetSECinfo_Bytes(ptocaBIN, sixPtrBytes_new, colorR, colorG, colorB, colorCOLORCODE, colorP1, colorP2, colorP3, colorP4)
                            ' Only the RGB result from the extended colour sequence is kept. The
                            ' colour code and the four colour parameters are read but not used
                            ' here.
                            AFP2DC_CurrTextState.ColorRGB = RGB(colorR, colorG, colorB)
                        Case &H72 '''' Overstrike (OVS)
                            Call modAFP.PTOCA_GetOVSinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.OS_CharVal, AFP2DC_CurrTextState.OS_Enabled, AFP2DC_CurrTextState.OS_BypassRMI, AFP2DC_CurrTextState.OS_BypassAMI, AFP2DC_CurrTextState.OS_BypassSpace)
                        Case &H76 '''' Underscore (USC)
                            Call modAFP.PTOCA_GetUSCinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.UL_BypassRMI, AFP2DC_CurrTextState.UL_BypassAMI, AFP2DC_CurrTextState.UL_BypassSpace)
                        Case &HC4 '''' Set Variable Space Character Increment (SVI)
                            Call modAFP.PTOCA_GetSVIinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.VarSpaceInc)
                        Case &HF0 '''' Set Coded Font Local (SCFL)
                            Call modAFP.PTOCA_GetSCFLinfo_Bytes(ptocaBIN, sixPtrBytes_new, AFP2DC_CurrTextState.FontNumber)

                            ' The font number indexes mcfAFPfontArray directly. A number above the
                            ' array's upper bound selects an empty font instead, which the text
                            ' dispatcher then handles through its missing-font checks.
                            If AFP2DC_CurrTextState.FontNumber <= mcfAFPfontArrayUbound Then
                                currFONT = mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber)
                            Else
                                Call AFP2DC_GetEmptyAFPfont(currFONT)
                            End If
                        Case &HF8 '''' No operation
                        Case &H2B '''' spaceCharacter ---- for drawing spaces only with a set font width
                        Case &H78 '''' Temporary Baseline Move (TBM)
                            Dim newTBMvalueImplied As Integer
                            Dim valueImplied As Boolean
                            Call modAFP.PTOCA_GetTBMinfo_Bytes(ptocaBIN, sixPtrBytes_new, newTBMvalueImplied, valueImplied)
                            ' A Temporary Baseline Move without a value resets the offset to 0.
                            ' One with a value adds to the current offset, so successive moves
                            ' accumulate.
                            If valueImplied = False Then
                                AFP2DC_CurrTextState.tempBLoffset = 0
                            Else
                                AFP2DC_CurrTextState.tempBLoffset += newTBMvalueImplied
                            End If
                        Case Else
                            ' When the bytes are not a real control sequence, they are drawn as
                            ' raw text. The run extends up to the next &H2B &HD3 pair or to the
                            ' end of the buffer. Example: start 10, length 20, pair at 14 gives
                            ' textLen 4 (bytes 10 to 13). With no pair, textLen becomes 20 − 10 =
                            ' 10, the rest of the buffer.
                            If sicEnableBIN = False Then
                                Dim textLen As Integer = 1
                                Dim repCharPos As Integer = -1
                                For chkRepChar As Integer = sixPtrBytes_new + 1 To ptocaLEN - 2
                                    If ptocaBIN(chkRepChar) = &H2B AndAlso ptocaBIN(chkRepChar + 1) = &HD3 Then
                                        repCharPos = chkRepChar
                                        Exit For
                                    End If
                                    textLen += 1
                                Next
                                If repCharPos = -1 Then textLen += 1

                                ReDim trnText(textLen - 1)
                                Array.Copy(ptocaBIN, sixPtrBytes_new, trnText, 0, trnText.Length)

                                If hDC = IntPtr.Zero Then
                                    gHDC = Graphics.FromImage(imageDC)
                                    hDC = gHDC.GetHdc
                                End If
                                Call AFP2DC_DoBPT_DrawText(hDC, trnText, textLen, currFONT, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, textLen)
                                ' Overrides rcsLen with the text length so the pointer lands
                                ' exactly on the &H2B that starts the next sequence.
                                rcsLen = textLen
                            Else

                            End If

                    End Select
                    ' Every case relies on this single advance. The parse helpers do not move
                    ' sixPtrBytes_new themselves, and a zero rcsLen would stop progress.
                    sixPtrBytes_new += rcsLen
                Loop




            End If
#End Region
            ' Moves to the next structured field by the length the segmented read reported.
            afpFileOffset += lenRead
        Loop

        ' After the loop, this also steps over the field that ended it. When that field is the End
        ' Presentation Text, the caller resumes at the field after it through the ByRef
        ' afpFileOffset.
        afpFileOffset += ptocaLEN

        ' The HDC must be released before the Graphics is disposed. It exists only if some drawing
        ' case ran.
        If hDC <> IntPtr.Zero Then
            gHDC.ReleaseHdc(hDC)
            gHDC.Dispose()
        End If


        Return True
    End Function

    ''' <summary>
    ''' GDI+ entry point for AFP2DC_DoBII. It opens a Graphics on pageImage, borrows its HDC for the
    ''' GDI-based drawing, and then releases it. GDI+ drawing on the same Graphics must not happen
    ''' between GetHdc and ReleaseHdc.
    ''' </summary>
    Public Sub AFP2DC_GDIplus_DoBII(afpFileName As String, pageImage As Image, afpFileNumber As Long, ByRef afpFileOffset As Long, afpFieldType As Integer, afpFileSize As Long, pgdDPIx As Integer, pgdDPIy As Integer, dcDPIx As Integer, dcDPIy As Integer, ByRef retBytesRead As Integer, Optional iobOffsetX As Integer = 0, Optional iobOffsetY As Integer = 0)
        Dim objDest_GDIplus As System.Drawing.Graphics
        Dim hDC As System.IntPtr

        objDest_GDIplus = System.Drawing.Graphics.FromImage(pageImage)
        hDC = objDest_GDIplus.GetHdc
        Call AFP2DC_DoBII(afpFileName, hDC, afpFileNumber, afpFileOffset, afpFieldType, afpFileSize, pgdDPIx, pgdDPIy, dcDPIx, dcDPIy, retBytesRead, iobOffsetX, iobOffsetY)
        objDest_GDIplus.ReleaseHdc(hDC)
        objDest_GDIplus.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the IM image (BII) at afpFileOffset onto the DC hDC: decoded at its own size by
    ''' AFP2DC_DrawBII and pasted at its position, scaled from the image units (the page units
    ''' pgdDPIx/Y where the image gives none) to the DC resolution, with its background colour left
    ''' transparent. afpFileOffset moves past it.
    ''' </summary>
    Public Sub AFP2DC_DoBII(afpFileName As String, hDC As IntPtr, afpFileNumber As Long, ByRef afpFileOffset As Long, afpFieldType As Integer, afpFileSize As Long, pgdDPIx As Integer, pgdDPIy As Integer, dcDPIx As Integer, dcDPIy As Integer, ByRef retBytesRead As Integer, Optional iobOffsetX As Integer = 0, Optional iobOffsetY As Integer = 0)

        Dim resWidth As Integer, resHeight As Integer
        Dim resUnitsX As Integer, resUnitsY As Integer
        Dim dcWidth As Integer, dcHeight As Integer, dcUnitsX As Integer, dcUnitsY As Integer
        Dim resPOSH As Integer, resPOSV As Integer
        Dim slrArgbColor As Integer
        Dim colorBack As Integer

        Dim resObjLen As Integer

        If True Then

            Dim objectDesc As String = ""
            Dim newFilePosition As Long
            ' Remembers where the object starts. The final offset is computed from this point, not
            ' from wherever the reading calls leave afpFileOffset.
            newFilePosition = afpFileOffset
            afpFileOffset = newFilePosition

            Dim newBmpDC As System.IntPtr = IntPtr.Zero
            Dim mainEncoding As Integer

            ' Reads the image's size, units, position, total object length and main colour
            ' encoding without decoding pixels.
            Call modAFP.AFPread_GetObjectExtents_BII(afpFileName, afpFileOffset, resWidth, resHeight, resUnitsX, resUnitsY, resPOSH, resPOSV, resObjLen, objectDesc, mainEncoding, afpFileNumber)
            colorBack = modAFP.AFP_ColorCode2ColorRGB(mainEncoding, 0, 0, 0)
            ' Decodes the image into a new memory DC returned in newBmpDC, and also returns the
            ' ARGB colour used below as the transparent colour for the copy.
            Call AFP2DC_DrawBII(afpFileNumber, afpFileOffset, afpFileSize, newBmpDC, 0, 0, 0, 0, 0, 0, 0, 0, slrArgbColor)
            ' Missing image units fall back to the page DPI. The dc* values start at 0, so each
            ' takes its counterpart from the image, and the second group fills any image value
            ' that is still 0.
            If resUnitsX = 0 Then resUnitsX = pgdDPIx
            If resUnitsY = 0 Then resUnitsY = pgdDPIy
            If dcWidth = 0 Then dcWidth = resWidth
            If dcHeight = 0 Then dcHeight = resHeight
            If dcUnitsX = 0 Then dcUnitsX = resUnitsX
            If dcUnitsY = 0 Then dcUnitsY = resUnitsY
            If resWidth = 0 Then resWidth = dcWidth
            If resHeight = 0 Then resHeight = dcHeight
            If resUnitsX = 0 Then resUnitsX = dcUnitsX
            If resUnitsY = 0 Then resUnitsY = dcUnitsY


            ' Nothing is drawn if decoding produced no DC. Units must be positive, because they
            ' are divisors in the scaling below.
            If newBmpDC <> IntPtr.Zero Then
                If resUnitsX > 0 And resUnitsY > 0 Then
                    ' Scales the position from image units to DC pixels. For example, resPOSH 480
                    ' at 240 units/inch onto a 300 DPI DC gives 600.
                    Dim targetPosH As Integer = CInt(resPOSH * (dcDPIx / resUnitsX))
                    Dim targetPosV As Integer = CInt(resPOSV * (dcDPIy / resUnitsY))

                    ' Scales the size the same way. A 1200-unit-wide image at 240 units/inch
                    ' becomes 1500 pixels at 300 DPI.
                    Dim targetWidth As Integer = CInt(dcWidth * dcDPIx / dcUnitsX)

                    Dim targetHeight As Integer = CInt(dcHeight * dcDPIy / dcUnitsY)

                    ' Copies the whole decoded bitmap, stretched to the target size and shifted by
                    ' the include offsets. The copy is done in tiles with the SRCAND raster
                    ' operation, using slrArgbColor as the transparent colour.
                    Call modDC.hDC_CopySection_InTiles(newBmpDC, hDC, 0, 0, dcWidth - 1, dcHeight - 1, targetPosH + iobOffsetX, targetPosV + iobOffsetY, targetWidth, targetHeight, True, True, SRCAND, slrArgbColor)
                End If
                ' The memory DC is owned by this method and is destroyed once copied, whether or
                ' not the copy ran.
                Call modDC.hDC_Destroy(newBmpDC)
            End If


            retBytesRead = resObjLen
            ' Sets the offset to the object's start plus its reported length. The caller therefore
            ' continues after the image regardless of how far decoding read.
            afpFileOffset = newFilePosition + resObjLen
        End If
    End Sub

    ''' <summary>
    ''' Returns a colour with the given alpha. newAlpha outside 0 to 255 makes FromArgb throw. With
    ''' swapRedBlue, red and blue trade places, so (R10,G20,B30) becomes (R30,G20,B10).
    ''' </summary>
    Public Function AFP2DC_GDIplus_Color_SetAlpha(inpColor As System.Drawing.Color, newAlpha As Integer, Optional swapRedBlue As Boolean = False) As System.Drawing.Color
        Dim newR As Integer = inpColor.R
        Dim newG As Integer = inpColor.G
        Dim newB As Integer = inpColor.B
        If swapRedBlue Then
            Return System.Drawing.Color.FromArgb(newAlpha, newB, newG, newR)
        Else
            Return System.Drawing.Color.FromArgb(newAlpha, newR, newG, newB)
        End If
    End Function

    ''' <summary>
    ''' Draws a baseline rule as a rectangle between two corners found in page units. The first
    ''' corner is the current position; the second adds the rule width along the inline axis and the
    ''' length along the baseline axis. Both are then divided by the DPI ratio and truncated to
    ''' pixels, so 4800 with a scale of 4.8 gives pixel 1000.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawDBR(imageDC As IntPtr, pgWidth As Integer, pgHeight As Integer, ilPos As Integer, blPos As Integer, ilRotation As Integer, blRotation As Integer, txRuleLen As Integer, txRuleWid As Integer, txColor As Integer, posScaleX As Double, posScaleY As Double, lndOffsetIL As Integer, lndOffsetBL As Integer)

        Dim drawX As Integer, drawY As Integer
        Call modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL, blPos + lndOffsetBL, ilRotation, blRotation, pgWidth, pgHeight, drawX, drawY)
        Dim drawX2 As Integer, drawY2 As Integer
        Call modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL + txRuleWid, blPos + lndOffsetBL + txRuleLen, ilRotation, blRotation, pgWidth, pgHeight, drawX2, drawY2)
        Call modDC.hDC_DrawRect(imageDC, CInt(Fix(drawX / posScaleX)), CInt(Fix(drawY / posScaleY)), CInt(Fix(drawX2 / posScaleX)), CInt(Fix(drawY2 / posScaleY)), txColor, False)
    End Sub

    ''' <summary>
    ''' Draws an inline rule. This is the counterpart of the baseline rule, with the length added
    ''' along the inline axis and the width along the baseline axis before scaling to pixels.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawDIR(imageDC As IntPtr, pgWidth As Integer, pgHeight As Integer, ilPos As Integer, blPos As Integer, ilRotation As Integer, blRotation As Integer, txRuleLen As Integer, txRuleWid As Integer, txColor As Integer, posScaleX As Double, posScaleY As Double, lndOffsetIL As Integer, lndOffsetBL As Integer)

        Dim drawX As Integer, drawY As Integer
        Call modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL, blPos + lndOffsetBL, ilRotation, blRotation, pgWidth, pgHeight, drawX, drawY)
        Dim drawX2 As Integer, drawY2 As Integer
        Call modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL + txRuleLen, blPos + lndOffsetBL + txRuleWid, ilRotation, blRotation, pgWidth, pgHeight, drawX2, drawY2)
        Call modDC.hDC_DrawRect(imageDC, CInt(Fix(drawX / posScaleX)), CInt(Fix(drawY / posScaleY)), CInt(Fix(drawX2 / posScaleX)), CInt(Fix(drawY2 / posScaleY)), txColor, False)
    End Sub

    ''' <summary>
    ''' Chooses how to render one text run. An empty run returns. A font with no CS_FileName is
    ''' drawn by the missing-font routine. For TrueType and PFB outlines, the preferred face is the
    ''' installed converted family (only when PFM conversion is enabled), then the font's typeface
    ''' name, and otherwise the missing-font routine. A font technology other than 5, 30 or 31 draws
    ''' nothing.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText(imageDC As IntPtr, ByRef ptxTRNtextBytes() As Byte, ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont,
                                      pgWidth As Integer, pgHeight As Integer, PageDPIx As Integer, PageDPIy As Integer,
                                      imageDPIx As Integer, imageDPIy As Integer, repeatLength As Integer)

        If ptxTRNtextLength < 1 Then Exit Sub


        If currAFPfont.CS_FileName = "" Then Call AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy) : Exit Sub

        If currAFPfont.IsTTFobjectResource Then
            Dim isInstalled As Boolean = False

            If AFP2DC_EnablePFMconversion Then
                isInstalled = modDC.hDC_FontExists(imageDC, currAFPfont.InstalledFontInfo.FontFamilyNameInstalled)
            Else
                isInstalled = False
            End If

            If isInstalled Then
                Call AFP2DC_DoBPT_DrawText_TTF(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength, currAFPfont.InstalledFontInfo.FontFamilyNameInstalled, True)
            Else
                If modDC.hDC_FontExists(imageDC, currAFPfont.TypeFaceName) Then
                    Call AFP2DC_DoBPT_DrawText_TTF(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength, currAFPfont.TypeFaceName, True)
                Else
                    Call AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                End If
            End If

            ' TrueType object resources return here, so fntTechnology is never checked for them.
            Exit Sub
        End If


        Select Case currAFPfont.fntTechnology
            Case 5 '''' raster
                Call AFP2DC_DoBPT_DrawText_Raster_v3(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength)
            Case 31 '''' PFB outline
                Dim isInstalled As Boolean = False

                If AFP2DC_EnablePFMconversion Then
                    isInstalled = modDC.hDC_FontExists(imageDC, currAFPfont.InstalledFontInfo.FontFamilyNameInstalled)
                Else
                    isInstalled = False
                End If

                If isInstalled Then
                    Call AFP2DC_DoBPT_DrawText_PFB(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength, currAFPfont.InstalledFontInfo.FontFamilyNameInstalled, True)
                Else
                    If modDC.hDC_FontExists(imageDC, currAFPfont.TypeFaceName) Then
                        Call AFP2DC_DoBPT_DrawText_PFB(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength, currAFPfont.TypeFaceName, True)
                    Else
                        Call AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                    End If
                End If

            Case 30 '''' CID outline
                Dim tmpFont As System.Drawing.Font = Nothing
                ' GDI+ silently substitutes a fallback family when the requested name is not
                ' installed. Comparing the created font's Name with the requested name therefore
                ' tells whether the CID typeface is actually available.
                tmpFont = New System.Drawing.Font(currAFPfont.TypeFaceName, currAFPfont.mcfOutlinePointSize)
                If tmpFont.Name = currAFPfont.TypeFaceName Then
                    Call AFP2DC_DoBPT_DrawText_CID(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength)
                Else
                    Call AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                End If
                ' The font was built only to test availability and is disposed in every branch.
                tmpFont.Dispose()
                tmpFont = Nothing
        End Select
    End Sub
#End Region


End Class
