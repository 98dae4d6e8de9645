''' <summary>
''' Reads DMF files for the explorer: the file header, then one command at a time, and decodes each
''' command's values.
'''
''' Layout read here (all numbers little-endian):
''' - Every record, the header included, starts with a 6-byte prefix: bytes 0-3 the record length
'''   (Int32, the prefix counted), bytes 4-5 the record type (Int16). The record's data follows.
''' - The header is the record at the file's first byte (explorer offset 1) with type -1 (FF FF).
'''   Its data: Int32 page count, then per page an Int32 offset of the page's first command (counted
'''   from 1 at the file's first byte, as the explorer counts offsets) and an Int32 page length in
'''   bytes. The commands follow the header; the pages are only known from these entries.
''' - Command data by type (D = 8-byte IEEE double, in the unit the writing program used; I = Int32;
'''   B = one byte, 0 = off; Text = the bytes up to the end of the record, one character a byte):
'''   0 Page margins: D top, D left, D right, D bottom
'''   1 Set X and Y: D x, D y, B object lock
'''   2 Set text, 5 Set repeat text: Text
'''   3 Set justification, 4 Set repeat justification: B code (0 left, 1 right, 2 center, 3 full)
'''   6 Word wrap text: I height in lines, D height, Text
'''   7 Image (name), 8 Dynamic page segment (name), 12 Set font (name): Text
'''   9 Repeat horizontal line, 10 Repeat vertical line: D length, D width, I repeat count,
'''     D repeat increment
'''   11 Repeat box table, 13 Box: D height, D length, D line width, I fill pattern; any table
'''     information after these is not read
'''   14 Vertical line: D length, D width
'''   15 Set colour: B colour on, B red, B green, B blue
'''   16 Set rotation: I x rotation, I y rotation
'''   17 No operation: no data
'''   18 Close down or up: B close down, B plain text, Text
'''   19 Miscellaneous: I misc type, then for type 1 (height for the next graphic) D height, for
'''     type 2 (table start) D starting y, for type 4 (table cell start) D cell x; the other types
'''     (3 table line start, 5 table line end, 6 table vertical lines, 7 table reset, 8 table end,
'''     9 frame start, 10 frame end) have no more data
'''   20 Paragraph information: I flag vars, I flag keep paragraphs, I flag border shading,
'''     D estimated height
''' The DMF_ReadCmd_* readers take a command's data (the bytes after the prefix) and its length;
''' DMF_ReadCmd_HEADER takes the whole header record with the length of its data. A value whose
''' bytes lie past the given length reads as 0, text as far as the length goes.
''' </summary>
Module modDMF

    Private Const DMF_PREFIXLEN As Integer = 6
    Private Const DMF_HEADER As Integer = -1
    Private Const DMF_MISC As Integer = 19

    ''' <summary>
    ''' The header at explorer offset 1. retHeaderLength is the header record's length, so the first
    ''' command starts at 1 + retHeaderLength. False when the first record is not a type -1 header,
    ''' or is cut off, or holds fewer page entries than its page count; the arrays then hold the
    ''' entries that are there.
    ''' </summary>
    Public Function DMFfile_ReadHeaderInfo(ByVal dmfFileName As String,
                                           ByRef retHeaderLength As Integer,
                                           ByRef retPageOffsets() As Long,
                                           ByRef retPageLengths() As Integer,
                                           ByRef retTotalPages As Integer,
                                           Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim dmfFileNumber As Long
        Dim hdrType As Integer
        Dim hdrRecord() As Byte = Nothing
        Dim isComplete As Boolean
        retTotalPages = 0
        ReDim retPageOffsets(-1)
        ReDim retPageLengths(-1)
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(dmfFileName, openFileNumber, dmfFileNumber) Then
            retHeaderLength = 0
            Return False
        End If
        isComplete = DMFfile_ReadRecord(dmfFileNumber, 1, retHeaderLength, hdrType, hdrRecord)
        If openFileNumber < 1 Then FileNum_Close(dmfFileNumber)
        If hdrType <> DMF_HEADER Or hdrRecord.Length < DMF_PREFIXLEN Then Return False
        If Not DMF_ReadCmd_HEADER(hdrRecord, hdrRecord.Length - DMF_PREFIXLEN, retTotalPages, retPageOffsets, retPageLengths) Then isComplete = False
        Return isComplete
    End Function

    ''' <summary>
    ''' One record at dmfFileOffset (1-based): its length (prefix counted), its type, and in
    ''' retCommand its data after the prefix, retCommandLen bytes. A record cut off by the end of the
    ''' file, or whose length is below 6, returns False with the bytes left in the file as its length
    ''' (so that a walk by length ends at the end of the file) and the data that is there.
    ''' </summary>
    Public Function DMFfile_ReadCommand(ByVal dmfFileName As String,
                                        ByVal dmfFileOffset As Long,
                                        ByRef retCommandLength As Integer,
                                        ByRef retCommandType As Integer,
                                        ByRef retCommand() As Byte,
                                        ByRef retCommandLen As Integer,
                                        Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim dmfFileNumber As Long
        Dim dmfRecord() As Byte = Nothing
        Dim isComplete As Boolean
        retCommandType = 0
        retCommandLen = 0
        ReDim retCommand(-1)
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(dmfFileName, openFileNumber, dmfFileNumber) Then
            retCommandLength = 0
            Return False
        End If
        isComplete = DMFfile_ReadRecord(dmfFileNumber, dmfFileOffset, retCommandLength, retCommandType, dmfRecord)
        If openFileNumber < 1 Then FileNum_Close(dmfFileNumber)
        If dmfRecord.Length > DMF_PREFIXLEN Then
            retCommandLen = dmfRecord.Length - DMF_PREFIXLEN
            ReDim retCommand(retCommandLen - 1)
            Array.Copy(dmfRecord, DMF_PREFIXLEN, retCommand, 0, retCommandLen)
        End If
        Return isComplete
    End Function

    ''' <summary>
    ''' Name and explanation of a DMF record type; -1 is the file header. Indent change is 0 for
    ''' every type: the explorer sets it for type 19 from the misc type.
    ''' </summary>
    Public Sub DMF_GetFieldExplanation(ByVal dmfFieldType As Integer,
                                       Optional ByRef dmf_MachineCode As String = "",
                                       Optional ByRef dmf_Explanation As String = "",
                                       Optional ByRef dmf_cLevelChange As Integer = 0)
        dmf_cLevelChange = 0
        Select Case dmfFieldType
            Case DMF_HEADER : dmf_MachineCode = "HEADER" : dmf_Explanation = "DMF File Header"
            Case 0 : dmf_MachineCode = "MARGINS" : dmf_Explanation = "Set Page Margins"
            Case 1 : dmf_MachineCode = "SETXY" : dmf_Explanation = "Set X and Y Position"
            Case 2 : dmf_MachineCode = "TEXT" : dmf_Explanation = "Set Text Data"
            Case 3 : dmf_MachineCode = "JUST" : dmf_Explanation = "Set Justification"
            Case 4 : dmf_MachineCode = "JUSTREP" : dmf_Explanation = "Set Repeat Justification"
            Case 5 : dmf_MachineCode = "TEXTREP" : dmf_Explanation = "Set Repeat Text"
            Case 6 : dmf_MachineCode = "WRAP" : dmf_Explanation = "Set Repeat Wordwrap Text"
            Case 7 : dmf_MachineCode = "IMAGE" : dmf_Explanation = "Position and Place Image"
            Case 8 : dmf_MachineCode = "IMAGEDYN" : dmf_Explanation = "Display Dynamic Page Segment"
            Case 9 : dmf_MachineCode = "LINEHREP" : dmf_Explanation = "Repeat Horizontal Line"
            Case 10 : dmf_MachineCode = "LINEVREP" : dmf_Explanation = "Repeat Vertical Line"
            Case 11 : dmf_MachineCode = "BOXTBL" : dmf_Explanation = "Repeat Draw Box Table"
            Case 12 : dmf_MachineCode = "FONT" : dmf_Explanation = "Set and Keep a Font"
            Case 13 : dmf_MachineCode = "BOX" : dmf_Explanation = "Draw Box"
            Case 14 : dmf_MachineCode = "LINEV" : dmf_Explanation = "Draw a Single Vertical Line"
            Case 15 : dmf_MachineCode = "COLOR" : dmf_Explanation = "Set Colour"
            Case 16 : dmf_MachineCode = "ROTATE" : dmf_Explanation = "Set Rotation"
            Case 17 : dmf_MachineCode = "NOP" : dmf_Explanation = "No Operation"
            Case 18 : dmf_MachineCode = "CLOSE" : dmf_Explanation = "Close Down or Up"
            Case DMF_MISC : dmf_MachineCode = "MISC" : dmf_Explanation = "Miscellaneous"
            Case 20 : dmf_MachineCode = "PARAINFO" : dmf_Explanation = "Paragraph Information"
            Case Else : dmf_MachineCode = "???" : dmf_Explanation = "Unknown Command"
        End Select
    End Sub

    ''' <summary>
    ''' The whole header record (prefix included); fieldDataLen is the length of its data after the
    ''' prefix. retNumPages is the number of page entries given back; False when fewer entries are
    ''' there than the page count says.
    ''' </summary>
    Public Function DMF_ReadCmd_HEADER(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retNumPages As Integer,
                                       ByRef retPageOffsets() As Long, ByRef retPageLengths() As Integer) As Boolean
        Dim dataEnd As Integer = DMF_DataEnd(fieldData, DMF_PREFIXLEN + fieldDataLen)
        Dim pageCount As Integer = DMF_GetINT32(fieldData, dataEnd, DMF_PREFIXLEN)
        Dim entriesThere As Integer = Math.Max(0, (dataEnd - DMF_PREFIXLEN - 4) \ 8)
        Dim I As Integer
        If pageCount < 0 Then pageCount = 0
        retNumPages = Math.Min(pageCount, entriesThere)
        ReDim retPageOffsets(retNumPages - 1)
        ReDim retPageLengths(retNumPages - 1)
        For I = 0 To retNumPages - 1
            retPageOffsets(I) = DMF_GetINT32(fieldData, dataEnd, DMF_PREFIXLEN + 4 + I * 8)
            retPageLengths(I) = DMF_GetINT32(fieldData, dataEnd, DMF_PREFIXLEN + 8 + I * 8)
        Next I
        Return (retNumPages = pageCount)
    End Function

    Public Sub DMF_ReadCmd_PageMargins(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retTop As Double,
                                       ByRef retLeft As Double, ByRef retRight As Double, ByRef retBottom As Double)
        retTop = DMF_GetDouble(fieldData, fieldDataLen, 0)
        retLeft = DMF_GetDouble(fieldData, fieldDataLen, 8)
        retRight = DMF_GetDouble(fieldData, fieldDataLen, 16)
        retBottom = DMF_GetDouble(fieldData, fieldDataLen, 24)
    End Sub

    Public Sub DMF_ReadCmd_SetXY(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retX As Double, ByRef retY As Double,
                                 ByRef retObjLock As Boolean)
        retX = DMF_GetDouble(fieldData, fieldDataLen, 0)
        retY = DMF_GetDouble(fieldData, fieldDataLen, 8)
        retObjLock = (DMF_GetByte(fieldData, fieldDataLen, 16) <> 0)
    End Sub

    Public Sub DMF_ReadCmd_SetText(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retText As String)
        retText = DMF_GetText(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_RepSetText(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retText As String)
        retText = DMF_GetText(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_Justify(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retJustify As String)
        retJustify = DMF_GetJustifyName(fieldData, fieldDataLen)
    End Sub

    Public Sub DMF_ReadCmd_RepJustify(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retJustify As String)
        retJustify = DMF_GetJustifyName(fieldData, fieldDataLen)
    End Sub

    Public Sub DMF_ReadCmd_WordWrap(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retHeightLines As Integer,
                                    ByRef retHeight As Double, ByRef retText As String)
        retHeightLines = DMF_GetINT32(fieldData, fieldDataLen, 0)
        retHeight = DMF_GetDouble(fieldData, fieldDataLen, 4)
        retText = DMF_GetText(fieldData, fieldDataLen, 12)
    End Sub

    Public Sub DMF_ReadCmd_ImageStatic(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retImageName As String)
        retImageName = DMF_GetText(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_ImageDynamic(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retSegmentName As String)
        retSegmentName = DMF_GetText(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_SetFont(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retFontName As String)
        retFontName = DMF_GetText(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_LineHRep(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retLength As Double, ByRef retWidth As Double,
                                    ByRef retRepeatCount As Integer, ByRef retRepeatInc As Double)
        DMF_ReadLineRep(fieldData, fieldDataLen, retLength, retWidth, retRepeatCount, retRepeatInc)
    End Sub

    Public Sub DMF_ReadCmd_LineVRep(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retLength As Double, ByRef retWidth As Double,
                                    ByRef retRepeatCount As Integer, ByRef retRepeatInc As Double)
        DMF_ReadLineRep(fieldData, fieldDataLen, retLength, retWidth, retRepeatCount, retRepeatInc)
    End Sub

    Public Sub DMF_ReadCmd_LineV(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retLength As Double, ByRef retWidth As Double)
        retLength = DMF_GetDouble(fieldData, fieldDataLen, 0)
        retWidth = DMF_GetDouble(fieldData, fieldDataLen, 8)
    End Sub

    Public Sub DMF_ReadCmd_DrawBoxTbl(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retHeight As Double, ByRef retLength As Double,
                                      ByRef retLineWidth As Double, ByRef retFillPattern As Integer)
        retHeight = DMF_GetDouble(fieldData, fieldDataLen, 0)
        retLength = DMF_GetDouble(fieldData, fieldDataLen, 8)
        retLineWidth = DMF_GetDouble(fieldData, fieldDataLen, 16)
        retFillPattern = DMF_GetINT32(fieldData, fieldDataLen, 24)
    End Sub

    ''' <summary>
    ''' retInfo gives the colour as "R=r G=g B=b".
    ''' </summary>
    Public Sub DMF_ReadCmd_SetColor(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retColorOn As Boolean, ByRef retInfo As String)
        retColorOn = (DMF_GetByte(fieldData, fieldDataLen, 0) <> 0)
        retInfo = "R=" & DMF_GetByte(fieldData, fieldDataLen, 1) & " G=" & DMF_GetByte(fieldData, fieldDataLen, 2) &
                  " B=" & DMF_GetByte(fieldData, fieldDataLen, 3)
    End Sub

    Public Sub DMF_ReadCmd_SetRotation(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retXrot As Integer, ByRef retYrot As Integer)
        retXrot = DMF_GetINT32(fieldData, fieldDataLen, 0)
        retYrot = DMF_GetINT32(fieldData, fieldDataLen, 4)
    End Sub

    Public Sub DMF_ReadCmd_CloseUpDown(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retCloseDown As Boolean,
                                       ByRef retPlainText As Boolean, ByRef retText As String)
        retCloseDown = (DMF_GetByte(fieldData, fieldDataLen, 0) <> 0)
        retPlainText = (DMF_GetByte(fieldData, fieldDataLen, 1) <> 0)
        retText = DMF_GetText(fieldData, fieldDataLen, 2)
    End Sub

    Public Sub DMF_ReadCmd_ParagraphInfo(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retFlagVars As Integer,
                                         ByRef retFlagKeepPars As Integer, ByRef retFlagBorderShading As Integer, ByRef retEstHeight As Double)
        retFlagVars = DMF_GetINT32(fieldData, fieldDataLen, 0)
        retFlagKeepPars = DMF_GetINT32(fieldData, fieldDataLen, 4)
        retFlagBorderShading = DMF_GetINT32(fieldData, fieldDataLen, 8)
        retEstHeight = DMF_GetDouble(fieldData, fieldDataLen, 12)
    End Sub

    Public Sub DMF_ReadCmd_Misc_GetMiscType(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retMiscType As Integer)
        retMiscType = DMF_GetINT32(fieldData, fieldDataLen, 0)
    End Sub

    Public Sub DMF_ReadCmd_Misc_HeightForLoadGraphic(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retHeight As Double)
        retHeight = DMF_GetDouble(fieldData, fieldDataLen, 4)
    End Sub

    Public Sub DMF_ReadCmd_Misc_TableStartY(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retStartY As Double)
        retStartY = DMF_GetDouble(fieldData, fieldDataLen, 4)
    End Sub

    Public Sub DMF_ReadCmd_Misc_TableStartCell(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retCellX As Double)
        retCellX = DMF_GetDouble(fieldData, fieldDataLen, 4)
    End Sub

    '--------------------------------------------------------------------------------------------------------------------
    ' Private helpers.

    ' Reads the record at dmfFileOffset, prefix included, as far as the file holds it. True when the
    ' record is whole; see DMFfile_ReadCommand for the length given back otherwise.
    Private Function DMFfile_ReadRecord(ByVal dmfFileNumber As Long, ByVal dmfFileOffset As Long, ByRef retLength As Integer,
                                        ByRef retType As Integer, ByRef retRecord() As Byte) As Boolean
        Dim bytesLeft As Long = FileNum_GetFileSize(dmfFileNumber) - dmfFileOffset + 1
        Dim recPrefix(DMF_PREFIXLEN - 1) As Byte
        Dim recLength As Integer
        Dim isComplete As Boolean = True
        retType = 0
        ReDim retRecord(-1)
        If bytesLeft > Integer.MaxValue Then bytesLeft = Integer.MaxValue
        If bytesLeft < DMF_PREFIXLEN Then
            retLength = Math.Max(0, bytesLeft)
            Return False
        End If
        FileNum_Binary_GetBytes(dmfFileNumber, dmfFileOffset, DMF_PREFIXLEN, recPrefix)
        recLength = DMF_GetINT32(recPrefix, DMF_PREFIXLEN, 0)
        retType = BitConverter.ToInt16(recPrefix, 4)
        If recLength < DMF_PREFIXLEN Then
            ' A length that cannot be: the rest of the file is given back as this record's length.
            retLength = bytesLeft
            retRecord = recPrefix
            Return False
        End If
        If recLength > bytesLeft Then
            recLength = bytesLeft
            isComplete = False
        End If
        retLength = recLength
        ReDim retRecord(recLength - 1)
        FileNum_Binary_GetBytes(dmfFileNumber, dmfFileOffset, recLength, retRecord)
        Return isComplete
    End Function

    ' The end (exclusive) of the bytes a reader may use: the given length, within the array.
    Private Function DMF_DataEnd(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer) As Integer
        If fieldData Is Nothing Then Return 0
        Return Math.Min(fieldDataLen, fieldData.Length)
    End Function

    Private Function DMF_GetByte(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByVal bytePos As Integer) As Byte
        If bytePos + 1 > DMF_DataEnd(fieldData, fieldDataLen) Then Return 0
        Return fieldData(bytePos)
    End Function

    Private Function DMF_GetINT32(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByVal bytePos As Integer) As Integer
        If bytePos + 4 > DMF_DataEnd(fieldData, fieldDataLen) Then Return 0
        Return BitConverter.ToInt32(fieldData, bytePos)
    End Function

    Private Function DMF_GetDouble(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByVal bytePos As Integer) As Double
        If bytePos + 8 > DMF_DataEnd(fieldData, fieldDataLen) Then Return 0
        Return BitConverter.ToDouble(fieldData, bytePos)
    End Function

    ' The bytes from bytePos to the end of the data, one character a byte.
    Private Function DMF_GetText(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByVal bytePos As Integer) As String
        Dim dataEnd As Integer = DMF_DataEnd(fieldData, fieldDataLen)
        Dim I As Integer
        Dim sb As New System.Text.StringBuilder()
        For I = bytePos To dataEnd - 1
            sb.Append(ChrW(fieldData(I)))
        Next I
        Return sb.ToString()
    End Function

    Private Sub DMF_ReadLineRep(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByRef retLength As Double, ByRef retWidth As Double,
                                ByRef retRepeatCount As Integer, ByRef retRepeatInc As Double)
        retLength = DMF_GetDouble(fieldData, fieldDataLen, 0)
        retWidth = DMF_GetDouble(fieldData, fieldDataLen, 8)
        retRepeatCount = DMF_GetINT32(fieldData, fieldDataLen, 16)
        retRepeatInc = DMF_GetDouble(fieldData, fieldDataLen, 20)
    End Sub

    Private Function DMF_GetJustifyName(ByRef fieldData() As Byte, ByVal fieldDataLen As Integer) As String
        If DMF_DataEnd(fieldData, fieldDataLen) < 1 Then Return ""
        Select Case fieldData(0)
            Case 0 : Return "Left"
            Case 1 : Return "Right"
            Case 2 : Return "Center"
            Case 3 : Return "Full"
            Case Else : Return "Unknown (" & fieldData(0) & ")"
        End Select
    End Function

End Module
