' Turns one AFP structured field into a single readable line for an explorer display. The one
' function dispatches on the field's three-byte type code and hands the raw bytes to a matching
' modAFP extraction routine, which fills ByRef outputs. Text outputs are optionally passed through
' the EBCDIC-to-ASCII converter, then joined into labelled name=value text. A shared pool of
' scratch locals carries each case's outputs, so their meaning changes from case to case. A few
' codes get hex dumps or fixed placeholders instead of decoded content, and every result has NUL
' characters and outer spaces removed before it is returned.
Partial Module modAFPexplorer

    ''' <summary>
    ''' Returns the display text for one field: fieldType picks the Case, fieldData and fieldLength
    ''' go to the extraction routine, and dataIsEBCDIC decides whether extracted names and comments
    ''' are converted before display. Numeric outputs are never converted. A type code with no Case,
    ''' or with an empty Case, leaves info as "", so the caller gets an empty string rather than an
    ''' error.
    ''' </summary>
    Public Function AFPexp_GetAFPfieldInformation(ByVal fieldType As Integer, ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal dataIsEBCDIC As Boolean) As String
        ' These integers are general-purpose out slots reused by every Case, and their names say
        ' little about their role. In the PGD case s2 and scratch hold the size while s1 and s3
        ' hold the DPI, but in MDD the roles swap. Read each Case's own label string to know what
        ' a slot means there.
        Dim s0, s1, s2, s3, s4, scratch As Integer
        Dim bitDepth, primaryCS, secondaryCS As Integer
        Dim Name1, Name2, Name4, xDPI, yDPI, HeightMultiplier, rgbValue As Integer
        Dim flagA, flagB, flagC, flagD As Boolean
        Dim ModuleWidth, ElementHeight, WideToNarrowRatio As Double
        Dim NominalVertSize, MaxVertSize, MinVertSize, ULwidth As Double
        Dim codePageID As UInteger
        Dim byteOffset As Long
        ' Every string starts as "" rather than Nothing, so cases that only fill some of the out
        ' strings can still concatenate and compare them without null checks.
        Dim str As String = "", temp As String = "", str2 As String = "", str3 As String = "", str4 As String = ""
        Dim str5 As String = "", str6 As String = "", str7 As String = "", str8 As String = ""
        Dim objTypeName As String = "", typeOID As String = "", info As String = ""
        ' The arrays start with a single element each. The loops below index them up to counts or
        ' UBound values that come back from the extraction calls, so they rely on those calls to
        ' size the arrays to match.
        Dim ObjN(0), CP(0), CS(0) As String
        Dim ObjXpos(0), ObjYpos(0), ObjRot(0), ObjID(0) As Integer
        Dim objVariableSpacing(0) As Boolean
        Dim PtSize(0) As Double
        Dim ObjOffset(0) As Long
        ' Doubles as a byte buffer for PTX text, IPD image bytes and BDA barcode data, depending
        ' on the Case.
        Dim imageData(0) As Byte
        Dim bscType As Byte
        ' Receives colour-space component values from the PGD, OBD and IDD extractors. The
        ' component lists printed in those cases read fixed indices from it.
        Dim CompArray As List(Of Integer) = New List(Of Integer)

        ' Only one Case runs per call, so locals such as temp and info are still at their initial
        ' values when a Case starts. The labels on the Case lines name the field each code is
        ' handled as.
        Select Case fieldType
            Case &HD3EEEE 'NOP
                modAFP.AFP_GetNOPinfo_Bytes(fieldData, fieldLength, str)
                ' The same pattern repeats below: extract first, then convert only when
                ' dataIsEBCDIC is set, so ASCII input is displayed untouched.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A89B 'BPT
                modAFP.AFP_GetBPTinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                ' In a single-line If, every colon-separated statement is covered by the
                ' condition, so both conversions run only for EBCDIC data. The timestamp parts
                ' str2 and str3 are shown as returned and never converted.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3EE9B 'PTX
                ' The PTX text comes back as raw bytes in imageData, with their count in s2,
                ' instead of as a string.
                modAFP.AFP_GetPTXinfo_Text_Bytes(fieldData, fieldLength, imageData, s2, True, -1)
                ' Pre-sizes the string to s2 characters so each Mid assignment below overwrites
                ' one position; with s2 = 0 the string stays empty and the loop body never runs.
                str = Space(s2)
                ' Copies byte i-1 into character i because Mid is 1-based while the array is
                ' 0-based. For example, bytes 72,73 become "HI" when the data is already ASCII.
                For s0 = 1 To s2
                    Mid(str, s0, 1) = Chr(imageData(s0 - 1))
                Next s0
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A99B 'EPT
                modAFP.AFP_GetEPTinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8D9 'BSG
                modAFP.AFP_GetBSGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9D9 'ESG
                modAFP.AFP_GetESGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8C6 'BRG
                modAFP.AFP_GetBRGinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3, str4)
                ' Three strings are converted here (name, comment and document name); the
                ' timestamp parts str3 and str4 are left as returned.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp) : str2 = modAFP.AFP_ebcdic2ascii_String(str2)
                info = str + "  Comment=" + temp + "  BeginDocumentName=" + str2 + "  TimeStamp=" + str3 + " " + str4
            Case &HD3A8CE 'BR
                modAFP.AFP_GetBRinfo_Bytes(fieldData, fieldLength, str, temp, 0)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str + "  Type=" + temp
            Case &HD3A9CE 'ER
                modAFP.AFP_GetERinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8A5 'BPF
                modAFP.AFP_GetBPFinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8A8 'BDT
                modAFP.AFP_GetBDTinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8AF 'BPG
                ' The name lands in temp and the medium-map name in str, which is why temp is
                ' printed first. s2 and scratch carry the two numeric page values appended after.
                modAFP.AFP_GetBPGinfo_Bytes(fieldData, fieldLength, temp, str, s2, scratch)
                If dataIsEBCDIC Then temp = modAFP.AFP_ebcdic2ascii_String(temp)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = temp + "  MM=" + str
                info &= "  MMpageNum=" & s2
                info &= "  PGPrepeatgroup=" & scratch
            Case &HD3A8C9 'BAG
                modAFP.AFP_GetBAGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3B18A 'MCF-1
                ' MCF-1 entries are listed without point sizes, unlike the MCF case further down,
                ' even though PtSize is filled by the same kind of call.
                modAFP.AFP_GetMCF1info_Bytes(fieldData, fieldLength, ObjN, CP, CS, PtSize, s2, scratch)
                temp = ""
                ' scratch is used as an inclusive upper index, so entries 0 through scratch are
                ' visited. An entry counts as empty when its text is blank after every "@" is
                ' removed and the result is trimmed.
                For s0 = 0 To scratch
                    ' A non-blank coded-font name takes priority. Only when it is blank does the
                    ' code-page/character-set pair get shown, and only when the character set is
                    ' non-blank. For example, entry 2 with only CP and CS set yields "2:(CP=...
                    ' CS=...)  ".
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        If dataIsEBCDIC Then str = "(CF=" + modAFP.AFP_ebcdic2ascii_String(ObjN(s0)) + ")" Else str = "(CF=" + ObjN(s0) + ")"
                        temp = temp & s0 & ":" & str & "  "
                    ElseIf Trim(Replace(CS(s0), "@", "")) <> "" Then
                        If dataIsEBCDIC Then str = "(CP=" + modAFP.AFP_ebcdic2ascii_String(CP(s0)) + " CS=" + modAFP.AFP_ebcdic2ascii_String(CS(s0)) + ")" Else str = "(CP=" + CP(s0) + " CS=" + CS(s0) + ")"
                        temp = temp & s0 & ":" & str & "  "
                    End If
                Next s0
                info = temp
            Case &HD3A6AF 'PGD
                ' bscType returns the background colour-space code, and CompArray returns its
                ' component values.
                modAFP.AFP_GetPGDinfo_Bytes(fieldData, s2, scratch, s1, s3, bscType, CompArray)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3
                ' A zero colour-space code means nothing is added beyond size and DPI.
                If bscType > 0 Then
                    info = info + "  Bkgd_ColorSpace=" + modAFP.ColorSpaceCodeToName(bscType)
                    ' The number of components printed depends on the code: 1 prints three, 4, 6
                    ' and 8 print four, and 64 prints two. Codes 5 and 7 add only the colour-space
                    ' name. Any other non-zero code also prints just the name. Each listed count
                    ' must not exceed what the extractor put into CompArray, or the index read
                    ' fails.
                    Select Case bscType
                        Case 1 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2)
                        Case 4 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 6 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 8 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 64 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1)
                        Case 5
                        Case 7
                    End Select
                End If

            Case &HD3A9C9 'EAG
                modAFP.AFP_GetEAGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9AF 'EPG
                modAFP.AFP_GetEPGinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9A8 'EDT
                modAFP.AFP_GetEDTinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9A5 'EPF
                modAFP.AFP_GetEPFinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A87B 'BII
                modAFP.AFP_GetBIIinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A77B 'IOC
                ' IOC returns a position pair in s2/scratch and an X/Y rotation pair in s1/s3.
                modAFP.AFP_GetIOCinfo_Bytes(fieldData, s2, scratch, s1, s3)
                info = "Position=" & s2 & "," & scratch & "  XYrotation=" & s1 & "," & s3
            Case &HD3A67B 'IID
                modAFP.AFP_GetIIDinfo_Bytes(fieldData, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS)
                ' bitDepth and primaryCS are reused here for the default cell size, and
                ' secondaryCS for the colour code. Only the label text shows what each slot means
                ' in this Case.
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3 & "  DefaultCellSize=" & bitDepth & "x" & primaryCS & "  ColorCode=" & secondaryCS
            Case &HD3AC7B 'ICP
                modAFP.AFP_GetICPinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, primaryCS)
                info = "Position=" & s2 & "," & scratch & "  Size=" & s1 & "x" & s3 & "  FillSize=" & bitDepth & "x" & primaryCS
            ' This code gets a fixed placeholder instead of decoding its payload.
            Case &HD3EE7B
                info = "<Image Data>"
            Case &HD3A97B 'EII
                modAFP.AFP_GetEIIinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3AB8A 'MCF
                ' The layout matches MCF-1 above, with one addition: each non-empty entry also
                ' shows its point size.
                modAFP.AFP_GetMCFinfo_Bytes(fieldData, fieldLength, ObjN, CP, CS, PtSize, s2, scratch)
                temp = ""
                For s0 = 0 To scratch
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        If dataIsEBCDIC Then
                            str = "(CF=" + modAFP.AFP_ebcdic2ascii_String(ObjN(s0))
                            ' A zero point size is left out. Otherwise it is formatted with one
                            ' decimal, so 12 becomes "12.0" and 0.5 becomes "0.5". The Trim only
                            ' affects leading or trailing spaces of the text built so far.
                            If PtSize(s0) <> 0 Then str = Trim(str) + " PtSz=" + Format(PtSize(s0), "#0.0")
                            str += ")"
                        Else
                            str = "(CF=" + ObjN(s0)
                            If PtSize(s0) <> 0 Then str = Trim(str) + " PtSz=" + Format(PtSize(s0), "#0.0")
                            str += ")"
                        End If
                        temp = temp & s0 & ":" & str & "  "
                    ElseIf Trim(Replace(CS(s0), "@", "")) <> "" Then
                        If dataIsEBCDIC Then
                            ' The code page and character set are both converted when the data is
                            ' EBCDIC, matching the coded-font branch above.
                            str = "(CP=" + modAFP.AFP_ebcdic2ascii_String(CP(s0)) + " CS=" + modAFP.AFP_ebcdic2ascii_String(CS(s0))
                            If PtSize(s0) <> 0 Then str = Trim(str) + " PtSz=" + Format(PtSize(s0), "#0.0")
                            str += ")"
                        Else
                            str = "(CP=" + CP(s0) + " CS=" + CS(s0)
                            If PtSize(s0) <> 0 Then str = Trim(str) + " PtSz=" + Format(PtSize(s0), "#0.0")
                            str += ")"
                        End If
                        temp = temp & s0 & ":" & str & "  "
                    End If
                Next s0
                info = temp

            Case &HD3A8CD 'BFM
                modAFP.AFP_GetBFMinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                ' The timestamp strings str2 and str3 are not converted; only the name and comment
                ' are.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3A8CC 'BMM
                modAFP.AFP_GetBMMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3ACAF 'PGP-1
                modAFP.AFP_GetPGP1info_Bytes(fieldData, s2, scratch)
                info = "Position=" & s2 & "," & scratch
            Case &HD3B1AF 'PGP
                ' s2 is the entry count. The five arrays are read in parallel, so index i of each
                ' describes the same page position entry.
                modAFP.AFP_GetPGPinfo_Bytes(fieldData, fieldLength, ObjXpos, ObjYpos, ObjRot, ObjID, objVariableSpacing, s2)
                info = ""
                ' The loop runs from 0 to s2-1 but labels entries from 1, so the first entry
                ' prints as "1:(...)". When s2 is 0 the loop does not run and info stays empty.
                For s0 = 0 To (s2 - 1)
                    info = info & (s0 + 1) & ":(X=" & ObjXpos(s0) & "  Y=" & ObjYpos(s0) & "  Rot=" & ObjRot(s0) & "  N=" & ObjID(s0) & "  BackSide=" & objVariableSpacing(s0) & ")  "
                Next s0
            Case &HD3A688 'MDD
                modAFP.AFP_GetMDDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth)
                ' The MDD extractor returns DPI in s2/scratch and size in s1/s3, the reverse of
                ' PGD, so the label order here is deliberate.
                info = "Size=" & s1 & "x" & s3 & "  DPI=" & s2 & "x" & scratch & "  Orientation=" & bitDepth
            Case &HD3A288 'MCC
                modAFP.AFP_GetMCCinfo_Bytes(fieldData, s2)
                info = "NumCopies=" & s2
            Case &HD3A788 'MMC
                ' Outputs: flagA is the jog flag, s2 the duplex code, scratch the N-up value, s1
                ' the tray and s3 the quality. ObjXpos carries overlay IDs, with bitDepth as their
                ' presence count and primaryCS as a suppression ID.
                modAFP.AFP_GetMMCinfo_Bytes(fieldData, fieldLength, flagA, s2, scratch, s1, s3, ObjXpos, bitDepth, primaryCS)
                info = "Jog="
                If flagA Then info = info + "True" Else info = info + "False"
                info = info + "  Duplex="
                ' Only duplex codes 0, 1 and 2 have names. Any other value leaves "Duplex=" with
                ' nothing after it.
                If s2 = 0 Then
                    info = info + "No"
                ElseIf s2 = 1 Then
                    info = info + "Normal"
                ElseIf s2 = 2 Then
                    info = info + "Tumble"
                End If
                info = info & "  nUP=" & scratch & "  TrayNum=" & s1 & "  Quality=" & s3
                ' A suppression ID is shown only when it is positive, so 0 means none is reported.
                If primaryCS > 0 Then info = info & "  SupressionID=" & primaryCS
                ' The overlay list is added only when bitDepth is positive, but it then walks
                ' every slot of ObjXpos up to UBound rather than counting with bitDepth. The
                ' trailing space is trimmed before the closing bracket, giving for example
                ' "OverlayIDs:(3 7)".
                If bitDepth > 0 Then
                    info = info + "  OverlayIDs:("
                    For s0 = 0 To UBound(ObjXpos, 1)
                        info = info & ObjXpos(s0) & " "
                    Next s0
                    info = Trim(info) + ")"
                End If
            Case &HD3ABCD 'MMD
                ' ObjN holds destination names and CP holds destination IDs; scratch is the last
                ' index to visit.
                modAFP.AFP_GetMMDinfo_Bytes(fieldData, fieldLength, ObjN, CP, s2, scratch)
                temp = ""
                For s0 = 0 To scratch
                    ' str is reset for each entry, so an entry with neither name nor ID still adds
                    ' a two-space separator to temp.
                    str = ""
                    If dataIsEBCDIC Then
                        If ObjN(s0) <> "" Then str = str + "DestName=" + modAFP.AFP_ebcdic2ascii_String(ObjN(s0))
                        If CP(s0) <> "" Then str = str + " DestID='" + modAFP.AFP_ebcdic2ascii_String(CP(s0)) + "'"
                    Else
                        If ObjN(s0) <> "" Then str = str + "DestName=" + ObjN(s0)
                        If CP(s0) <> "" Then str = str + " DestID='" + CP(s0) + "'"
                    End If
                    temp = temp + str + "  "
                Next s0
                info = temp

            Case &HD3A9CC 'EMM
                modAFP.AFP_GetEMMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9CD 'EFM
                modAFP.AFP_GetEFMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9C6 'ERG
                modAFP.AFP_GetERGinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3ABCC 'IMM
                modAFP.AFP_GetIMMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8FB 'BIM
                modAFP.AFP_GetBIMinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3ABFB 'MIO
                ' Only the mapping code is extracted; it is turned into text by the shared
                ' image-mapping lookup, which the MGO, MBC and MCD cases also use.
                modAFP.AFP_GetMIOinfo_Bytes(fieldData, fieldLength, bscType)
                info = "Image-to-Object Mapping Type='" + modAFP.AFP_GetImageMappingCodeString(bscType) + "'"
            Case &HD3A8C7 'BOG
                modAFP.AFP_GetBOGinfo_Bytes(fieldData, fieldLength, str, temp)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp
            Case &HD3A66B 'OBD
                ' bitDepth is shown as the descriptor position. The colour-space handling below is
                ' the same as in the PGD case.
                modAFP.AFP_GetOBDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, bscType, CompArray)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3 & "  DescriptorPos=" & bitDepth
                If bscType > 0 Then
                    info = info + "  Bkgd_ColorSpace=" + modAFP.ColorSpaceCodeToName(bscType)
                    Select Case bscType
                        Case 1 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2)
                        Case 4 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 6 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 8 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 64 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1)
                        Case 5
                        Case 7
                    End Select
                End If

            Case &HD3AC6B 'OBP
                ' OBP returns eight values in order: area position X/Y, area rotation X/Y, content
                ' position X/Y and content rotation X/Y. The trailing 0 is a fixed argument to the
                ' extractor.
                modAFP.AFP_GetOBPinfo_Bytes(fieldData, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS, s4, 0)
                info = "AreaPosition=" & s2 & "," & scratch & "  AreaXYrotation=" & s1 & "," & s3 & "  ContentPosition=" & bitDepth & "," & primaryCS & "  ContentXYrotation=" & secondaryCS & "," & s4
            Case &HD3A6FB 'IDD
                ' bitDepth carries the function set here. The colour-space block below matches PGD
                ' and OBD except for its label.
                modAFP.AFP_GetIDDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, bscType, CompArray)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3 & "  FunctionSet=" & bitDepth
                If bscType > 0 Then
                    ' This label starts with a single space rather than two, unlike the matching
                    ' PGD and OBD lines.
                    info = info + " Bi-Level_ColorSpace=" + modAFP.ColorSpaceCodeToName(bscType)
                    Select Case bscType
                        Case 1 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2)
                        Case 4 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 6 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 8 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1) & "," & CompArray(2) & "," & CompArray(3)
                        Case 64 : info = info & "  Components=" & CompArray(0) & "," & CompArray(1)
                        Case 5
                        Case 7
                    End Select
                End If
            Case &HD3EEFB 'IPD
                ' Only a few of the many outputs are displayed: the size in s2/scratch, the DPI in
                ' s1/s3, the bit depth, the encoding code in bscType, the image data length in
                ' primaryCS, and the image-data flag flagC.
                modAFP.AFP_GetIPDinfo_Bytes(fieldData, fieldLength, bscType, flagA, flagB, flagD, s2, scratch, s1, s3, bitDepth, primaryCS, imageData, primaryCS, flagC)
                info = ""
                ' Each part is added only when its values are positive. When Size is skipped, the
                ' text starts with two spaces, which the final Trim removes.
                If s2 > 0 And scratch > 0 Then info = info & "Size=" & s2 & "x" & scratch
                If s1 > 0 And s3 > 0 Then info = info & "  DPI=" & s1 & "x" & s3
                If bitDepth > 0 Then info = info & "  BitDepth=" & bitDepth
                ' The encoding code is translated by a lookup, and 0 means no encoding name is
                ' shown.
                If bscType > 0 Then info = info + "  Encoding='" + modAFP.AFP_GetIOCAencodingString(bscType) + "'"
                If primaryCS > 0 Then info = info & "  ImageDataLen=" & primaryCS
                If flagC Then info = info + "  <Image Data>"
            Case &HD3A9FB 'EIM
                modAFP.AFP_GetEIMinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8BB 'BGR
                modAFP.AFP_GetBGRinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3ABBB 'MGO
                ' The same mapping-code lookup as MIO; only the field being decoded differs.
                modAFP.AFP_GetMGOinfo_Bytes(fieldData, fieldLength, bscType)
                info = "Image-to-Object Mapping Type='" + modAFP.AFP_GetImageMappingCodeString(bscType) + "'"
            Case &HD3A6BB 'GDD
                modAFP.AFP_GetGDDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, primaryCS)
                ' GDD fills its slots in a different order from the label order: s1, s3, bitDepth
                ' and primaryCS hold the window edges, while s2 and scratch hold the DPI pair
                ' printed last.
                info = "WinLeft=" & s1 & "  WinRight=" & s3 & "  WinBottom=" & bitDepth & "  WinTop=" & primaryCS & "  WinDPI=" & s2 & "x" & scratch
            Case &HD3A9C7 'EOG
                modAFP.AFP_GetEOGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            ' Like the image-data code above, this graphics-data code gets a placeholder instead
            ' of decoding its payload.
            Case &HD3EEBB
                info = "<Graphics Data>"
            Case &HD3A9BB 'EGR
                modAFP.AFP_GetEGRinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8C5 'BFG
                modAFP.AFP_GetBFGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9C5 'EFG
                modAFP.AFP_GetEFGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3B19B 'PTD
                modAFP.AFP_GetPTDinfo_Bytes(fieldData, s2, scratch, s1, s3)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3
            Case &HD3A88A 'BCF
                modAFP.AFP_GetBCFinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A98A 'ECF
                modAFP.AFP_GetECFinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A78A 'CFC
                modAFP.AFP_GetCFCinfo_Bytes(fieldData, s2)
                info = "CFIrepeatLen=" & s2

            Case &HD38C8A 'CFI
                ' The CFI extractor returns the character set in str and the code page in temp,
                ' but the display lists the code page first.
                modAFP.AFP_GetCFIinfo_Bytes(fieldData, str, temp, s2, scratch, s1)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                If dataIsEBCDIC Then temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = "CodePage=" & temp & "  CharSet=" & str & "  OutlinePtSize=" & s2 & "  OutlineHscale=" & scratch & "  DBCSsection=" & s1
            Case &HD3A889 'BFN
                modAFP.AFP_GetBFNinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A989 'EFN
                modAFP.AFP_GetEFNinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A789 'FNC
                ' The extractor fills sixteen outputs. Only the maximum width and height, the DPI
                ' pair, the byte alignment, the pattern size, the technology code and the transfer
                ' DPI pair are displayed.
                modAFP.AFP_GetFNCinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS, s4, Name1, Name2, Name4, bscType, xDPI, yDPI)
                info = "MaxW=" & s2 & "  MaxH=" & scratch & "  DPI=" & s1 & "x" & s3 & "  ByteAlign=" & bitDepth & "  PatternsSize=" & Name4 & "  FontTechnology=" & modAFP.FOCA_GetFontTechnologyCodeString(bscType) & " XfrDPI=" & xDPI & "x" & yDPI
            Case &HD38C89 'FNI
                ' First pass: collects the character names into ObjN and their count into s2.
                modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(fieldData, fieldLength, ObjN, s2)
                info = ""
                For s0 = 0 To s2 - 1
                    ' Second pass, per entry: the zero literals fill output positions that are not
                    ' needed here. The value that comes back in scratch is printed as the key for
                    ' the name at the same index.
                    modAFP.AFP_GetFNIinfo_CharProps_Bytes(fieldData, s0, 0, 0, 0, scratch, 0, 0, 0, 0)
                    str = ObjN(s0)
                    If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                    ' Builds "key=name, " pairs. For example, keys 5 and 6 give "5=A, 6=B, "
                    ' before the tidy-up below.
                    info = info & scratch & "=" & str & ", "
                Next s0
                ' Drops the final ", " separator. With no entries info is "", Right returns "",
                ' and nothing changes.
                If Right(info, 2) = ", " Then info = Left(info, Len(info) - 2)
            Case &HD3A689 'FND
                ' The three point sizes are Doubles and are printed with a "pt" suffix. The four
                ' flags become words inside the Flags bracket.
                modAFP.AFP_GetFNDinfo_Bytes(fieldData, str, s2, scratch, NominalVertSize, flagA, flagB, flagC, flagD, MaxVertSize, MinVertSize)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                ' NULs are removed from the face name before trimming, because padding may be NUL
                ' characters rather than spaces.
                info = "FaceName=" & Trim(Replace(str, Chr(0), "")) & "  WeightClass=" & s2 & "  WidthClass=" & scratch & "  MaxVertSize=" & MaxVertSize & "pt  NominalVertSize=" & NominalVertSize & "pt  MinVertSize=" & MinVertSize & "pt  Flags=("
                If flagA Then info = info + "Italic "
                If flagB Then info = info + "Underlined "
                If flagC Then info = info + "Hollow "
                If flagD Then info = info + "OverStruck "
                ' Trim removes the space left after the last flag word. With no flags set the text
                ' ends in "Flags=(" and becomes "Flags=()".
                info = Trim(info) + ")"
            Case &HD3EE89
                info = "<Character Data>"
            Case &HD3A289 'FNM
                info = ""
                ' Entries are fetched one index at a time, up to 65536 of them. The loop ends
                ' early when the extractor reports -1 in all three outputs, which it uses to mean
                ' there is no entry at that index.
                For s0 = 0 To 65535
                    modAFP.AFP_GetFNMinfo_Bytes(fieldData, fieldLength, s0, s2, scratch, byteOffset)
                    If s2 = -1 And scratch = -1 And byteOffset = -1 Then Exit For
                    ' Each entry prints as "index=value1xvalue2". byteOffset is only checked for
                    ' the end marker and is not displayed.
                    info = info & s0 & "=" & s2 & "x" & scratch & ", "
                Next s0
                If Right(info, 2) = ", " Then info = Left(info, Len(info) - 2)
            ' An empty Case still matches its code, so info stays "" and the function returns an
            ' empty string, just as for an unlisted code.
            Case &HD3AB89
            Case &HD3AE89 'FNO
                ' Nine numeric outputs come back in fixed order and are printed with their labels.
                ' Name1 is reused for the figure space increment.
                modAFP.AFP_GetFNOinfo_Bytes(fieldData, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS, s4, Name1)
                info = "CharRotation=" & s2 & "  SpaceCharInc=" & scratch & "  FNInumber=" & s1 & "  UniformCharInc=" & s3 & "  NominalCharInc=" & bitDepth & "  UniformBLoffset=" & primaryCS & "  UniformAspace=" & secondaryCS & " EMspaceInc=" & s4 & " FigureSpaceInc=" & Name1
            Case &HD3AC89 'FNP
                ' ULwidth is a Double, so it prints with whatever decimals the conversion gives,
                ' while the other three values are integers.
                modAFP.AFP_GetFNPinfo_Bytes(fieldData, s2, scratch, s1, ULwidth)
                info = "MaxAscender=" & s2 & "  MaxDescender=" & scratch & "  ULposition=" & s1 & "  ULwidth=" & ULwidth
            Case &HD3A887 'BCP
                modAFP.AFP_GetBCPinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A987 'ECP
                modAFP.AFP_GetECPinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A787 'CPC
                ' The 0 literal fills an output position that is not displayed. flagA tells
                ' whether the default character name is valid and prints as True or False.
                modAFP.AFP_GetCPCinfo_Bytes(fieldData, str, 0, s2, scratch, flagA)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = "SpaceCharVal=" & s2 & "  DefaultCharName=" & str & "  DefaultCharValid=" & flagA & "  CPIrepeatLen=" & scratch
            Case &HD38C87
            Case &HD3A687 'CPD
                modAFP.AFP_GetCPDinfo_Bytes(fieldData, fieldLength, scratch, s1, s3, codePageID)
                ' The code page ID is unsigned and shown in hex with an "x" prefix, so 500 prints
                ' as "x1F4".
                info = "NumCodePoints=" & scratch & "  CodePointLen=" & s1 & "  GCGIDLen=" & s3 & "  CPGID=x" & Hex(codePageID)
            Case &HD3A088
            Case &HD3A7AF 'PMC
                modAFP.AFP_GetPMCinfo_Bytes(fieldData, fieldLength, s2, str, scratch, s1, s3, bitDepth)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = "ID=" & s2 & "  ObjName=" & str & "  ObjPos=" & scratch & "," & s1 & "  DPI=" & s3 & "x" & bitDepth
            Case &HD3A69B 'PTD-1
                modAFP.AFP_GetPTD1info_Bytes(fieldData, s2, scratch, s1, s3)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3
            Case &HD3B288
            Case &HD3A79B
                ' Hex dump of every byte from index 9 to the end of the field. Each byte takes
                ' three characters (two hex digits and a space), plus one spare. With fieldLength
                ' 19 that is 10 bytes and a 31-character buffer. fieldLength must be at least 9
                ' for Space to get a non-negative size; exactly 9 gives an empty dump.
                info = Space(((fieldLength - 9) * 3) + 1)
                s2 = 1
                For s0 = 9 To fieldLength - 1
                    str = Hex(fieldData(s0))
                    ' Hex drops leading zeros, so values below 16 are padded. Byte 5 becomes "05"
                    ' rather than "5", which keeps every pair two characters wide.
                    If fieldData(s0) < 16 Then str = "0" + str
                    Mid(info, s2, 2) = str
                    ' Steps over the two digits plus the space that separates them.
                    s2 = s2 + 3
                Next s0
                ' The trimmed dump is compared with the expected byte sequence as text. A mismatch
                ' is reported with the expected value alongside; a match is labelled as constant
                ' data. Both forms are prefixed "HEX ".
                If Trim(info) <> "00 00 00 00 00 00 00 00 2D 00" Then info = "HEX " + info + "  (should be 00 00 00 00 00 00 00 00 2D 00)" Else info = "HEX " + info + "  (constant data)"
            Case &HD3A8DF 'BMO
                modAFP.AFP_GetBMOinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3A9DF 'EMO
                modAFP.AFP_GetEMOinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A877 'BCA
                modAFP.AFP_GetBCAinfo_Bytes(fieldData, fieldLength, str, temp)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp
            Case &HD3A977 'ECA
                modAFP.AFP_GetECAinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3B077
            Case &HD3AB77 'MCA
                ' scratch is used as the last index, inclusive. Unlike MCF, entries are listed
                ' without filtering, so blank names still print as "i:" followed by spaces.
                modAFP.AFP_GetMCAinfo_Bytes(fieldData, fieldLength, ObjN, s2, scratch)
                temp = ""
                For s0 = 0 To scratch
                    If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(ObjN(s0)) Else str = ObjN(s0)
                    temp = temp & s0 & ":" & str & "  "
                Next s0
                info = temp
            Case &HD3AB88 'MMT
                modAFP.AFP_GetMMTinfo_Bytes(fieldData, fieldLength, ObjN, CP, s2, scratch)
                temp = ""
                For s0 = 0 To scratch
                    str = ""
                    If dataIsEBCDIC Then
                        If ObjN(s0) <> "" Then str = str + "Name=" + modAFP.AFP_ebcdic2ascii_String(ObjN(s0))
                        ' The CP slot holds an object identifier rather than text. It is passed to
                        ' the media OID lookup whatever dataIsEBCDIC says, and only the name is
                        ' converted.
                        If CP(s0) <> "" Then str = str + " OIDdesc='" + modAFP.AFP_GetMediaOIDcodeString(CP(s0)) + "'"
                    Else
                        If ObjN(s0) <> "" Then str = str + "Name=" + ObjN(s0)
                        If CP(s0) <> "" Then str = str + " OIDdesc='" + modAFP.AFP_GetMediaOIDcodeString(CP(s0)) + "'"
                    End If
                    ' Entries with neither name nor OID are skipped entirely, and each shown entry
                    ' keeps its original index, for example "3:(Name=...) ".
                    If str <> "" Then temp = temp & s0 & ":(" & str & ") "
                Next s0
                info = temp
            Case &HD3A8EB 'BBC
                modAFP.AFP_GetBBCinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3A9EB
                modAFP.AFP_GetECAinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3EEEB 'BDA
                ' Outputs: four HRI flags, the barcode position in s2/scratch, and the barcode
                ' data bytes in imageData with their count in s1. The 0 literal fills an input
                ' position.
                modAFP.AFP_GetBDAinfo_Bytes(fieldData, fieldLength, 0, flagA, flagB, flagC, flagD, s2, scratch, imageData, s1)
                info = "HRIpresent=" & flagA & "  HRIabove=" & flagB & "  HRIbelow=" & flagC & "  Code39HRIasterisk=" & flagD & "  BCpos=" & s2 & "," & scratch
                ' The conversion's result is not assigned, so the loop below prints whatever bytes
                ' the call leaves in imageData.
                If dataIsEBCDIC Then modAFP.AFP_ebcdic2ascii_Bytes(imageData, s1)
                info = info + "  BCdata="
                ' Each of the s1 bytes is appended as one character. With s1 = 0 only the
                ' "BCdata=" label remains, and the final Trim removes its trailing spaces only if
                ' any are present.
                For s0 = 0 To s1 - 1
                    info = info & Chr(imageData(s0))
                Next s0
            Case &HD3A6EB 'BDD
                ' bitDepth holds the barcode type code and s4 a colour code; both are turned into
                ' names below. The two Doubles are printed with an "in" suffix.
                modAFP.AFP_GetBDDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS, s4, ModuleWidth, ElementHeight, HeightMultiplier, WideToNarrowRatio)
                str = modAFP.BCOCA_GetBarcodeTypeString(bitDepth)
                temp = modAFP.AFP_ColorCode2ColorName(s4)
                info = "DPI=" & s2 & "x" & scratch & "  Size=" & s1 & "x" & s3 & "  Type='" & str & "'  ModifierCode=" & primaryCS & "  HRIfontID=" & secondaryCS & "  Color=" & temp & "  ModuleWidth=" & ModuleWidth & "in  ElementHeight=" & ElementHeight & "in  HeightMultiplier=" & HeightMultiplier & "  WideToNarrowRatio=" & WideToNarrowRatio
            Case &HD3ABEB 'MBC
                modAFP.AFP_GetMBCinfo_Bytes(fieldData, fieldLength, bscType)
                info = "Mapping Type='" + modAFP.AFP_GetImageMappingCodeString(bscType) + "'"
            Case &HD3A8C4 'BDG
                modAFP.AFP_GetBDGinfo_Bytes(fieldData, fieldLength, str, temp)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp
            Case &HD3A9C4 'EDG
                modAFP.AFP_GetEDGinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8A7 'BDI
                modAFP.AFP_GetBDIinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3, str4)
                ' The name, document name and comment are converted; the two timestamp parts are
                ' left as returned.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp) : str2 = modAFP.AFP_ebcdic2ascii_String(str2)
                info = str + "  DocName=" + temp + "  Comment=" + str2 + "  TimeStamp=" + str3 + " " + str4
            Case &HD3A9A7 'EDI
                modAFP.AFP_GetEDIinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3B2A7 'IEL
                ' byteOffset and scratch carry the offset and byte count, printed at the end. s1
                ' is the medium-map page number. All four text outputs are converted for EBCDIC
                ' data.
                modAFP.AFP_GetIELinfo_Bytes(fieldData, fieldLength, str, temp, str2, byteOffset, scratch, str3, s1)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp) : str2 = modAFP.AFP_ebcdic2ascii_String(str2) : str3 = modAFP.AFP_ebcdic2ascii_String(str3)
                info = str & "  PgName=" & temp & "  PgGroupName=" & str2 & "  MediumMapName=" & str3 & "  MediumMapPgNum=" & s1 & "  ByteOffset=" & byteOffset & "  ByteCount=" & scratch
            Case &HD3B490
            Case &HD3A090 'TLE
                modAFP.AFP_GetTLEinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3, str4)
                ' All five strings (name, item name, item value, page name and page group name) go
                ' through the converter.
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp) : str2 = modAFP.AFP_ebcdic2ascii_String(str2) : str3 = modAFP.AFP_ebcdic2ascii_String(str3) : str4 = modAFP.AFP_ebcdic2ascii_String(str4)
                info = str + "  ItemName=" + temp + "  ItemValue=" + str2 + "  PgName=" + str3 + "  PgGroupName=" + str4
            Case &HD3A8AD 'BNG
                modAFP.AFP_GetBNGinfo_Bytes(fieldData, fieldLength, str, temp)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  MM=" + temp
            Case &HD3A9AD 'ENG
                modAFP.AFP_GetENGinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A892 'BOC
                ' str4 returns the object type OID. It is not converted but decoded through the
                ' OID lookup into str5, and s2 is the byte count.
                modAFP.AFP_GetBOCinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3, s2, str4)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                str5 = modAFP.AFP_GetObjTypeStr_FromTypeOID(str4)
                info = str & "  Comment=" & temp & "  TimeStamp=" & str2 & " " & str3 & "  ByteCount=" & s2 & "  Type=" & str5
            Case &HD3A992 'EOC
                modAFP.AFP_GetEOCinfo_Bytes(fieldData, fieldLength, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A692 'CDD
                ' The last output is a Long, printed under a combined index/offset label.
                modAFP.AFP_GetCDDinfo_Bytes(fieldData, s2, scratch, s1, s3, byteOffset)
                info = "Size=" & s2 & "x" & scratch & "  DPI=" & s1 & "x" & s3 & "  PageIndex/Offset=" & byteOffset
            Case &HD3EE92
                info = "<Object Data>"
            Case &HD3A85F 'BPS
                modAFP.AFP_GetBPSinfo_Bytes(fieldData, fieldLength, str, temp, str2, str3)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                info = str + "  Comment=" + temp + "  TimeStamp=" + str2 + " " + str3
            Case &HD3A95F 'EPS
                modAFP.AFP_GetEPSinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A6C5
                ' Same hex-dump layout as the earlier constant check, from byte 9 onward. With
                ' fieldLength 13 the four bytes fill a 13-character buffer, and after Trim they
                ' compare as 11 characters against the expected text.
                info = Space(((fieldLength - 9) * 3) + 1)
                s2 = 1
                For s0 = 9 To fieldLength - 1
                    str = Hex(fieldData(s0))
                    If fieldData(s0) < 16 Then str = "0" + str
                    Mid(info, s2, 2) = str
                    s2 = s2 + 3
                Next s0
                If Trim(info) <> "00 01 00 FF" Then info = "HEX " + info + "  (should be 00 01 00 FF)" Else info = "HEX " + info + "  (constant data)"
            Case &HD3AFC3 'IOB
                ' Eighteen outputs come back. The numeric ones become strings below so that two
                ' sentinel-looking values can be shown in hex instead of decimal.
                modAFP.AFP_GetIOBinfo_Bytes(fieldData, fieldLength, str, s2, scratch, s1, s3, bitDepth, primaryCS, secondaryCS, s4, Name1, xDPI, yDPI, byteOffset, flagA, typeOID, rgbValue)
                ' The three-byte all-ones value 16777215 is shown as "xFFFFFF" and the two-byte
                ' value 65535 as "xFFFF"; any other value prints in decimal. For example, scratch
                ' = 1440 prints "1440", while 16777215 prints "xFFFFFF".
                temp = CStr(scratch) : If scratch = 16777215 Then temp = "xFFFFFF"
                str2 = CStr(s1) : If s1 = 16777215 Then str2 = "xFFFFFF"
                ' The two rotation values are checked against the two-byte maximum, while the
                ' positions and sizes around them are checked against the three-byte one.
                str3 = CStr(s3) : If s3 = 65535 Then str3 = "xFFFF"
                str4 = CStr(bitDepth) : If bitDepth = 65535 Then str4 = "xFFFF"
                str5 = CStr(primaryCS) : If primaryCS = 16777215 Then str5 = "xFFFFFF"
                str6 = CStr(secondaryCS) : If secondaryCS = 16777215 Then str6 = "xFFFFFF"
                str7 = CStr(s4) : If s4 = 16777215 Then str7 = "xFFFFFF"
                str8 = CStr(Name1) : If Name1 = 16777215 Then str8 = "xFFFFFF"
                objTypeName = modAFP.AFP_GetIOBobjectTypeString(s2)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = "ObjName=" & str & "  ObjectType='" & objTypeName & "'  AreaPosition=" & temp & "," & str2 & "  AreaXYrotation=" & str3 & "," & str4 & "  AreaSize=" & str5 & "x" & str6 & "  ContentPosition=" & str7 & "," & str8 & "  Paginated=" & flagA
                ' -1 means no index or offset was found. Otherwise flagA, the paginated flag,
                ' decides whether the number is labelled as a page index or a byte offset.
                If byteOffset <> -1 Then
                    If flagA Then info = info & "  PageIdx=" & byteOffset Else info = info & "  Offset=" & byteOffset
                End If
                ' A non-empty type OID adds a second type description from the OID lookup. This
                ' comes in addition to the name from the numeric object type code above.
                If typeOID <> "" Then
                    str2 = modAFP.AFP_GetObjTypeStr_FromTypeOID(typeOID)
                    info = info + "  ObjType=" + str2
                End If
                ' -1 means no colour was found in the field.
                If rgbValue <> -1 Then
                    Dim RGBcolorEntry As System.Drawing.Color
                    'This is an AFP RGB value that can be converted to a color value by making the alpha value 255 (completely opaque)
                    RGBcolorEntry = Color.FromArgb(255, System.Drawing.Color.FromArgb(rgbValue))
                    ' Color.FromArgb(Integer) unpacks the value as ARGB, and the outer call forces
                    ' alpha to 255, so only R, G and B are printed. For example, rgbValue &HFF8000
                    ' gives "255,128,0".
                    info = info & "  ObjectColorRGB=" & RGBcolorEntry.R & "," & RGBcolorEntry.G & "," & RGBcolorEntry.B
                End If
            Case &HD3AFAF 'IPG
                modAFP.AFP_GetIPGinfo_Bytes(fieldData, fieldLength, str, temp, byteOffset)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str) : temp = modAFP.AFP_ebcdic2ascii_String(temp)
                ' info is still "" here because only this Case has run, so the line starts with
                ' the object name.
                info = info & str & "  DocName=" & temp & "  ObjOffset=" & byteOffset
            Case &HD3AFD8 'IPO
                ' s2/scratch hold the position and s1 the X rotation; the name is converted for
                ' EBCDIC data.
                modAFP.AFP_GetIPOinfo_Bytes(fieldData, fieldLength, str, s2, scratch, s1)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str & "  Position=" & s2 & "," & scratch & "  XRotation=" & s1
            Case &HD3AF5F 'IPS
                modAFP.AFP_GetIPSinfo_Bytes(fieldData, str, s2, scratch)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str & "  Position=" & s2 & "," & scratch
            Case &HD3AB92 'MCD
                ' Same mapping-code lookup as MIO, MGO and MBC; only the label prefix differs.
                modAFP.AFP_GetMCDinfo_Bytes(fieldData, fieldLength, bscType)
                info = "Mapping Type='" + modAFP.AFP_GetImageMappingCodeString(bscType) + "'"
            Case &HD3ABC3 'MDR
                ' The parallel arrays are read by the same index. ObjXpos supplies the number
                ' printed before each entry, ObjOffset and PtSize use -1 for "absent", and CP
                ' holds an optional code page name.
                modAFP.AFP_GetMDRinfo_Bytes(fieldData, fieldLength, ObjN, ObjOffset, ObjXpos, CP, PtSize, s2)
                temp = ""
                ' Walks every slot up to UBound(ObjN) rather than using the returned s2, and skips
                ' slots whose names are blank once "@" characters are removed.
                For s0 = 0 To UBound(ObjN, 1)
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        str = ObjN(s0)
                        If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                        temp = temp & ObjXpos(s0) & "=(" & str
                        If ObjOffset(s0) <> -1 Then temp = temp & "  Offset=" & ObjOffset(s0)
                        If CP(s0) <> "" Then
                            str = CP(s0)
                            If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                            temp = temp + "  CodePage=" + str
                        End If
                        ' Point sizes are formatted with two decimals, so 10.5 becomes "10.50".
                        ' They are omitted when the extractor reported -1.
                        If PtSize(s0) <> -1 Then temp = temp + "  PtSize=" + Format(PtSize(s0), "#0.00")
                        ' Entries are separated by three spaces; the final Trim removes the
                        ' trailing ones.
                        temp += ")   "
                    End If
                Next s0
                info = temp
            Case &HD3B1DF 'MMO
                modAFP.AFP_GetMMOinfo_Bytes(fieldData, fieldLength, ObjN, s2)
                temp = ""
                ' Lists every non-blank name, keyed by its slot index, so skipped blanks leave
                ' gaps in the numbering.
                For s0 = 0 To UBound(ObjN, 1)
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        str = ObjN(s0)
                        If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                        temp = temp & s0 & "=" & str & "  "
                    End If
                Next s0
                info = temp
            Case &HD3B15F 'MPS
                modAFP.AFP_GetMPSinfo_Bytes(fieldData, fieldLength, ObjN, s2)
                temp = ""
                ' Same blank filtering as MMO, but names are listed without index labels.
                For s0 = 0 To UBound(ObjN, 1)
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        str = ObjN(s0)
                        If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                        temp = temp + str + "  "
                    End If
                Next s0
                info = temp
            Case &HD3ABAF 'MPG
                modAFP.AFP_GetMPGinfo_Bytes(fieldData, fieldLength, ObjN, s2, scratch)
                temp = ""
                ' scratch is the last index, inclusive, as in MCA. Every slot is listed, blank or
                ' not.
                For s0 = 0 To scratch
                    If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(ObjN(s0)) Else str = ObjN(s0)
                    temp = temp & s0 & ":" & str & "  "
                Next s0
                info = temp
            Case &HD3ABD8 'MPO
                modAFP.AFP_GetMPOinfo_Bytes(fieldData, fieldLength, ObjN, s2)
                temp = ""
                For s0 = 0 To UBound(ObjN, 1)
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        str = ObjN(s0)
                        If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                        temp = temp & s0 & "=" & str & "  "
                    End If
                Next s0
                info = temp
            Case &HD3ABEA 'MSU
                ' s2 is the entry count. temp is still empty here since no other Case ran, so the
                ' loop builds the full list from scratch.
                modAFP.AFP_GetMSUinfo_Bytes(fieldData, ObjN, ObjXpos, s2)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = ""
                ' Only non-blank names are listed, each with its index.
                For s0 = 0 To s2 - 1
                    If Trim(Replace(ObjN(s0), "@", "")) <> "" Then
                        str = ObjN(s0)
                        If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                        temp = temp & s0 & "=" & str & "  "
                    End If
                Next s0
                info = temp
            Case &HD3A8CB 'BPM
                modAFP.AFP_GetBPMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9CB 'EPM
                modAFP.AFP_GetEPMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8CA 'BDM
                modAFP.AFP_GetBDMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9CA 'EDM
                modAFP.AFP_GetEDMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A8E3 'BDX
                modAFP.AFP_GetBDXinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A9E3 'EDX
                modAFP.AFP_GetEDXinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
            Case &HD3A6E3
            Case &HD3AAE7 'LNC
                ' Only a count is returned and shown.
                modAFP.AFP_GetLNCinfo_Bytes(fieldData, s2)
                info = "LNDcount=" & s2
            Case &HD3A6E7 'LND
                ' s2/scratch hold the offset pair and s1/s3 the rotation pair.
                modAFP.AFP_GetLNDinfo_Bytes(fieldData, fieldLength, s2, scratch, s1, s3)
                info = "ILBLoffset=" & s2 & "," & scratch & "  ILBLrotation=" & s1 & "," & s3
            Case &HD3ABCA 'IDM
                modAFP.AFP_GetIDMinfo_Bytes(fieldData, str)
                If dataIsEBCDIC Then str = modAFP.AFP_ebcdic2ascii_String(str)
                info = str
        End Select
        ' Every path ends here. Embedded NUL characters become spaces and the outer spaces are
        ' trimmed, which also removes leading separators and trailing "  " left by the list loops.
        ' For example, "ABC" followed by two NULs is returned as "ABC".
        AFPexp_GetAFPfieldInformation = Trim(Replace(info, Chr(0), " "))

    End Function

End Module
