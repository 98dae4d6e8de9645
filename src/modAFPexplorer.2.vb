' Decodes AFP structured fields from the open file into readable multi-line text for display: IOCA
' image commands, code page index entries and font index entries, plus thin wrappers over modAFP
' conversions and explanations. Each expander reads a field header at a file offset with
' modAFP.AFPfile_ReadField and loads the field bytes with FileNum_Binary_GetBytes. Both use the
' shared AFPexp_FileName and AFPexp_FileNumber, so the file must already be open. The bytes are
' then decoded by modAFP helpers into text. GCGID names are passed through EBCDIC-to-ASCII
' conversion only while the main form's EBCDIC view menu item is checked.
Option Explicit On

Imports AFPexplorer.modAFPexplorer

Partial Module modAFPexplorer

    '===========================================================================================
    '   IDENTIFICATION DIVISION.
    '===========================================================================================
    ' Module/Form Name:  modAFPexplorer
    '
    ' Description: This module provides global functions and objects for the "AFP Explorer"
    '              application, including one-liners, UI, and interfaces to call the mainline
    '              "clsAFP" functions.
    '
    '******************************************************************************************

    Public Function AFPexp_GetExpandedData_IPD_2(ByVal afpFieldOffset As Long) As String
        '159...198 bytes
        Dim s As String = ""

        ' One builder collects the text for every consecutive image field walked below, so the
        ' result covers a whole run of fields, not just the one at the starting offset.
        Dim sb As New System.Text.StringBuilder

        Dim iFieldLen As Integer
        Dim fieldType As Integer
        Dim byts() As Byte
        Dim dataLengthRet As Integer
        Dim dataOffsetRet As Integer
        ' Carries across fields: the count of image-data bytes announced by an image data command
        ' that did not fit in its own field and are expected at the start of the next one.
        Dim dataContinue As Integer = 0 'filled in with overflow data length
        Dim fieldCount As Integer = 0
        Dim zCmd As Integer, zLen As Integer
        Dim zCmdStart As Integer
        Dim cmdExp As String
        Dim wid As Integer, hgt As Integer, wid0 As Integer, hgt0 As Integer
        Dim anArray() As Integer
        Dim encScheme As Byte
        Dim imageDataBytes() As Byte
        Dim bottomToTop As Boolean, bitsRightToLeft As Boolean, ridic As Boolean
        Dim bandIdx As Integer

        ' Walks consecutive fields from afpFieldOffset and stops at the first field whose type is
        ' not &HD3EEFB, so a run of such fields is expanded as one listing.
        Do
            modAFP.AFPfile_ReadField(AFPexp_FileName, afpFieldOffset, fieldType, iFieldLen, AFPexp_FileNumber, False)
            If fieldType <> &HD3EEFB Then Exit Do
            ReDim byts(0 To iFieldLen - 1)
            FileNum_Binary_GetBytes(AFPexp_FileNumber, afpFieldOffset, -1, byts)

            '' GET EACH COMMAND -----------------
            cmdExp = ""
            ' Commands begin at byte index 9, or at 8 when byte 3 is not &HD3, which shifts all
            ' command offsets one byte earlier.
            zCmdStart = 9
            If byts(3) <> &HD3 Then zCmdStart = zCmdStart - 1
            ReDim anArray(0)
            ReDim imageDataBytes(0)
            s = ""
            Do
                ' When the previous field left image data pending, those bytes lead this field.
                ' The code takes as many as remain here, up to the pending count, and skips past
                ' them before reading commands. Example: dataContinue=5000, iFieldLen=8200,
                ' zCmdStart=9 gives 8191 capped to 5000, so zCmdStart becomes 5009 and
                ' dataContinue 0.
                If dataContinue Then
                    dataLengthRet = iFieldLen - zCmdStart
                    If dataLengthRet > dataContinue Then dataLengthRet = dataContinue
                    sb.Append(Space(4) & "DataLength=" & dataLengthRet & "  <Continued ImageData>" & vbCrLf)
                    zCmdStart = zCmdStart + dataLengthRet
                    dataContinue = dataContinue - dataLengthRet
                    dataLengthRet = 0

                Else 'only print the "tag" if this is a NEW field (not a continued one)
                End If

                ' Reads the command code and its length at zCmdStart; zLen is later used to step
                ' to the next command.
                modAFP.AFPfield_ReadIOCAcommand_Bytes(byts, zCmdStart, zCmd, zLen)
                ' An unrecognised command code ends parsing of this field only; the outer loop
                ' still advances to the next field.
                If (Not modAFP.IOCA_GetCommandExplanation(zCmd, "", cmdExp)) Then Exit Do
                sb.Append(cmdExp & ":")

                ' Codes that only open or close a structure emit just their explanation; parameter
                ' commands append their decoded values indented by four spaces.
                Select Case zCmd
                    Case &H70 'begin segment
                        modAFP.IOCA_GetBEGINSEGMENTinfo_Bytes(byts, zCmdStart, zLen, s)
                        sb.Append(Space(4) & s)
                    Case &H71 'begin suppression
                    Case &H8C 'begin prepage
                    Case &H8D 'begin page
                    Case &H8E 'begin presentation space
                    Case &H8F 'begin object
                    Case &H91 'begin object environment
                    Case &H93 'ppres data
                    Case &H94
                        modAFP.IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(byts, zCmdStart, wid, hgt, wid0, hgt0)
                        sb.Append(Space(4) & wid & "x" & hgt & " @ " & wid0 & "x" & hgt0)
                    Case &H95
                        modAFP.IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(byts, zCmdStart, encScheme, bottomToTop, bitsRightToLeft, ridic)
                        s = modAFP.AFP_GetIOCAencodingString(encScheme) & _
                            "  BottomToTop=" & bottomToTop & _
                            "  BitsRightToLeft=" & bitsRightToLeft & _
                            "  RIDIC=" & ridic
                        sb.Append(Space(4) & s)
                    Case &H96
                        modAFP.IOCA_GetIDESIZEPARAMETERinfo_Bytes(byts, zCmdStart, wid)
                        sb.Append(Space(4) & wid)
                    Case &H97
                        modAFP.IOCA_GetIMAGELUTIDPARAMETERinfo_Bytes(byts, zCmdStart, wid)
                        sb.Append(Space(4) & wid)
                    ' Band bit counts are joined with commas and the trailing comma trimmed, e.g.
                    ' wid=3 with counts 8,8,8 gives "BandCount=3  BandBitCounts=8,8,8".
                    Case &H98
                        modAFP.IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(byts, zCmdStart, wid, anArray)
                        s = ""
                        For bandIdx = 0 To wid - 1
                            s = s & anArray(bandIdx) & ","
                        Next bandIdx
                        s = Left(s, Len(s) - 1)
                        sb.Append(Space(4) & "BandCount=" & wid & "  BandBitCounts=" & s)
                    Case &H9B
                        ' The shared locals are reused here with other meanings: bottomToTop holds
                        ' the additive flag, bitsRightToLeft the grey flag, encScheme the colour
                        ' model code, and wid, hgt, wid0, hgt0 the four component sizes.
                        modAFP.IOCA_GetIDESTRUCTUREinfo_Bytes(byts, zCmdStart, bottomToTop, bitsRightToLeft, encScheme, wid, hgt, wid0, hgt0)
                        s = modAFP.AFP_GetIOCAcolorModelCodeString(encScheme)
                        sb.Append(Space(4) & "Additive=" & bottomToTop & _
                            "  Grey=" & bitsRightToLeft & _
                            "  ColorModel=" & s & _
                            "  ComponentSizes=" & wid & "," & hgt & "," & wid0 & "," & hgt0)
                    Case &H9D 'data matrix paint
                    Case &H9E 'mask matrix paint
                    Case &H9F 'paint idx+idt subpicture
                    Case &HB5
                        modAFP.IOCA_GetTILEPOSITIONinfo_Bytes(byts, zCmdStart, wid, hgt)
                        sb.Append(Space(4) & wid & ", " & hgt)
                    Case &HB6
                        modAFP.IOCA_GetTILESIZEinfo_Bytes(byts, zCmdStart, zLen, wid, hgt, wid0)
                        sb.Append(Space(4) & wid & "x" & hgt)
                    Case &HB7
                    Case &HF6
                        modAFP.IOCA_GetSETBILEVELIMAGECOLORinfo_Bytes(byts, zCmdStart, wid, s)
                        sb.Append(Space(4) & s)
                    Case &HF7
                        modAFP.IOCA_GetFUNCTIONSETIDinfo_Bytes(byts, zCmdStart, wid)
                        sb.Append(Space(4) & wid)
                    Case &H92 'image data command
                        ' Called twice. The first call fills wid and hgt for the displayed
                        ' "hgt/wid" length. The second returns dataLengthRet and dataOffsetRet,
                        ' whose difference becomes the pending count for the next field. For
                        ' example, 10000 and 8180 leave 1820 bytes expected there.
                        modAFP.IOCA_GetIMAGEDATAinfo_Bytes(byts, iFieldLen, zCmdStart, imageDataBytes, wid, hgt)
                        sb.Append(Space(4) & "DataLength=" & hgt & "/" & wid & "  <Image Data>")
                        modAFP.IOCA_GetIMAGEDATAinfo_Bytes(byts, iFieldLen, zCmdStart, imageDataBytes, dataLengthRet, dataOffsetRet)
                        dataContinue = dataLengthRet - dataOffsetRet
                    Case &H9C ''band image data
                        ' Same two-call pattern as the image data command, with the band number
                        ' taken from the first call and 0 passed on the second.
                        modAFP.IOCA_GetBANDIMAGEDATAinfo_Bytes(byts, zCmdStart, wid0, imageDataBytes, wid, hgt)
                        sb.Append(Space(4) & "BandNumber=" & wid0 & _
                            "  DataLength=" & hgt & "/" & wid & "  <ImageData>")
                        modAFP.IOCA_GetBANDIMAGEDATAinfo_Bytes(byts, zCmdStart, 0, imageDataBytes, dataLengthRet, dataOffsetRet)
                        dataContinue = dataLengthRet - dataOffsetRet
                        If (dataOffsetRet = 0) Or (dataLengthRet = 0) Then dataOffsetRet = dataOffsetRet
                    Case &HB8
                    Case &HBB
                    Case &HCE
                    Case Else
                        sb.Append(Space(4) & "<Image Data>")
                End Select

                '' CLOSE EXPLANATION . . continued lines too
                sb.Append(vbCrLf)
                ' Moves to the next command in this field; the inner loop ends once the offset
                ' reaches the field length.
                zCmdStart = zCmdStart + zLen

            Loop While zCmdStart < iFieldLen
            ' The field length is also the distance to the next field's offset, so the next
            ' ReadField lands on the following field.
            afpFieldOffset = afpFieldOffset + iFieldLen
            fieldCount = fieldCount + 1

        Loop

        '' assign the string to the object!!
        s = sb.ToString
        Return s

    End Function

    ''' <summary>
    ''' Delegates to modAFP for the string conversion; kept as a module-level entry point for
    ''' callers in this application.
    ''' </summary>
    Public Function AFPexp_ASCIItoEBCDIC(ByVal inpStr As String) As String
        AFPexp_ASCIItoEBCDIC = modAFP.AFP_ascii2ebcdic_String(inpStr)
    End Function

    Public Function AFPexp_EBCDICtoASCII(ByVal inpStr As String) As String
        AFPexp_EBCDICtoASCII = modAFP.AFP_ebcdic2ascii_String(inpStr)
    End Function

    ''' <summary>
    ''' Passes straight through to modAFP; all three ByRef outputs are filled by that call.
    ''' </summary>
    Public Sub zAFPexp_GetFieldExplanation(ByVal afpFieldCode As Integer, ByRef fieldType As String, ByRef fieldExplanation As String, ByRef indentLevelChange As Integer)
        modAFP.AFP_GetFieldExplanation(afpFieldCode, fieldType, fieldExplanation, indentLevelChange)
    End Sub


    ''' <summary>
    ''' Returns "" without touching the file when the given name is blank. Otherwise it reads the
    ''' comments from the shared AFPexp_FileName rather than from the name passed in. The helper's
    ''' Boolean result is ignored.
    ''' </summary>
    Public Function AFPexp_GetInitialComments(ByVal theAFPfileName As String, ByRef commentsAreEBCDIC As Boolean) As String
        Dim dummy As Boolean
        Dim z As String = ""

        'if "file name" is blank, then don't bother. . just exit!
        If theAFPfileName = "" Then
            AFPexp_GetInitialComments = ""
            Exit Function
        End If

        ' Reset first so a caller sees False when no comments are found or the text is not
        ' detected as EBCDIC.
        commentsAreEBCDIC = False
        dummy = modAFP.AFPfile_GetInitialComments(AFPexp_FileName, z)

        ' Null characters become spaces so the returned text can be shown and tested as ordinary
        ' text.
        z = Replace(z, vbNullChar, " ")

        If Len(z) > 0 Then
            If modAFP.AFP_IsTextEbcdic(z) Then commentsAreEBCDIC = True
        End If

        AFPexp_GetInitialComments = z

    End Function

    ''' <summary>
    ''' Lists each GCGID and code point of a code page index field, one per line. cpdCodepointLen is
    ''' both passed to the helper and added to 9 to give the offset where entries start.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_CPI(ByVal afpFieldOffset As Long, ByVal cpdCodepointLen As Integer) As String

        Dim x As Integer
        Dim a As Integer
        Dim sb As New System.Text.StringBuilder

        Dim do_rFieldLen As Integer           'object resource data length (EXCLUDES record header!)
        Dim do_rFieldType As Integer
        Dim byts() As Byte
        Dim intArrCount As Integer

        Dim gcgidArr() As String
        Dim cpArr() As Integer
        Dim unitArr() As Byte

        'GET CPI RESOURCE LENGTH, AND ACTUAL RESOURCE DATA
        Call modAFP.AFPfile_ReadField(AFPexp_FileName, afpFieldOffset, do_rFieldType, do_rFieldLen, AFPexp_FileNumber, False)
        ReDim byts(0 To do_rFieldLen - 1)
        Call FileNum_Binary_GetBytes(AFPexp_FileNumber, afpFieldOffset, -1, byts)

        x = cpdCodepointLen

        ReDim gcgidArr(0)
        ReDim cpArr(0)
        ReDim unitArr(0)

        '&h24 06 00 00  + 4 bytes for each paramater (BEGIN PARAM, CODEPOINT, UNITBASE, & UNITIDX)
        Call modAFP.AFP_GetCPIinfo_Bytes(byts, do_rFieldLen, x, 9 + x, gcgidArr, cpArr, unitArr, intArrCount)
        ' With intArrCount of 0 the upper bound is -1 and no lines are produced, so the result is
        ' "".
        x = intArrCount - 1
        For a = 0 To x

            ' Converts each GCGID from EBCDIC only while the EBCDIC view is enabled; otherwise
            ' names are shown as read.
            If frmMain.mnuView_Ebcdic.Checked = True Then
                gcgidArr(a) = modAFP.AFP_ebcdic2ascii_String(gcgidArr(a))
            End If

            sb.Append("GCGID=" & gcgidArr(a) & " CodePoint=" & cpArr(a) & vbCrLf)

        Next

        AFPexp_GetExpandedData_CPI = sb.ToString
        sb = Nothing

    End Function

    ''' <summary>
    ''' Has no body, so it always returns the Boolean default, False.
    ''' </summary>
    Public Function AFPexp_GetFontInfo_AFP(ByVal bfnOffset As Long) As Boolean

    End Function

    ''' <summary>
    ''' Lists, for each character in a font index field, its GCGID with increment, ascender,
    ''' descender, baseline offset, FNM index and A/B/C spaces, one per line.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_FNI(ByVal afpFieldOffset As Long) As String

        Dim a As Integer, dd As Integer, r As Integer

        Dim byts() As Byte
        Dim gcgidArr(0) As String

        Dim fieldType As Integer
        Dim fieldLen As Integer
        Dim sAscender As Integer, sDescender As Integer
        Dim sIncrement As Integer, zBLoffset As Integer, sFNMindex As Integer
        Dim a0 As Integer, a1 As Integer, a2 As Integer
        ' Starts the result empty so the concatenation below builds on it, and a field with no
        ' characters returns "".
        AFPexp_GetExpandedData_FNI = ""
        modAFP.AFPfile_ReadField(AFPexp_FileName, afpFieldOffset, fieldType, fieldLen, AFPexp_FileNumber, False)
        ReDim byts(0 To fieldLen - 1)
        FileNum_Binary_GetBytes(AFPexp_FileNumber, afpFieldOffset, -1, byts)

        ' Sizes gcgidArr and returns the character count in dd; character properties are then
        ' fetched by the same zero-based index a.
        Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(byts, fieldLen, gcgidArr, dd)
        r = dd - 1
        For a = 0 To r
            Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(byts, a, sIncrement, sAscender, sDescender, sFNMindex, a0, a1, a2, zBLoffset)
            If frmMain.mnuView_Ebcdic.Checked = True Then
                gcgidArr(a) = modAFP.AFP_ebcdic2ascii_String(gcgidArr(a))
            End If
            AFPexp_GetExpandedData_FNI = AFPexp_GetExpandedData_FNI & _
                             "GCGID=" & gcgidArr(a) & " " & _
                             "Inc=" & sIncrement & " " & _
                             "Ascender=" & sAscender & " " & _
                             "Descender=" & sDescender & " " & _
                             "BLoffset=" & zBLoffset & " " & _
                             "FNMindex=" & sFNMindex & " " & _
                             "ABC=" & a0 & "," & _
                             a1 & "," & _
                             a2 & vbCrLf

        Next

    End Function


End Module
