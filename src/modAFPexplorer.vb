Option Strict Off
Option Explicit On

Imports OSD = System.Diagnostics
Imports OIO = System.IO
Imports VB = Microsoft.VisualBasic

Partial Module modAFPexplorer

    Public modAFP As New clsAFP
    Private modConvert_AFP2DC As clsConvert_AFP2DC

    ''################################################################################
    '' MODULE VARIABLES   
    ''################################################################################
    Public Const AFPexp_Version = 512
    Public AFPexp_MinFieldSize As Integer
    Public AFPexp_FileFieldOffsets100() As Long
    Public AFPexp_FilePageOffsets() As Long
    Public AFPexp_FileDocumentOffsets() As Long
    Public AFPexp_FileFieldIndents() As Byte
    Public AFPexp_FileFieldCount As Integer
    Public AFPexp_FilePageCount As Integer
    Public AFPexp_FileDocumentCount As Integer
    Public AFPexp_FilePath As String
    Public AFPexp_FileTitle As String
    Public AFPexp_FileSize As Long
    Public AFPexp_BytesLoaded As Long
    Public AFPexp_FileIsReadOnly As Boolean

    Public AFPexp_TopFieldNum As Integer
    Public AFPexp_MaxLines As Integer
    Public AFPexp_VisLines As Integer
    Public AFPexp_SelLine As Integer
    Public AFPexp_SelColumn As Integer
    Public AFPexp_ScrollingY As Integer
    Public AFPexp_ResizeColumn As Integer

    Public AFPexp_RenderTrueHDC As IntPtr
    Public AFPexp_RenderZoomedHDC As Integer
    Public AFPexp_RenderZoomPct As Double
    Public AFPexp_RenderSize As Size
    Public Const AFPexp_RenderMaxPixels As Integer = 47000000

    Public AFPexp_RightClick_FieldType As String = ""

    Public AFPexp_MarkedPageArray() As Integer
    Public AFPexp_MarkedPageCount As Integer

    Public AFPexp_NormalLineHeight As Integer
    Public AFPexp_NormalLineSpacing As Integer

    Public AFPexp_IsDoingCmdLineExport As Boolean = False
    Public AFPexp_MaxMRU As Integer = 0
    Public AFPexp_MRUfileNames(0) As String
    Public AFPexp_DropFN As String = ""

    ''' <summary>
    ''' Set True when AFPexp_ExtractResources starts and cleared when it returns, so it reads True
    ''' while an extraction loop is running.
    ''' </summary>
    Public AFPexp_IsProcessing As Boolean = False
    Public AFPexp_IsCounting As Boolean = False
    Public AFPexp_IsScrolling As Boolean = False
    Public AFPexp_IsSettingField As Boolean = False
    Public AFPexp_MouseScrolling As Boolean = False
    Public AFPexp_KeyScrolling As Boolean = False
    Public AFPexp_DragScrolling As Boolean = False
    ''' <summary>
    ''' Cleared at the start of each extraction and checked after every resource. Setting it True
    ''' while the loop runs ends extraction once the current resource has finished.
    ''' </summary>
    Public AFPexp_StopExtract As Boolean = False

    Public AFPexp_RenderOffset As Long = 0
    Public AFPexp_RenderTrueDPIx As Integer = 0
    Public AFPexp_RenderTrueDPIy As Integer = 0
    Public AFPexp_RenderScaledDPIx As Integer = 0
    Public AFPexp_RenderScaledDPIy As Integer = 0

    ''
    '' HEX-VIEWER
    ''
    Public HEXvwr_FileName As String
    Public HEXvwr_RangeStart As Long
    Public HEXvwr_RangeSize As Integer
    Public HEXvwr_RangeLineCount As Integer
    Public HEXvwr_LineLength As Integer


    ''
    '' FONT-VIEWER
    ''
    Public FONTvwr_AFPfont As AFPexp_AFPfont

    Public FONTvwr_FileName As String = ""
    Public FONTvwr_BFNoffset As Long = -1
    Public FONTvwr_BCPoffset As Long = -1

    ''' <summary>
    ''' Extracts the first afpResourceCount names from afpResourceNames_ASCII. The destination is
    ''' chosen by the first flag that is set: a Save dialog, then the folder plus the bare name,
    ''' then the folder plus the name and extension. When fnSingleResGroup is non-empty, every
    ''' resource goes through one group file. That file is opened once, gets a begin string at the
    ''' start and an end string after its last byte, and is closed at the end.
    ''' </summary>
    Public Sub AFPexp_ExtractResources(ByRef afpResourceNames_ASCII() As String, ByVal afpResourceCount As Integer, ByVal fnPrompt As Boolean, ByVal fnUseResName As Boolean, ByVal fnUseResNamePlus As Boolean, ByVal fnResExtension As String, ByVal fnResOutputPath As String, ByVal ownerForm As Form, ByVal fnSingleResGroup As String)

        AFPexp_IsProcessing = True

        Dim rescount As Integer
        Dim resName As String
        Dim status As Boolean
        Dim fmtstr As String
        Dim decision As Integer

        Dim resFilePath As String = fnResOutputPath
        ' Adds a trailing backslash so the name can be appended straight onto the folder, e.g.
        ' "C:\out" becomes "C:\out\" and then "C:\out\FONT1".
        If (Right(resFilePath, 1) <> "\") Then resFilePath = resFilePath & "\"

        Dim resExtension As String = fnResExtension
        ' Makes sure the extension starts with a dot, e.g. "res" becomes ".res" while ".res" is
        ' kept as it is.
        If (Left(fnResExtension, 1) <> ".") Then resExtension = "." & resExtension

        AFPexp_StopExtract = False

        '' Handle single resource group setup
        Dim reshandle As Int64 = -1
        Dim resgroupFn As String = ""
        Dim resgroupStr As String = ""
        If (fnSingleResGroup <> "") Then
            ' Group mode asks once for the group file name, defaulting to the group name plus
            ' ".RES". Binary positions here are 1-based, so the begin string is written at the
            ' very start of the file.
            resgroupFn = CmDlgDLL_ShowSave("All Files         (*.*)", "*.*", ownerForm, resFilePath, fnSingleResGroup & ".RES", True, "Save As...")
            status = FileNum_OpenOUTPUT(resgroupFn, reshandle)
            resgroupStr = modAFP.AFP_BuildBRGstring(fnSingleResGroup)
            status = FileNum_Binary_PutString(reshandle, 1, resgroupStr)
        End If

        For rescount = 0 To afpResourceCount - 1

            resName = afpResourceNames_ASCII(rescount)
            ' Starts True, so a name picked in the Save dialog is never checked against the
            ' folder. Only the two name-built paths below are checked.
            Dim pathInFolder As Boolean = True

            If (fnPrompt = True) Then
                resgroupFn = CmDlgDLL_ShowSave("All Files         (*.*)", "*.*", ownerForm, resFilePath, resName & resExtension, True, "Save As...")
            ElseIf (fnUseResName = True) Then
                resgroupFn = resFilePath & resName
                ' Resource names come from the AFP file and may contain segments such as "..\".
                ' The check rejects any built path that resolves outside resFilePath.
                pathInFolder = AFPexp_IsPathInFolder(resFilePath, resgroupFn)
            ElseIf (fnUseResNamePlus = True) Then
                resgroupFn = resFilePath & resName & resExtension
                pathInFolder = AFPexp_IsPathInFolder(resFilePath, resgroupFn)
            End If

            ' The folder check only blocks output in separate-file mode. In group mode the check
            ' result is ignored, and if no naming flag is set, resgroupFn still holds the group
            ' file name chosen in the dialog.
            If (fnSingleResGroup = "") And (pathInFolder = False) Then
                status = False
            ElseIf (fnSingleResGroup = "") Then
                status = modAFP.AFPread_ExtractResource(AFPexp_FileName, resName, True, resgroupFn, "", reshandle, False, 0)
            Else
                ' Same call as the separate-file branch. The only difference is the Boolean after
                ' reshandle, which is True here, where reshandle is the open group file.
                status = modAFP.AFPread_ExtractResource(AFPexp_FileName, resName, True, resgroupFn, "", reshandle, True, 0)
            End If

            ' Any failure, including a path that falls outside the folder, shows an OK/Cancel box.
            ' OK continues with the next resource and Cancel ends the loop.
            If (status = False) Then
                fmtstr = "Error extracting resource '" & resName & "'."
                decision = MsgBox(fmtstr, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "Resource Extraction Error")
                If (decision = MsgBoxResult.Cancel) Then Exit For
            End If

            If (AFPexp_StopExtract = True) Then Exit For
        Next rescount


        '' Handle single resource group finish 
        If (fnSingleResGroup <> "") Then
            ' The end string goes at filesize + 1, the first position after the last byte, because
            ' positions are 1-based. For example, a file of 120 bytes gets it at position 121.
            Dim filesize As Long = FileNum_GetFileSize(reshandle)
            resgroupStr = modAFP.AFP_BuildERGstring(fnSingleResGroup)
            status = FileNum_Binary_PutString(reshandle, filesize + 1, resgroupStr)
            FileNum_Close(reshandle)
        End If

        AFPexp_IsProcessing = False
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form, which removes "." and ".." segments, and then tests
    ''' whether the candidate lies below the folder. The separator appended to the base stops
    ''' "C:\out" from matching "C:\outside\x". The length test rejects the folder itself. The
    ''' comparison ignores case.
    ''' </summary>
    Private Function AFPexp_IsPathInFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        Try
            Dim baseFull As String = OIO.Path.GetFullPath(baseFolder)
            If Not baseFull.EndsWith(OIO.Path.DirectorySeparatorChar.ToString()) Then baseFull = baseFull & OIO.Path.DirectorySeparatorChar
            Dim candidateFull As String = OIO.Path.GetFullPath(candidatePath)
            Return candidateFull.Length > baseFull.Length AndAlso candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one text line per PTOCA control sequence or text run in the field at afpFieldOffset.
    ''' Each line holds the sequence name, then a tab, then its decoded parameters. Each pass reads
    ''' a code and length at pos, formats the entry and advances pos by that length. The Do...Loop
    ''' While runs the body at least once.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_PTX(ByVal afpFieldOffset As Long) As String
        Dim expanded As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim fieldLen As Integer
        ' fieldLen is still 0 here, so this declares an empty array. The code that follows relies
        ' on the segmented read call to supply both the bytes and fieldLen.
        Dim fieldData(fieldLen - 1) As Byte
        Dim cmdCode As Integer
        Dim pos As Integer
        Dim cmdLen As Integer
        Dim cmdName As String = ""
        Dim segInfo1 As Integer
        Dim segInfo2 As Integer

        modAFP.AFPfile_ReadFieldData_Segmented(AFPexp_FileName, afpFieldOffset, fieldData, fieldLen, segInfo1, segInfo2, AFPexp_FileNumber)

        pos = 9
        If Not (fieldData(3) = 211) Then pos = 8
        pos = 0

        Dim param2 As Integer
        Dim param1 As Integer
        Dim param3 As Integer
        Dim color1 As Integer
        Dim color2 As Integer
        Dim color3 As Integer
        Dim color4 As Integer
        Dim txt As String = ""
        Dim flag As Boolean
        Dim textBytes(0) As Byte
        Dim colorSpace As Byte
        Dim isCtrlSeq As Boolean

        Do
            modAFP.AFPfield_ReadControlSequence_Bytes(fieldData, pos, cmdCode, cmdLen, isCtrlSeq)
            modAFP.PTOCA_GetControlSequenceExplanation(cmdCode, cmdName, "")
            ' The name is written before any parameters. Codes with an empty Case, such as 216 and
            ' 43, therefore produce a line with the name alone, since VB cases never fall through
            ' to the next one.
            sb.Append(cmdName)

            Select Case cmdCode
                Case 210
                    modAFP.PTOCA_GetAMBinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 198
                    modAFP.PTOCA_GetAMIinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 242
                    modAFP.PTOCA_GetBSUinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 244
                    modAFP.PTOCA_GetESUinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 216
                Case 230
                    modAFP.PTOCA_GetDBRinfo_Bytes(fieldData, pos, param1, param2)
                    sb.Append(vbTab & param1 & ", " & param2)
                Case 228
                    modAFP.PTOCA_GetDIRinfo_Bytes(fieldData, pos, param1, param2)
                    sb.Append(vbTab & param1 & ", " & param2)
                Case 248
                    modAFP.PTOCA_GetNOPinfo_Bytes(fieldData, pos, txt)
                    ' NOP text is converted from EBCDIC only when the EBCDIC view menu item is
                    ' checked. It is then cut at the first null, e.g. "AB" & vbNullChar & "CD"
                    ' gives "AB".
                    If My.Forms.frmMain.mnuView_Ebcdic.Checked Then txt = modAFP.AFP_ebcdic2ascii_String(txt)
                    If InStr(1, txt, vbNullChar) <> 0 Then txt = Left(txt, InStr(1, txt, vbNullChar) - 1)
                    sb.Append(vbTab & txt)
                Case 212
                    modAFP.PTOCA_GetRMBinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 200
                    modAFP.PTOCA_GetRMIinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 208
                    modAFP.PTOCA_GetSBIinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 240
                    modAFP.PTOCA_GetSCFLinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 194
                    modAFP.PTOCA_GetSIAinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 192
                    modAFP.PTOCA_GetSIMinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 116
                    ' Only txt is used from this decoder; the three zeros fill its other
                    ' arguments.
                    modAFP.PTOCA_GetSTCinfo_Bytes(fieldData, pos, 0, 0, 0, txt)
                    sb.Append(vbTab & txt)
                Case 246
                    modAFP.PTOCA_GetSTOinfo_Bytes(fieldData, pos, param1, param2)
                    sb.Append(vbTab & param1 & ", " & param2)
                Case 196
                    modAFP.PTOCA_GetSVIinfo_Bytes(fieldData, pos, param1)
                    sb.Append(vbTab & param1)
                Case 120
                    modAFP.PTOCA_GetTBMinfo_Bytes(fieldData, pos, param1, flag)
                    ' A cleared flag prints "Reset BL" instead of a numeric value.
                    If Not flag Then
                        sb.Append(vbTab & "Reset BL")
                    Else
                        sb.Append(vbTab & param1)
                    End If
                Case 218
                    modAFP.PTOCA_GetTRNinfo_Bytes(fieldData, pos, textBytes, param1)
                    If My.Forms.frmMain.mnuView_Ebcdic.Checked Then modAFP.AFP_ebcdic2ascii_Bytes(textBytes, param1)
                    ' Bytes are decoded with the system default code page, and nulls become spaces
                    ' so the tab-separated line stays on one line of readable text.
                    sb.Append(vbTab & Replace(System.Text.Encoding.Default.GetString(textBytes), vbNullChar, " "))
                Case 128
                    modAFP.PTOCA_GetSECinfo_Bytes(fieldData, pos, param1, param2, param3, colorSpace, color1, color2, color3, color4)
                    sb.Append(vbTab & modAFP.ColorSpaceCodeToName(colorSpace))
                    ' How many components are printed depends on the colour space code: three for
                    ' 1, four for 4, 6 and 8, two for 64. Codes 5 and 7 print only the colour
                    ' space name.
                    Select Case colorSpace
                        Case 1
                            sb.Append("  " & color1 & ", " & color2 & ", " & color3)
                        Case 4
                            sb.Append("  " & color1 & ", " & color2 & ", " & color3 & ", " & color4)
                        Case 6
                            sb.Append("  " & color1 & ", " & color2 & ", " & color3 & ", " & color4)
                        Case 8
                            sb.Append("  " & color1 & ", " & color2 & ", " & color3 & ", " & color4)
                        Case 64
                            sb.Append("  " & color1 & ", " & color2)
                        Case 5
                        Case 7
                    End Select
                Case 118
                    modAFP.PTOCA_GetUSCinfo_Bytes(fieldData, pos, flag, False, False, False)
                    sb.Append(vbTab & flag)
                Case 114
                    modAFP.PTOCA_GetOVSinfo_Bytes(fieldData, pos, param1, flag, False, False, False)
                    sb.Append(vbTab & flag)
                Case 43
                Case Else
                    ' A byte that is not a control sequence starts a text run. The scan looks for
                    ' the byte pair 43, 211 that begins the next control sequence, and textLen
                    ' counts the bytes from pos up to that pair.
                    If Not isCtrlSeq Then
                        Dim scanPos As Integer
                        Dim textLen As Integer = 1
                        Dim nextCmdPos As Integer = -1
                        For scanPos = pos + 1 To fieldLen - 2
                            If fieldData(scanPos) = 43 Then
                                If fieldData(scanPos + 1) = 211 Then
                                    nextCmdPos = scanPos
                                    Exit For
                                End If
                            End If
                            textLen = textLen + 1
                        Next scanPos
                        ' The scan stops at fieldLen - 2, so when no pair is found the last byte
                        ' is added here. For example, with pos 10 and fieldLen 20 the scan covers
                        ' 11 to 18, textLen becomes 9, then 10, which covers bytes 10 to 19. With
                        ' a pair at 14 the count is 4, covering bytes 10 to 13.
                        If nextCmdPos = -1 Then textLen = textLen + 1
                        ReDim textBytes(textLen - 1)
                        Array.Copy(fieldData, pos, textBytes, 0, textBytes.Length)
                        If My.Forms.frmMain.mnuView_Ebcdic.Checked Then modAFP.AFP_ebcdic2ascii_Bytes(textBytes, textBytes.Length)
                        sb.Append(vbTab & Replace(System.Text.Encoding.Default.GetString(textBytes), vbNullChar, " "))
                        ' Moves pos exactly onto the 43, 211 pair, or to the end of the field,
                        ' when pos is advanced below.
                        cmdLen = textLen
                    Else
                        ' An unknown control sequence shows a message box for each occurrence. pos
                        ' still advances by the length the reader returned, so the walk continues.
                        MsgBox("Unknown PTX command   " & cmdCode, MsgBoxStyle.OkOnly)
                    End If
            End Select

            sb.Append(vbCrLf)
            pos = pos + cmdLen
        Loop While pos < fieldLen

        expanded = sb.ToString()
        Return expanded
    End Function

    ''' <summary>
    ''' Lists the IOCA commands in the field at afpFieldOffset, one "name:" line each with decoded
    ''' details after four spaces. The field header is read first to get the length, then the whole
    ''' field is read into a buffer of that size. The walk starts at byte 9, or 8 when byte 3 is not
    ''' 211, and stops at the end of the field or at the first code the explanation lookup does not
    ''' know.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_IPD(ByVal afpFieldOffset As Long) As String
        Dim expanded As String = ""
        Dim fieldType As Integer
        Dim fieldLen As Integer
        Dim fieldData() As Byte
        Dim cmdCode As Integer
        Dim pos As Integer
        Dim cmdLen As Integer
        Dim cmdName As String
        Dim value3 As Integer
        Dim value1 As Integer
        Dim value2 As Integer
        Dim value4 As Integer
        Dim bandBits() As Integer
        Dim code As Byte
        Dim imageData() As Byte
        Dim flag1 As Boolean
        Dim flag2 As Boolean
        Dim flag3 As Boolean
        Dim info As String
        Dim isKnown As Boolean
        Dim i As Integer

        modAFP.AFPfile_ReadField(AFPexp_FileName, afpFieldOffset, fieldType, fieldLen, AFPexp_FileNumber, False)
        ReDim fieldData(fieldLen - 1)
        FileNum_Binary_GetBytes(AFPexp_FileNumber, afpFieldOffset, -1, fieldData)

        cmdName = ""
        pos = 9
        If Not (fieldData(3) = 211) Then pos = 8
        ReDim bandBits(0)
        ReDim imageData(0)
        info = ""

        Do
            modAFP.AFPfield_ReadIOCAcommand_Bytes(fieldData, pos, cmdCode, cmdLen)
            isKnown = modAFP.IOCA_GetCommandExplanation(cmdCode, "", cmdName)
            ' An unknown command ends the listing, so any bytes after it are not shown and no line
            ' is written for it.
            If Not isKnown Then Exit Do

            expanded = expanded & cmdName & ":"

            Select Case cmdCode
                Case 112
                    modAFP.IOCA_GetBEGINSEGMENTinfo_Bytes(fieldData, pos, cmdLen, info)
                    expanded = expanded & Space(4) & info
                Case 113
                Case 140
                Case 141
                Case 142
                Case 143
                Case 145
                Case 147
                Case 148
                    modAFP.IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(fieldData, pos, value1, value2, value3, value4)
                    ' Printed as value1 "x" value2 " @ " value3 "x" value4, e.g. "1700x2200 @
                    ' 300x300".
                    expanded = expanded & Space(4) & value1 & "x" & value2 & " @ " & value3 & "x" & value4
                Case 149
                    modAFP.IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(fieldData, pos, code, flag1, flag2, flag3)
                    info = modAFP.AFP_GetIOCAencodingString(code) & "  BottomToTop=" & flag1 & "  BitsRightToLeft=" & flag2 & "  RIDIC=" & flag3
                    expanded = expanded & Space(4) & info
                Case 150
                    modAFP.IOCA_GetIDESIZEPARAMETERinfo_Bytes(fieldData, pos, value1)
                    expanded = expanded & Space(4) & value1
                Case 151
                    modAFP.IOCA_GetIMAGELUTIDPARAMETERinfo_Bytes(fieldData, pos, value1)
                    expanded = expanded & Space(4) & value1
                Case 152
                    modAFP.IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(fieldData, pos, value1, bandBits)
                    info = ""
                    ' Joins the first value1 band bit counts with commas, and Left drops the
                    ' trailing comma. For example, 3 bands of 8 bits give "8,8,8".
                    For i = 0 To value1 - 1
                        info = info & bandBits(i) & ","
                    Next i
                    info = Left(info, Len(info) - 1)
                    expanded = expanded & Space(4) & "BandCount=" & value1 & "  BandBitCounts=" & info
                Case 155
                    modAFP.IOCA_GetIDESTRUCTUREinfo_Bytes(fieldData, pos, flag1, flag2, code, value1, value2, value3, value4)
                    info = modAFP.AFP_GetIOCAcolorModelCodeString(code)
                    expanded = expanded & Space(4) & "Additive=" & flag1 & "  Grey=" & flag2 & "  ColorModel=" & info & "  ComponentSizes=" & value1 & "," & value2 & "," & value3 & "," & value4
                Case 157
                Case 158
                Case 159
                Case 181
                    modAFP.IOCA_GetTILEPOSITIONinfo_Bytes(fieldData, pos, value1, value2)
                    expanded = expanded & Space(4) & value1 & ", " & value2
                Case 182
                    modAFP.IOCA_GetTILESIZEinfo_Bytes(fieldData, pos, cmdLen, value1, value2, value3)
                    expanded = expanded & Space(4) & value1 & "x" & value2
                Case 183
                Case 246
                    modAFP.IOCA_GetSETBILEVELIMAGECOLORinfo_Bytes(fieldData, pos, value1, info)
                    expanded = expanded & Space(4) & info
                Case 247
                    modAFP.IOCA_GetFUNCTIONSETIDinfo_Bytes(fieldData, pos, value1)
                    expanded = expanded & Space(4) & value1
                Case 146
                    modAFP.IOCA_GetIMAGEDATAinfo_Bytes(fieldData, fieldLen, pos, imageData, value1, value2)
                    ' Shows value1/value2 as returned by the image data decoder.
                    expanded = expanded & Space(4) & "DataLength=" & value1 & "/" & value2 & "  <Image Data>"
                Case 156
                    modAFP.IOCA_GetBANDIMAGEDATAinfo_Bytes(fieldData, pos, value3, imageData, value1, value2)
                    ' The band decoder returns the lengths in the opposite order, so value2 is
                    ' printed before value1 to match the 146 line.
                    expanded = expanded & Space(4) & "BandNumber=" & value3 & "  DataLength=" & value2 & "/" & value1 & "  <ImageData>"
                Case 184
                Case 187
                Case 206
                Case Else
                    ' Codes that the lookup knows but that have no Case of their own print a
                    ' placeholder instead of decoded details.
                    expanded = expanded & Space(4) & "<Image Data>"
            End Select

            expanded &= vbCrLf
            ' pos moves by the length that the command reader returned for the current command.
            pos = pos + cmdLen
        Loop While pos < fieldLen

        Return expanded
    End Function

End Module
