Imports System.Text

''' <summary>
''' Reads PCL 5 files one field at a time for the explorer and explains each field. A field is
''' one parameterized escape sequence (a combined sequence gives one field per parameter group),
''' a two-character escape sequence, a block of HP-GL/2 commands after Esc%#B, a form feed (the
''' end of a page), or a run of text up to the next escape or form feed. File offsets are 1-based, as everywhere in modFileAPI.
''' </summary>
Module modPCL

    Private Const PCL_ESC As Byte = &H1B
    Private Const PCL_FF As Byte = &H0C
    ' Code page 1252 turns every byte into one character and back, as modFileAPI reads strings.
    Private ReadOnly PCL_Encoding As Encoding = Encoding.GetEncoding(1252)

    ' One parameter group of an escape sequence: the value, its terminator and, for the commands
    ' that carry data, where the data lies. startPos..endPos-1 are the bytes of the field, data
    ' included; the first group starts at the ESC itself.
    Private Structure PCLescGroup
        Dim startPos As Long
        Dim endPos As Long
        Dim value As String
        Dim terminator As Integer
        Dim dataPos As Long
        Dim dataLen As Integer
    End Structure

    ' A window of the file being read, so that the byte-by-byte parsing does not call the file
    ' API for every byte.
    Private PCLcache_FileNumber As Long
    Private PCLcache_FileSize As Long
    Private PCLcache_Start As Long
    Private PCLcache_Bytes() As Byte = New Byte() {}

    ' The field types that PCLfile_ReadCommand returns, with their short name and meaning.
    ' "Esc" stands for the escape byte and "#" for the value.
    Private ReadOnly PCL_FieldTable() As String = {
        "PCL_Text|TEXT|Text", "PCL_GL2|GL2_Commands|HP-GL/2 Commands", "PCL_FF|PAGE_FF|Form Feed (End of Page)",
        "EscE|JOB_Reset|Printer Reset", "Esc%#X|JOB_UEL|Universal Exit Language",
        "Esc&l#X|JOB_NumCopies|Number of Copies", "Esc&l#S|JOB_SimDuplex|Simplex/Duplex Print",
        "Esc&a#G|JOB_SelSide|Duplex Page Side Selection", "Esc&l#U|JOB_OffsetLE|Left Offset Registration",
        "Esc&l#Z|JOB_OffsetSE|Top Offset Registration", "Esc&l#G|JOB_OutBin|Output Bin",
        "Esc&l#T|JOB_Separation|Job Separation", "Esc&u#D|JOB_Resolution|Unit of Measure",
        "Esc&s#C|JOB_TextWrap|End-of-Line Wrap",
        "Esc&l#A|PAGE_PaperSize|Page Size", "Esc&l#P|PAGE_PageLen|Page Length",
        "Esc&l#H|PAGE_PaperSrc|Paper Source", "Esc&l#M|PAGE_MediaType|Media Type",
        "Esc&l#O|PAGE_Orient|Page Orientation", "Esc&a#P|PAGE_PrintDir|Print Direction",
        "Esc&c#T|PAGE_CharDir|Character Text Path Direction", "Esc&t#P|PAGE_TxtParse|Text Parsing Method",
        "Esc&a#L|PAGE_MrgnLeft|Left Margin", "Esc&a#M|PAGE_MrgnRight|Right Margin",
        "Esc9|PAGE_MrgnClear|Clear Horizontal Margins", "Esc&l#E|PAGE_MrgnTop|Top Margin",
        "Esc&l#F|PAGE_TxtLength|Text Length", "Esc&k#H|PAGE_HMindex|Horizontal Motion Index",
        "Esc&l#C|PAGE_VMindex|Vertical Motion Index", "Esc&l#D|PAGE_LnPerInch|Line Spacing",
        "Esc&l#L|PAGE_PerfSkip|Perforation Skip", "Esc&a#R|CUR_Vpos_R|Vertical Position (Rows)",
        "Esc&a#V|CUR_Vpos_DP|Vertical Position (Decipoints)", "Esc*p#Y|CUR_Vpos_D|Vertical Position (PCL Units)",
        "Esc=|CUR_HalfLF|Half-Line Feed", "Esc&a#C|CUR_Hpos_C|Horizontal Position (Columns)",
        "Esc&a#H|CUR_Hpos_DP|Horizontal Position (Decipoints)", "Esc*p#X|CUR_Hpos_D|Horizontal Position (PCL Units)",
        "Esc&k#G|CUR_LineTerm|Line Termination", "Esc&f#S|CUR_PushPopXY|Push/Pop Cursor Position",
        "Esc(#U|FONT_SymSet|Primary Symbol Set", "Esc)#U|FONT_SymSet|Secondary Symbol Set",
        "Esc(s#P|FONT_Spacing|Primary Spacing", "Esc)s#P|FONT_Spacing|Secondary Spacing",
        "Esc(s#H|FONT_Pitch|Primary Pitch", "Esc)s#H|FONT_Pitch|Secondary Pitch",
        "Esc(s#V|FONT_PtSize|Primary Height", "Esc)s#V|FONT_PtSize|Secondary Height",
        "Esc(s#S|FONT_Style|Primary Style", "Esc)s#S|FONT_Style|Secondary Style",
        "Esc(s#B|FONT_Weight|Primary Stroke Weight", "Esc)s#B|FONT_Weight|Secondary Stroke Weight",
        "Esc(s#T|FONT_TypeFace|Primary Typeface", "Esc)s#T|FONT_TypeFace|Secondary Typeface",
        "Esc(#X|FONT_SelID|Primary Font Selection by ID", "Esc)#X|FONT_SelID|Secondary Font Selection by ID",
        "Esc(#@|FONT_Default|Primary Default Font", "Esc)#@|FONT_Default|Secondary Default Font",
        "Esc&d#D|FONT_ULenable|Underline On", "Esc&d@|FONT_ULdisable|Underline Off",
        "Esc&p#C|RAS_PalCtrl|Palette Control", "Esc*c#D|FMAN_FontID|Font ID",
        "Esc*c#E|FMAN_CharCode|Character Code", "Esc*c#F|FMAN_FontCtrl|Font Control",
        "Esc&n#W|FMAN_FontStrID|Alphanumeric ID", "Esc(f#W|FMAN_SymSetDef|Define Symbol Set",
        "Esc*c#R|FMAN_SymSetID|Symbol Set ID Code", "Esc*c#S|FMAN_SymSetCtrl|Symbol Set Control",
        "Esc)s#W|UDSS_Descript|Font Header", "Esc(s#W|UDSS_CharData|Character Data",
        "Esc&f#Y|MACRO_MacID|Macro ID", "Esc&f#X|MACRO_MacCtrl|Macro Control",
        "Esc*t#R|RAS_Resolution|Raster Graphics Resolution", "Esc*r#F|RAS_Presentation|Raster Graphics Presentation",
        "Esc*r#S|RAS_Width|Raster Width", "Esc*r#T|RAS_Height|Raster Height",
        "Esc*r#A|RAS_Start|Start Raster Graphics", "Esc*rB|RAS_End|End Raster Graphics",
        "Esc*rC|RAS_End|End Raster Graphics", "Esc*b#Y|RAS_Yoffset|Raster Y Offset",
        "Esc*b#M|RAS_CompMethod|Raster Compression Method", "Esc*b#W|RAS_Transfer|Transfer Raster Data by Row",
        "Esc*b#V|RAS_Plane|Transfer Raster Data by Plane", "Esc*r#U|RAS_SimpleColor|Simple Color",
        "Esc*v#W|RAS_ConfigImage|Configure Image Data", "Esc*v#S|RAS_FgColor|Foreground Color",
        "Esc*v#A|RAS_ColorA|Color Component 1", "Esc*v#B|RAS_ColorB|Color Component 2",
        "Esc*v#C|RAS_ColorC|Color Component 3", "Esc*v#I|RAS_AssignColor|Assign Color Index",
        "Esc*v#N|RAS_SrcTransp|Source Transparency Mode", "Esc*v#O|RAS_PatTransp|Pattern Transparency Mode",
        "Esc*v#T|RAS_CurPattern|Current Pattern", "Esc*l#O|RAS_LogicalOp|Logical Operation",
        "Esc*c#A|RECT_WidthD|Rectangle Width (PCL Units)", "Esc*c#B|RECT_HeightD|Rectangle Height (PCL Units)",
        "Esc*c#H|RECT_WidthDP|Rectangle Width (Decipoints)", "Esc*c#V|RECT_HeightDP|Rectangle Height (Decipoints)",
        "Esc*c#G|RECT_PatternID|Area Fill ID", "Esc*c#P|RECT_Fill|Fill Rectangular Area",
        "Esc*c#W|RECT_UserPattern|User-Defined Pattern", "Esc*c#Q|RECT_PatternCtrl|Pattern Control",
        "Esc*p#R|RECT_PatternRef|Set Pattern Reference Point", "Esc*c#X|GL2_FrameWidth|Picture Frame Width",
        "Esc*c#Y|GL2_FrameHeight|Picture Frame Height", "Esc*c#T|GL2_FrameAnchor|Set Picture Frame Anchor Point",
        "Esc*c#K|GL2_PlotWidth|HP-GL/2 Plot Horizontal Size", "Esc*c#L|GL2_PlotHeight|HP-GL/2 Plot Vertical Size",
        "Esc%#B|GL2_Enter|Enter HP-GL/2 Mode", "Esc%#A|GL2_Exit|Enter PCL Mode",
        "Esc&p#X|TEXT_Transparent|Transparent Print Data", "EscY|MISC_DisplayOn|Display Functions On",
        "EscZ|MISC_DisplayOff|Display Functions Off", "Escz|MISC_SelfTest|Self Test"}

#Region "Reading the file"

    ''' <summary>
    ''' Reads the field at theFileOffset: its type (for example "Esc&amp;l#O", "PCL_Text",
    ''' "PCL_GL2", "PCL_FF"), its length in bytes, data of data-carrying commands included, so that the next
    ''' field starts at theFileOffset + theFieldLength, and its parameter: the value as written for
    ''' an escape sequence, the data (operation byte and ID string) for Esc&amp;n#W, the text for a
    ''' text run or an HP-GL/2 block. A sequence broken off by a byte that fits nowhere is read up
    ''' to that byte, without terminator. Returns False, with the length of what is there, for a
    ''' field that the end of the file cuts off; False with length 0 past the end of the file.
    ''' </summary>
    Public Function PCLfile_ReadCommand(ByVal theFileName As String, ByVal theFileOffset As Long,
                                        ByRef theFieldTypeSTR As String, ByRef theFieldLength As Integer,
                                        ByRef theFieldParam As String,
                                        Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim pclFileNumber As Long
        Dim fieldGroup As PCLescGroup
        Dim isComplete As Boolean = False
        theFieldTypeSTR = ""
        theFieldLength = 0
        theFieldParam = ""
        If Not PCL_OpenFile(theFileName, openFileNumber, pclFileNumber) Then Return False
        Try
            isComplete = PCL_LocateField(theFileOffset, theFieldTypeSTR, fieldGroup)
            theFieldLength = CInt(fieldGroup.endPos - fieldGroup.startPos)
            Select Case theFieldTypeSTR
                Case "PCL_Text", "PCL_GL2"
                    theFieldParam = PCL_GetText(fieldGroup.startPos, theFieldLength)
                Case "Esc&n#W"
                    ' The alphanumeric ID is in the data, not in the value.
                    theFieldParam = PCL_GetText(fieldGroup.dataPos, CInt(Math.Min(fieldGroup.dataLen, PCLcache_FileSize - fieldGroup.dataPos + 1)))
                Case Else
                    theFieldParam = fieldGroup.value
            End Select
        Finally
            If openFileNumber < 1 Then FileNum_Close(pclFileNumber)
        End Try
        Return isComplete
    End Function

    ''' <summary>
    ''' Returns the data bytes that follow the escape sequence at theFileOffset (the font header
    ''' of Esc)s#W, the character descriptor and data of Esc(s#W, the row of Esc*b#W, ...), only
    ''' as far as the file holds them; extendedLength is their count. A field without data gives
    ''' an empty array.
    ''' </summary>
    Public Function PCLfile_ReadCommandExtendedBytes(ByVal theFileName As String, ByVal theFileOffset As Long,
                                                     ByRef extendedLength As Integer,
                                                     Optional ByVal openFileNumber As Long = -1) As Byte()
        Dim pclFileNumber As Long
        Dim fieldGroup As PCLescGroup
        Dim fieldType As String = ""
        Dim dataBytes() As Byte = New Byte() {}
        extendedLength = 0
        If Not PCL_OpenFile(theFileName, openFileNumber, pclFileNumber) Then Return dataBytes
        Try
            PCL_LocateField(theFileOffset, fieldType, fieldGroup)
            If fieldGroup.dataLen > 0 Then
                extendedLength = CInt(Math.Min(fieldGroup.dataLen, PCLcache_FileSize - fieldGroup.dataPos + 1))
                If extendedLength > 0 Then
                    ReDim dataBytes(extendedLength - 1)
                    FileNum_Binary_GetBytes(pclFileNumber, fieldGroup.dataPos, extendedLength, dataBytes)
                End If
            End If
        Finally
            If openFileNumber < 1 Then FileNum_Close(pclFileNumber)
        End Try
        Return dataBytes
    End Function

    ' Opens the file when no open file number is passed, and sets up the byte window.
    Private Function PCL_OpenFile(ByVal theFileName As String, ByVal openFileNumber As Long, ByRef pclFileNumber As Long) As Boolean
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(theFileName, openFileNumber, pclFileNumber) Then Return False
        PCLcache_FileNumber = pclFileNumber
        PCLcache_FileSize = FileNum_GetFileSize(pclFileNumber)
        PCLcache_Start = 0
        PCLcache_Bytes = New Byte() {}
        Return True
    End Function

    ' Loads the window of up to 4096 bytes that starts at startPos.
    Private Sub PCL_CacheLoad(ByVal startPos As Long)
        Dim readLen As Integer = CInt(Math.Min(4096, PCLcache_FileSize - startPos + 1))
        PCLcache_Start = startPos
        If readLen < 1 Then
            PCLcache_Bytes = New Byte() {}
            Exit Sub
        End If
        ReDim PCLcache_Bytes(readLen - 1)
        FileNum_Binary_GetBytes(PCLcache_FileNumber, startPos, readLen, PCLcache_Bytes)
    End Sub

    ' The byte at the 1-based position, or -1 outside the file.
    Private Function PCL_ByteAt(ByVal filePos As Long) As Integer
        If filePos < 1 Or filePos > PCLcache_FileSize Then Return -1
        If filePos < PCLcache_Start Or filePos >= PCLcache_Start + PCLcache_Bytes.Length Then PCL_CacheLoad(filePos)
        Return PCLcache_Bytes(CInt(filePos - PCLcache_Start))
    End Function

    ' The position of the next escape byte (or form feed, when stopAtFF) at or after filePos, or
    ' the file size + 1.
    Private Function PCL_FindNextEsc(ByVal filePos As Long, ByVal stopAtFF As Boolean) As Long
        Dim ii As Integer
        Do While filePos <= PCLcache_FileSize
            If filePos < PCLcache_Start Or filePos >= PCLcache_Start + PCLcache_Bytes.Length Then PCL_CacheLoad(filePos)
            For ii = CInt(filePos - PCLcache_Start) To PCLcache_Bytes.Length - 1
                If PCLcache_Bytes(ii) = PCL_ESC Or (stopAtFF And PCLcache_Bytes(ii) = PCL_FF) Then Return PCLcache_Start + ii
            Next
            filePos = PCLcache_Start + PCLcache_Bytes.Length
        Loop
        Return PCLcache_FileSize + 1
    End Function

    ' The bytes at filePos as text, in code page 1252.
    Private Function PCL_GetText(ByVal filePos As Long, ByVal textLen As Integer) As String
        If textLen < 1 Then Return ""
        Dim textBytes(textLen - 1) As Byte
        FileNum_Binary_GetBytes(PCLcache_FileNumber, filePos, textLen, textBytes)
        Return PCL_Encoding.GetString(textBytes, 0, textLen)
    End Function

    ' Finds the field at fieldPos: an escape sequence's first group when an escape byte is there;
    ' otherwise a later group of a combined sequence that ends right before fieldPos, an HP-GL/2
    ' block after Esc%#B, or a text run. Returns True for a complete field.
    Private Function PCL_LocateField(ByVal fieldPos As Long, ByRef fieldType As String, ByRef fieldGroup As PCLescGroup) As Boolean
        Dim seqGroups() As PCLescGroup = Nothing
        Dim groupCount As Integer
        Dim paramChar, groupChar As Integer
        Dim escPos As Long
        Dim ii As Integer

        fieldGroup = New PCLescGroup
        fieldGroup.startPos = fieldPos
        fieldGroup.endPos = fieldPos
        fieldGroup.value = ""
        fieldGroup.terminator = -1
        If fieldPos < 1 Or fieldPos > PCLcache_FileSize Then Return False

        If PCL_ByteAt(fieldPos) = PCL_FF Then
            fieldType = "PCL_FF"
            fieldGroup.endPos = fieldPos + 1
            Return True
        End If
        If PCL_ByteAt(fieldPos) = PCL_ESC Then
            PCL_ParseSequence(fieldPos, paramChar, groupChar, seqGroups, groupCount)
            fieldGroup = seqGroups(0)
            fieldType = PCL_BuildFieldType(paramChar, groupChar, fieldGroup)
            Return PCL_IsGroupComplete(fieldGroup)
        End If

        ' Not at an escape byte: look back for the sequence the position may belong to.
        fieldType = "PCL_Text"
        PCL_CacheLoad(Math.Max(1, fieldPos - 512))
        escPos = -1
        For ii = CInt(fieldPos - PCLcache_Start) - 1 To 0 Step -1
            If PCLcache_Bytes(ii) = PCL_ESC Then escPos = PCLcache_Start + ii : Exit For
        Next
        If escPos > 0 Then
            PCL_ParseSequence(escPos, paramChar, groupChar, seqGroups, groupCount)
            For ii = 0 To groupCount - 2
                If seqGroups(ii).endPos = fieldPos Then
                    fieldGroup = seqGroups(ii + 1)
                    fieldType = PCL_BuildFieldType(paramChar, groupChar, fieldGroup)
                    Return PCL_IsGroupComplete(fieldGroup)
                End If
            Next
            If seqGroups(groupCount - 1).endPos = fieldPos And paramChar = Asc("%") And groupChar = 0 _
               And seqGroups(groupCount - 1).terminator = Asc("B") Then
                fieldType = "PCL_GL2"
            End If
        End If
        ' A form feed in HP-GL/2 mode does not end the page.
        fieldGroup.endPos = PCL_FindNextEsc(fieldPos, fieldType = "PCL_Text")
        Return True
    End Function

    ' False only for a field that the end of the file cuts off.
    Private Function PCL_IsGroupComplete(ByRef fieldGroup As PCLescGroup) As Boolean
        If fieldGroup.terminator < 0 Then Return fieldGroup.endPos <= PCLcache_FileSize
        Return fieldGroup.dataPos + fieldGroup.dataLen - 1 <= PCLcache_FileSize
    End Function

    ' "Esc", the parameterized and group characters, "#" when a value is there and the
    ' terminator in upper case; "Esc" and the character of a two-character sequence.
    Private Function PCL_BuildFieldType(ByVal paramChar As Integer, ByVal groupChar As Integer, ByRef fieldGroup As PCLescGroup) As String
        Dim typeSTR As String = "Esc"
        If paramChar = 0 Then
            If fieldGroup.terminator >= 0 Then typeSTR &= Chr(fieldGroup.terminator)
            Return typeSTR
        End If
        typeSTR &= Chr(paramChar)
        If groupChar <> 0 Then typeSTR &= Chr(groupChar)
        If fieldGroup.value <> "" Then typeSTR &= "#"
        If fieldGroup.terminator >= 0 Then typeSTR &= UCase(Chr(fieldGroup.terminator))
        Return typeSTR
    End Function

    ' Whether a group with this terminator is followed by as many data bytes as its value.
    Private Function PCL_IsDataCommand(ByVal paramChar As Integer, ByVal groupChar As Integer, ByVal terminator As Integer) As Boolean
        Dim termChar As String = UCase(Chr(terminator))
        If termChar = "W" Then Return True
        If paramChar = Asc("*") And groupChar = Asc("b") And termChar = "V" Then Return True
        If paramChar = Asc("&") And groupChar = Asc("p") And termChar = "X" Then Return True
        Return False
    End Function

    ' Parses the escape sequence whose escape byte is at escPos into its parameter groups. A
    ' lower-case terminator (60h-7Eh) combines the next group into the same sequence, an upper-
    ' case one (40h-5Eh) ends it. The last group has terminator -1 when the file ends or a byte
    ' that fits nowhere comes before its terminator.
    Private Sub PCL_ParseSequence(ByVal escPos As Long, ByRef paramChar As Integer, ByRef groupChar As Integer,
                                  ByRef seqGroups() As PCLescGroup, ByRef groupCount As Integer)
        Dim readPos As Long = escPos + 1
        Dim c As Integer
        Dim oneGroup As PCLescGroup

        paramChar = 0
        groupChar = 0
        groupCount = 0
        ReDim seqGroups(3)
        oneGroup = New PCLescGroup
        oneGroup.startPos = escPos
        oneGroup.value = ""
        oneGroup.terminator = -1

        c = PCL_ByteAt(readPos)
        If c >= &H30 And c <= &H7E Then
            ' Two-character escape sequence, such as EscE.
            oneGroup.terminator = c
            readPos += 1
        ElseIf c >= &H21 And c <= &H2F Then
            paramChar = c
            readPos += 1
            c = PCL_ByteAt(readPos)
            If c >= &H60 And c <= &H7E Then
                groupChar = c
                readPos += 1
            End If
            Do
                c = PCL_ByteAt(readPos)
                Do While c = Asc("+") Or c = Asc("-") Or c = Asc(".") Or (c >= Asc("0") And c <= Asc("9"))
                    oneGroup.value &= Chr(c)
                    readPos += 1
                    c = PCL_ByteAt(readPos)
                Loop
                If c < &H40 Or c > &H7E Or c = &H5F Then
                    ' No terminator. After a combined group that is the end of the sequence.
                    If groupCount > 0 And oneGroup.value = "" Then Exit Do
                    oneGroup.endPos = readPos
                    Exit Do
                End If
                oneGroup.terminator = c
                readPos += 1
                oneGroup.dataPos = readPos
                If PCL_IsDataCommand(paramChar, groupChar, c) Then
                    oneGroup.dataLen = CInt(Math.Max(0, Math.Min(Val(oneGroup.value), Integer.MaxValue)))
                    readPos = Math.Min(readPos + oneGroup.dataLen, PCLcache_FileSize + 1)
                End If
                oneGroup.endPos = readPos
                If c <= &H5E Then Exit Do
                ' Lower-case terminator: the next group follows.
                If groupCount = seqGroups.Length Then ReDim Preserve seqGroups(groupCount * 2)
                seqGroups(groupCount) = oneGroup
                groupCount += 1
                oneGroup = New PCLescGroup
                oneGroup.startPos = readPos
                oneGroup.value = ""
                oneGroup.terminator = -1
            Loop
            If oneGroup.endPos = 0 Then Exit Sub
        End If
        ' An escape byte followed by nothing usable stands alone.
        oneGroup.endPos = readPos
        If groupCount = seqGroups.Length Then ReDim Preserve seqGroups(groupCount)
        seqGroups(groupCount) = oneGroup
        groupCount += 1
    End Sub

#End Region

#Region "Field explanation"

    ''' <summary>
    ''' Gives the short name (JOB_, PAGE_, CUR_, FONT_, FMAN_, MACRO_, RAS_, RECT_, GL2_ ...) and
    ''' the meaning of a field type from PCLfile_ReadCommand. HP-GL/2 mode opens a level and the
    ''' return to PCL mode closes it.
    ''' </summary>
    Public Sub PCL_GetFieldExplanation(ByVal theFieldTypeSTR As String, ByRef theMachineCode As String,
                                       ByRef theExplanation As String, ByRef theIndentChange As Integer)
        Dim tableParts() As String
        theIndentChange = 0
        For Each tableLine As String In PCL_FieldTable
            tableParts = Split(tableLine, "|")
            If tableParts(0) = theFieldTypeSTR Then
                theMachineCode = tableParts(1)
                theExplanation = tableParts(2)
                If theFieldTypeSTR = "Esc%#B" Then theIndentChange = 1
                If theFieldTypeSTR = "Esc%#A" Then theIndentChange = -1
                Exit Sub
            End If
        Next
        theMachineCode = theFieldTypeSTR
        ' Without a terminator, or an escape byte with nothing usable after it.
        If theFieldTypeSTR = "Esc" Or (Len(theFieldTypeSTR) > 4 And Not Right(theFieldTypeSTR, 1) Like "[@-^]") _
           Or (Len(theFieldTypeSTR) = 4 And Right(theFieldTypeSTR, 1) < "0") Then
            theExplanation = "Incomplete Escape Sequence"
        Else
            theExplanation = "Unknown Escape Sequence"
        End If
    End Sub

#End Region

#Region "Field information: job control"

    Public Sub PCL_GetFieldInfo_JOB_UEL(ByVal theFieldParam As String, ByRef uelText As String)
        If Val(theFieldParam) = -12345 Then
            uelText = "Exit to PJL"
        Else
            uelText = "Invalid UEL value " & theFieldParam
        End If
    End Sub

    Public Sub PCL_GetFieldInfo_JOB_TextWrap(ByVal theFieldParam As String, ByRef wrapEnabled As Boolean)
        ' 0 enables the wrap, 1 disables it.
        wrapEnabled = (CInt(Val(theFieldParam)) = 0)
    End Sub

    Public Sub PCL_GetFieldInfo_JOB_NumCopies(ByVal theFieldParam As String, ByRef numCopies As Integer)
        numCopies = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_JOB_SimDuplex(ByVal theFieldParam As String, ByRef duplexCode As Integer, ByRef duplexText As String)
        duplexCode = PCL_ParamToInt(theFieldParam)
        duplexText = PCL_CodeName(duplexCode, "0=Simplex|1=Duplex, Long-Edge Binding|2=Duplex, Short-Edge Binding")
    End Sub

    ' Left (long edge) offset registration, in decipoints.
    Public Sub PCL_GetFieldInfo_JOB_OffsetLE(ByVal theFieldParam As String, ByRef offsetDecipoints As Double)
        offsetDecipoints = Val(theFieldParam)
    End Sub

    ' Top (short edge) offset registration, in decipoints.
    Public Sub PCL_GetFieldInfo_JOB_OffsetSE(ByVal theFieldParam As String, ByRef offsetDecipoints As Double)
        offsetDecipoints = Val(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_JOB_SelSide(ByVal theFieldParam As String, ByRef sideCode As Integer, ByRef sideText As String)
        sideCode = PCL_ParamToInt(theFieldParam)
        sideText = PCL_CodeName(sideCode, "0=Next Side|1=Front Side|2=Back Side")
    End Sub

    Public Sub PCL_GetFieldInfo_JOB_OutBin(ByVal theFieldParam As String, ByRef binCode As Integer, ByRef binText As String)
        binCode = PCL_ParamToInt(theFieldParam)
        binText = PCL_CodeName(binCode, "1=Upper Output Bin|2=Rear Output Bin")
        If binCode > 2 Then binText = "Device Output Bin " & binCode
    End Sub

    ' PCL units per inch.
    Public Sub PCL_GetFieldInfo_JOB_Resolution(ByVal theFieldParam As String, ByRef unitsPerInch As Integer)
        unitsPerInch = PCL_ParamToInt(theFieldParam)
    End Sub

#End Region

#Region "Field information: page control"

    ' The paper's name and its width and height in inches, portrait.
    Public Sub PCL_GetFieldInfo_PAGE_PaperSize(ByVal theFieldParam As String, ByRef sizeCode As Integer, ByRef sizeName As String,
                                               ByRef sizeWidth As Double, ByRef sizeHeight As Double)
        Dim mm As Double = 1 / 25.4
        sizeCode = PCL_ParamToInt(theFieldParam)
        sizeWidth = 0
        sizeHeight = 0
        Select Case sizeCode
            Case 1 : sizeName = "Executive" : sizeWidth = 7.25 : sizeHeight = 10.5
            Case 2 : sizeName = "Letter" : sizeWidth = 8.5 : sizeHeight = 11
            Case 3 : sizeName = "Legal" : sizeWidth = 8.5 : sizeHeight = 14
            Case 6 : sizeName = "Ledger" : sizeWidth = 11 : sizeHeight = 17
            Case 25 : sizeName = "A5" : sizeWidth = 148 * mm : sizeHeight = 210 * mm
            Case 26 : sizeName = "A4" : sizeWidth = 210 * mm : sizeHeight = 297 * mm
            Case 27 : sizeName = "A3" : sizeWidth = 297 * mm : sizeHeight = 420 * mm
            Case 45 : sizeName = "JIS B5" : sizeWidth = 182 * mm : sizeHeight = 257 * mm
            Case 46 : sizeName = "JIS B4" : sizeWidth = 257 * mm : sizeHeight = 364 * mm
            Case 71 : sizeName = "Hagaki Postcard" : sizeWidth = 100 * mm : sizeHeight = 148 * mm
            Case 72 : sizeName = "Oufuku-Hagaki Postcard" : sizeWidth = 148 * mm : sizeHeight = 200 * mm
            Case 80 : sizeName = "Monarch Envelope" : sizeWidth = 3.875 : sizeHeight = 7.5
            Case 81 : sizeName = "Commercial 10 Envelope" : sizeWidth = 4.125 : sizeHeight = 9.5
            Case 90 : sizeName = "DL Envelope" : sizeWidth = 110 * mm : sizeHeight = 220 * mm
            Case 91 : sizeName = "C5 Envelope" : sizeWidth = 162 * mm : sizeHeight = 229 * mm
            Case 100 : sizeName = "B5 Envelope" : sizeWidth = 176 * mm : sizeHeight = 250 * mm
            Case 101 : sizeName = "Custom"
            Case Else : sizeName = "Unknown Page Size " & sizeCode
        End Select
    End Sub

    ' Page length in lines.
    Public Sub PCL_GetFieldInfo_PAGE_PageLen(ByVal theFieldParam As String, ByRef pageLines As Integer)
        pageLines = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_PaperSrc(ByVal theFieldParam As String, ByRef sourceCode As Integer, ByRef sourceText As String)
        sourceCode = PCL_ParamToInt(theFieldParam)
        sourceText = PCL_CodeName(sourceCode, "0=Eject Page|1=Main Paper Source|2=Manual Feed, Paper|3=Manual Feed, Envelope|" &
                                  "4=Alternate Paper Source|5=Optional Large Paper Source|6=Envelope Feeder|7=Auto Select|8=Tray 1")
        If sourceCode > 8 Then sourceText = "Device Paper Source " & sourceCode
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_Orient(ByVal theFieldParam As String, ByRef orientCode As Integer, ByRef orientText As String)
        orientCode = PCL_ParamToInt(theFieldParam)
        PCL_GetDescription_CharacterOrientation(orientCode, orientText)
    End Sub

    ' Print direction in degrees counterclockwise.
    Public Sub PCL_GetFieldInfo_PAGE_PrintDir(ByVal theFieldParam As String, ByRef directionDegrees As Integer)
        directionDegrees = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_CharDir(ByVal theFieldParam As String, ByRef pathCode As Integer, ByRef pathText As String)
        pathCode = PCL_ParamToInt(theFieldParam)
        pathText = PCL_CodeName(pathCode, "0=Horizontal|-1=Vertical")
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_TxtParse(ByVal theFieldParam As String, ByRef parseCode As Integer, ByRef parseText As String)
        parseCode = PCL_ParamToInt(theFieldParam)
        parseText = PCL_CodeName(parseCode, "0=1-Byte|1=1-Byte|21=2-Byte|31=Shift-JIS|38=1-Byte and 2-Byte|83=UTF-8")
    End Sub

    ' Left margin column.
    Public Sub PCL_GetFieldInfo_PAGE_MrgnLeft(ByVal theFieldParam As String, ByRef marginColumn As Integer)
        marginColumn = PCL_ParamToInt(theFieldParam)
    End Sub

    ' Right margin column.
    Public Sub PCL_GetFieldInfo_PAGE_MrgnRight(ByVal theFieldParam As String, ByRef marginColumn As Integer)
        marginColumn = PCL_ParamToInt(theFieldParam)
    End Sub

    ' Top margin row.
    Public Sub PCL_GetFieldInfo_PAGE_MrgnTop(ByVal theFieldParam As String, ByRef marginRow As Integer)
        marginRow = PCL_ParamToInt(theFieldParam)
    End Sub

    ' Horizontal motion index in 1/120 inch.
    Public Sub PCL_GetFieldInfo_PAGE_HMindex(ByVal theFieldParam As String, ByRef motionIndex As Double)
        motionIndex = Val(theFieldParam)
    End Sub

    ' Vertical motion index in 1/48 inch.
    Public Sub PCL_GetFieldInfo_PAGE_VMindex(ByVal theFieldParam As String, ByRef motionIndex As Double)
        motionIndex = Val(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_LnPerInch(ByVal theFieldParam As String, ByRef linesPerInch As Integer)
        linesPerInch = PCL_ParamToInt(theFieldParam)
    End Sub

    ' Text length in lines.
    Public Sub PCL_GetFieldInfo_PAGE_TxtLength(ByVal theFieldParam As String, ByRef textLines As Integer)
        textLines = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_PAGE_PerfSkip(ByVal theFieldParam As String, ByRef skipEnabled As Boolean)
        ' 1 enables the skip, 0 disables it.
        skipEnabled = (CInt(Val(theFieldParam)) = 1)
    End Sub

#End Region

#Region "Field information: cursor positioning"

    Public Sub PCL_GetFieldInfo_CUR_Vpos_R(ByVal theFieldParam As String, ByRef posRows As Integer)
        posRows = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_Vpos_DP(ByVal theFieldParam As String, ByRef posDecipoints As Double)
        posDecipoints = Val(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_Vpos_D(ByVal theFieldParam As String, ByRef posUnits As Integer)
        posUnits = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_Hpos_C(ByVal theFieldParam As String, ByRef posColumns As Integer)
        posColumns = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_Hpos_DP(ByVal theFieldParam As String, ByRef posDecipoints As Double)
        posDecipoints = Val(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_Hpos_D(ByVal theFieldParam As String, ByRef posUnits As Integer)
        posUnits = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_LineTerm(ByVal theFieldParam As String, ByRef termCode As Integer, ByRef termText As String)
        termCode = PCL_ParamToInt(theFieldParam)
        termText = PCL_CodeName(termCode, "0=CR=CR, LF=LF, FF=FF|1=CR=CR+LF, LF=LF, FF=FF|" &
                                "2=CR=CR, LF=CR+LF, FF=CR+FF|3=CR=CR+LF, LF=CR+LF, FF=CR+FF")
    End Sub

    Public Sub PCL_GetFieldInfo_CUR_PushPopXY(ByVal theFieldParam As String, ByRef pushPopCode As Integer, ByRef pushPopText As String)
        pushPopCode = PCL_ParamToInt(theFieldParam)
        pushPopText = PCL_CodeName(pushPopCode, "0=Push Position|1=Pop Position")
    End Sub

#End Region

#Region "Field information: fonts and font management"

    Public Sub PCL_GetFieldInfo_FONT_Spacing(ByVal theFieldParam As String, ByRef spacingCode As Integer, ByRef spacingText As String)
        spacingCode = PCL_ParamToInt(theFieldParam)
        spacingText = PCL_CodeName(spacingCode, "0=Fixed|1=Proportional")
    End Sub

    ' Characters per inch.
    Public Sub PCL_GetFieldInfo_FONT_Pitch(ByVal theFieldParam As String, ByRef charsPerInch As Double)
        charsPerInch = Val(theFieldParam)
    End Sub

    ' Height in points.
    Public Sub PCL_GetFieldInfo_FONT_PtSize(ByVal theFieldParam As String, ByRef pointSize As Double)
        pointSize = Val(theFieldParam)
    End Sub

    ' Style = posture + 4 x width + 32 x structure.
    Public Sub PCL_GetFieldInfo_FONT_Style(ByVal theFieldParam As String, ByRef styleCode As Integer, ByRef styleText As String)
        styleCode = PCL_ParamToInt(theFieldParam)
        Dim postureName As String = PCL_CodeName(styleCode And 3, "0=Upright|1=Italic|2=Alternate Italic|3=Reserved Posture")
        Dim widthName As String = PCL_CodeName((styleCode \ 4) And 7, "0=|1=Condensed|2=Compressed|3=Extra Compressed|" &
                                               "4=Ultra Compressed|5=Reserved Width|6=Expanded|7=Extra Expanded")
        Dim structureName As String = PCL_CodeName(styleCode \ 32, "0=|1=Outline|2=Inline|3=Contour|4=Solid with Shadow|" &
                                                   "5=Outline with Shadow|6=Inline with Shadow|7=Contour with Shadow|" &
                                                   "8=Patterned|9=Patterned|10=Patterned|11=Patterned|12=Patterned with Shadow|" &
                                                   "13=Patterned with Shadow|14=Patterned with Shadow|15=Patterned with Shadow|" &
                                                   "16=Inverse|17=Inverse in Open Border|31=Unknown Structure")
        If styleCode < 0 Or styleCode \ 32 > 31 Then structureName = "Unknown Structure"
        styleText = Trim(Trim(widthName & " " & postureName) & " " & structureName)
    End Sub

    Public Sub PCL_GetFieldInfo_FONT_Weight(ByVal theFieldParam As String, ByRef weightCode As Integer, ByRef weightText As String)
        weightCode = PCL_ParamToInt(theFieldParam)
        weightText = PCL_CodeName(weightCode, "-7=Ultra Thin|-6=Extra Thin|-5=Thin|-4=Extra Light|-3=Light|-2=Demi Light|" &
                                  "-1=Semi Light|0=Medium|1=Semi Bold|2=Demi Bold|3=Bold|4=Extra Bold|5=Black|" &
                                  "6=Extra Black|7=Ultra Black")
    End Sub

    Public Sub PCL_GetFieldInfo_FONT_TypeFace(ByVal theFieldParam As String, ByRef typefaceCode As Integer, ByRef typefaceText As String)
        typefaceCode = PCL_ParamToInt(theFieldParam)
        typefaceText = PCL_CodeName(typefaceCode, "0=Line Printer|1=Pica|2=Elite|3=Courier|4=Helvetica|5=Times Roman|" &
                                    "6=Letter Gothic|7=Script|8=Prestige|9=Caslon|10=Orator|11=Presentations|" &
                                    "4099=Courier|4101=CG Times|4102=Letter Gothic|4113=CG Omega|4116=Coronet|" &
                                    "4140=Clarendon Condensed|4148=Univers|4168=Antique Olive|4197=Garamond Antiqua|" &
                                    "4297=Marigold|4362=Albertus|16602=Arial|16686=Symbol|16901=Times New Roman|31402=Wingdings")
    End Sub

    Public Sub PCL_GetFieldInfo_FONT_SelID(ByVal theFieldParam As String, ByRef fontID As Integer)
        fontID = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_FONT_ULenable(ByVal theFieldParam As String, ByRef underlineCode As Integer, ByRef underlineText As String)
        underlineCode = PCL_ParamToInt(theFieldParam)
        underlineText = PCL_CodeName(underlineCode, "0=Underline-ON, Fixed|3=Underline-ON, Floating")
    End Sub

    Public Sub PCL_GetFieldInfo_FMAN_FontID(ByVal theFieldParam As String, ByRef fontID As Integer)
        fontID = PCL_ParamToInt(theFieldParam)
    End Sub

    Public Sub PCL_GetFieldInfo_FMAN_FontCtrl(ByVal theFieldParam As String, ByRef controlCode As Integer, ByRef controlText As String)
        controlCode = PCL_ParamToInt(theFieldParam)
        controlText = PCL_CodeName(controlCode, "0=Delete All Fonts|1=Delete All Temporary Fonts|2=Delete Font (Font ID)|" &
                                   "3=Delete Character (Font ID, Character Code)|4=Make Font Temporary|" &
                                   "5=Make Font Permanent|6=Copy/Assign Current Font")
    End Sub

    ' The parameter of Esc&n#W is its data: the operation byte, then the ID string.
    Public Sub PCL_GetFieldInfo_FMAN_FontStrID(ByVal theFieldParam As String, ByRef idText As String)
        If theFieldParam = "" Then
            idText = ""
            Exit Sub
        End If
        Dim operationCode As Integer = AscW(theFieldParam.Chars(0))
        idText = PCL_CodeName(operationCode, "0=Set Current Font ID|1=Associate Font|2=Select Font as Primary|" &
                              "3=Select Font as Secondary|4=Set Current Macro ID|5=Associate Macro|20=Delete Font Association|" &
                              "21=Delete Macro|100=Set Media Type")
        idText &= ": " & Mid(theFieldParam, 2)
    End Sub

#End Region

#Region "Field information: macros and raster graphics"

    Public Sub PCL_GetFieldInfo_MACRO_MacCtrl(ByVal theFieldParam As String, ByRef controlCode As Integer, ByRef controlText As String)
        controlCode = PCL_ParamToInt(theFieldParam)
        controlText = PCL_CodeName(controlCode, "0=Start Macro Definition|1=Stop Macro Definition|2=Execute Macro|" &
                                   "3=Call Macro|4=Enable Overlay|5=Disable Overlay|6=Delete All Macros|" &
                                   "7=Delete All Temporary Macros|8=Delete Macro (Macro ID)|9=Make Macro Temporary|" &
                                   "10=Make Macro Permanent")
    End Sub

    Public Sub PCL_GetFieldInfo_RAS_CompMethod(ByVal theFieldParam As String, ByRef methodCode As Integer, ByRef methodText As String)
        methodCode = PCL_ParamToInt(theFieldParam)
        methodText = PCL_CodeName(methodCode, "0=Unencoded|1=Run-Length Encoding|2=Tagged Image File Format (PackBits)|" &
                                  "3=Delta Row Compression|5=Adaptive Compression|9=Replacement Delta Row")
    End Sub

#End Region

#Region "Field information: downloaded fonts and characters"

    ''' <summary>
    ''' Decodes the data of Esc(s#W: a character descriptor (format, continuation, descriptor
    ''' size, class, orientation, left and top offsets, width, height and delta X in dots) and
    ''' the character data after it. A continuation block holds only format, continuation and
    ''' data.
    ''' </summary>
    Public Sub PCL_GetFieldInfo_UDSS_CharData(ByVal theCharData As String, ByRef formatValue As Integer, ByRef continuation As Integer,
                                              ByRef descriptorSize As Integer, ByRef classValue As Integer, ByRef orientation As Integer,
                                              ByRef xOffset As Integer, ByRef yOffset As Integer,
                                              ByRef cellWidth As Integer, ByRef cellHeight As Integer,
                                              ByRef deltaX As Double, ByRef bitmapData() As Byte)
        Dim charBytes() As Byte = PCL_Encoding.GetBytes(theCharData)
        Dim dataStart As Integer = 2
        formatValue = ArrayB_GetBigEndian(charBytes, 0, 1)
        continuation = ArrayB_GetBigEndian(charBytes, 1, 1)
        descriptorSize = 0 : classValue = 0 : orientation = 0
        xOffset = 0 : yOffset = 0 : cellWidth = 0 : cellHeight = 0 : deltaX = 0
        If continuation = 0 Then
            descriptorSize = ArrayB_GetBigEndian(charBytes, 2, 1)
            classValue = ArrayB_GetBigEndian(charBytes, 3, 1)
            orientation = ArrayB_GetBigEndian(charBytes, 4, 1)
            If descriptorSize >= 14 Then
                xOffset = ArrayB_GetBigEndian(charBytes, 6, 2, , True)
                yOffset = ArrayB_GetBigEndian(charBytes, 8, 2, , True)
                cellWidth = ArrayB_GetBigEndian(charBytes, 10, 2)
                cellHeight = ArrayB_GetBigEndian(charBytes, 12, 2)
                ' Delta X is in quarter dots.
                deltaX = ArrayB_GetBigEndian(charBytes, 14, 2, , True) / 4
            End If
            dataStart = 2 + descriptorSize
        End If
        If dataStart > charBytes.Length Then dataStart = charBytes.Length
        ReDim bitmapData(charBytes.Length - dataStart - 1)
        Array.Copy(charBytes, dataStart, bitmapData, 0, bitmapData.Length)
    End Sub

    ''' <summary>
    ''' Decodes the font header of Esc)s#W. Pitch, text height and text width are in dots (pitch
    ''' with its extended part); font height, x-height, underline values and cell sizes are as the
    ''' header holds them (height and x-height in quarter dots). Scale factor exists only in the
    ''' scalable formats (10, 11, 15).
    ''' </summary>
    Public Sub PCL_GetFieldInfo_UDSS_Descript(ByVal theHeaderData As String, ByRef descriptorFormat As Integer, ByRef fontType As Integer,
                                              ByRef baseLine As Integer, ByRef cellWidth As Integer, ByRef cellHeight As Integer,
                                              ByRef orientation As Integer, ByRef spacing As Integer, ByRef symbolSet As Integer,
                                              ByRef pitch As Double, ByRef fontHeight As Integer, ByRef xHeight As Integer,
                                              ByRef widthType As Integer, ByRef style As Integer, ByRef strokeWeight As Integer,
                                              ByRef typeface As Integer, ByRef underlinePosition As Integer, ByRef underlineThickness As Integer,
                                              ByRef textHeight As Double, ByRef textWidth As Double,
                                              ByRef firstCode As Integer, ByRef lastCode As Integer, ByRef capHeight As Integer,
                                              ByRef fontName As String, ByRef scaleFactor As Integer)
        Dim hdr() As Byte = PCL_Encoding.GetBytes(theHeaderData)
        descriptorFormat = ArrayB_GetBigEndian(hdr, 2, 1)
        fontType = ArrayB_GetBigEndian(hdr, 3, 1)
        style = ArrayB_GetBigEndian(hdr, 4, 1) * 256 + ArrayB_GetBigEndian(hdr, 23, 1)
        baseLine = ArrayB_GetBigEndian(hdr, 6, 2)
        cellWidth = ArrayB_GetBigEndian(hdr, 8, 2)
        cellHeight = ArrayB_GetBigEndian(hdr, 10, 2)
        orientation = ArrayB_GetBigEndian(hdr, 12, 1)
        spacing = ArrayB_GetBigEndian(hdr, 13, 1)
        symbolSet = ArrayB_GetBigEndian(hdr, 14, 2)
        pitch = (ArrayB_GetBigEndian(hdr, 16, 2) + ArrayB_GetBigEndian(hdr, 40, 1) / 256) / 4
        fontHeight = ArrayB_GetBigEndian(hdr, 18, 2)
        xHeight = ArrayB_GetBigEndian(hdr, 20, 2)
        widthType = ArrayB_GetBigEndian(hdr, 22, 1, , True)
        strokeWeight = ArrayB_GetBigEndian(hdr, 24, 1, , True)
        typeface = ArrayB_GetBigEndian(hdr, 26, 1) * 256 + ArrayB_GetBigEndian(hdr, 25, 1)
        underlinePosition = ArrayB_GetBigEndian(hdr, 30, 1, , True)
        underlineThickness = ArrayB_GetBigEndian(hdr, 31, 1)
        textHeight = ArrayB_GetBigEndian(hdr, 32, 2) / 4
        textWidth = ArrayB_GetBigEndian(hdr, 34, 2) / 4
        firstCode = ArrayB_GetBigEndian(hdr, 36, 2)
        lastCode = ArrayB_GetBigEndian(hdr, 38, 2)
        capHeight = ArrayB_GetBigEndian(hdr, 42, 2)
        fontName = ""
        If hdr.Length > 48 Then fontName = Trim(PCL_Encoding.GetString(hdr, 48, Math.Min(16, hdr.Length - 48)).Replace(Chr(0), " "))
        scaleFactor = 0
        If descriptorFormat = 10 Or descriptorFormat = 11 Or descriptorFormat = 15 Then scaleFactor = ArrayB_GetBigEndian(hdr, 64, 2)
    End Sub

    Public Sub PCL_GetDescription_CharacterOrientation(ByVal orientation As Integer, ByRef orientationText As String)
        orientationText = PCL_CodeName(orientation, "0=Portrait|1=Landscape|2=Reverse Portrait|3=Reverse Landscape")
    End Sub

    Public Sub PCL_GetDescription_CharacterEncodingClass(ByVal classValue As Integer, ByRef classText As String)
        classText = PCL_CodeName(classValue, "1=Bitmap|2=Compressed Bitmap|3=Contour (Intellifont Scalable)|" &
                                 "4=Compound Contour (Intellifont Scalable)|15=TrueType Scalable")
    End Sub

#End Region

#Region "HP-GL/2"

    ''' <summary>
    ''' Splits HP-GL/2 text into its commands: a two-letter mnemonic and its parameters, each
    ''' ended by a semicolon (not kept) or by the next mnemonic. A label (LB, BL) runs to the
    ''' label terminator, labelTerminator at first and as DT changes it; CO takes a quoted
    ''' comment, SM one character, PE its encoded data up to the semicolon.
    ''' </summary>
    Public Sub GL2_SeparateCommands(ByVal gl2Text As String, ByRef retCommands() As String, ByVal labelTerminator As Integer)
        Dim cmdList As New List(Of String)
        Dim textLen As Integer = Len(gl2Text)
        Dim pos As Integer = 1
        Dim mnemonic As String
        Dim cmdStart, endPos As Integer
        Dim c As String

        Do While pos < textLen
            If Not (Mid(gl2Text, pos, 2) Like "[A-Za-z][A-Za-z]") Then
                ' Separators, blanks and anything that cannot start a mnemonic.
                pos += 1
                Continue Do
            End If
            mnemonic = UCase(Mid(gl2Text, pos, 2))
            cmdStart = pos + 2
            Select Case mnemonic
                Case "LB", "BL"
                    endPos = InStr(cmdStart, gl2Text, ChrW(labelTerminator))
                    If endPos = 0 Then endPos = textLen
                    cmdList.Add(mnemonic & Mid(gl2Text, cmdStart, endPos - cmdStart + 1))
                    pos = endPos + 1
                    Continue Do
                Case "DT"
                    ' DT; (or DT with nothing) sets the label terminator back to ETX.
                    c = Mid(gl2Text, cmdStart, 1)
                    If c = "" Or c = ";" Then labelTerminator = 3 Else labelTerminator = AscW(c) : cmdStart += 1
                    endPos = PCL_GL2_FindEnd(gl2Text, cmdStart, False)
                    cmdList.Add(mnemonic & Mid(gl2Text, pos + 2, endPos - pos - 2))
                Case "SM"
                    c = Mid(gl2Text, cmdStart, 1)
                    If c <> "" And c <> ";" Then cmdStart += 1
                    endPos = PCL_GL2_FindEnd(gl2Text, cmdStart, False)
                    cmdList.Add(mnemonic & Mid(gl2Text, pos + 2, endPos - pos - 2))
                Case "CO"
                    endPos = InStr(cmdStart, gl2Text, """")
                    If endPos > 0 Then endPos = InStr(endPos + 1, gl2Text, """")
                    If endPos = 0 Then endPos = textLen
                    endPos = PCL_GL2_FindEnd(gl2Text, endPos + 1, False)
                    cmdList.Add(mnemonic & Mid(gl2Text, cmdStart, endPos - cmdStart))
                Case "PE"
                    endPos = PCL_GL2_FindEnd(gl2Text, cmdStart, True)
                    cmdList.Add(mnemonic & Mid(gl2Text, cmdStart, endPos - cmdStart))
                Case Else
                    endPos = PCL_GL2_FindEnd(gl2Text, cmdStart, False)
                    cmdList.Add(mnemonic & Trim(Mid(gl2Text, cmdStart, endPos - cmdStart)))
            End Select
            pos = endPos
        Loop
        retCommands = cmdList.ToArray()
    End Sub

    ' Where the parameters starting at startPos end: at a semicolon or, unless onlySemicolon, at
    ' the next letter.
    Private Function PCL_GL2_FindEnd(ByVal gl2Text As String, ByVal startPos As Integer, ByVal onlySemicolon As Boolean) As Integer
        Dim pos As Integer = startPos
        Dim c As String
        Do While pos <= Len(gl2Text)
            c = Mid(gl2Text, pos, 1)
            If c = ";" Then Return pos
            If Not onlySemicolon And c Like "[A-Za-z]" Then Return pos
            pos += 1
        Loop
        Return pos
    End Function

#End Region

    ' The whole number of a value as written: Val reads "+2", "-1", "1.5" alike.
    Private Function PCL_ParamToInt(ByVal theFieldParam As String) As Integer
        Dim paramValue As Double = Val(theFieldParam)
        If paramValue > Integer.MaxValue Or paramValue < Integer.MinValue Then Return 0
        Return CInt(Fix(paramValue))
    End Function

    ' The name of codeValue in a list "code=name|code=name|..."; "Unknown (n)" when not listed.
    Private Function PCL_CodeName(ByVal codeValue As Integer, ByVal codeList As String) As String
        Dim eqPos As Integer
        For Each codeEntry As String In Split(codeList, "|")
            eqPos = InStr(codeEntry, "=")
            If Left(codeEntry, eqPos - 1) = CStr(codeValue) Then Return Mid(codeEntry, eqPos + 1)
        Next
        Return "Unknown (" & codeValue & ")"
    End Function

End Module
