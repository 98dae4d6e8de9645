Option Strict Off
Option Explicit On

''' <summary>
''' The AFP reader. It reads an AFP (MO:DCA) file structured field by structured field through
''' modFileAPI (file offsets are 1-based, as everywhere in modFileAPI), converts EBCDIC text and
''' explains and decodes the fields and their object content (PTOCA, GOCA, IOCA, BCOCA, FOCA).
''' A structured field is 0x5A (the carriage control), a 2-byte length that counts itself and the
''' rest of the field but not the 0x5A, a 3-byte identifier (D3 class, type, category), a flag
''' byte, 2 reserved bytes, then the data. A file may also hold its fields without the 0x5A.
''' A String that holds raw bytes keeps one byte per character, as Chr and Asc give them, which is
''' how modFileAPI writes strings (code page 1252).
''' </summary>
Partial Friend Class clsAFP

    'structured field introducer
    Private Const AFPcore_CarriageControl As Byte = &H5A
    Private Const AFPcore_ClassCode As Byte = &HD3
    Private Const AFPcore_IntroducerLength As Integer = 8   '2 length + 3 identifier + flags + 2 reserved
    Private Const AFPcore_FlagExtension As Byte = &H80      'an extension follows the introducer
    Private Const AFPcore_FlagSegmented As Byte = &H20      'the data goes on in the next field(s)
    Private Const AFPcore_FlagPadding As Byte = &H8         'the data ends with padding
    Private Const AFPcore_NOP As Integer = &HD3EEEE

    '===========================================================================================
    '   READING FIELDS
    '===========================================================================================

    ''' <summary>
    ''' Reads the introducer of the structured field at afpFileOffset. afpFieldType is the 3-byte
    ''' identifier (&amp;HD3A8A8 for BDT), afpFieldLength the bytes of the whole field in the file,
    ''' the 0x5A included, so that the next field starts at afpFileOffset + afpFieldLength, and
    ''' afpFieldChained tells that the field's data goes on in the next field (segmented data).
    ''' Returns False when no field starts there: type 0 and length 1, so that a walk moves on by one
    ''' byte (length 0 past the end of the file); and for a field cut short by the end of the file:
    ''' its type, and the length of what is left of it. With openFileNumber -1 the file is opened by
    ''' name and closed again.
    ''' </summary>
    Public Function AFPfile_ReadField(ByVal afpFileName As String, ByVal afpFileOffset As Long,
                                      ByRef afpFieldType As Integer, ByRef afpFieldLength As Integer,
                                      Optional ByVal openFileNumber As Long = -1,
                                      Optional ByRef afpFieldChained As Boolean = False) As Boolean
        Dim afpFileNumber As Long
        Dim fieldFlags As Byte
        Dim introducerSize As Integer
        Dim isField As Boolean

        afpFieldType = 0
        afpFieldLength = 0
        afpFieldChained = False
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, afpFileNumber) Then Return False

        isField = AFPcore_ReadIntroducer(afpFileNumber, FileNum_GetFileSize(afpFileNumber), afpFileOffset,
                                         afpFieldType, afpFieldLength, fieldFlags, introducerSize)
        afpFieldChained = ((fieldFlags And AFPcore_FlagSegmented) <> 0)

        If openFileNumber < 1 Then FileNum_Close(afpFileNumber)
        Return isField
    End Function

    ''' <summary>
    ''' Reads the data of the field at afpFileOffset, without its introducer, extension and padding,
    ''' and, while a field is flagged as segmented, the data of the fields of the same type that
    ''' follow it, all in one array: afpFieldData(0 To afpDataLength - 1). afpSegmentCount is the
    ''' number of fields read and afpBytesRead the bytes they take in the file (with any CR LF
    ''' between them), so that the next field starts at afpFileOffset + afpBytesRead. Returns False
    ''' when no field starts at afpFileOffset; afpFieldData is then one zero byte and afpDataLength 0.
    ''' </summary>
    Public Function AFPfile_ReadFieldData_Segmented(ByVal afpFileName As String, ByVal afpFileOffset As Long,
                                                    ByRef afpFieldData() As Byte, ByRef afpDataLength As Integer,
                                                    ByRef afpSegmentCount As Integer, ByRef afpBytesRead As Integer,
                                                    Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim afpFileNumber As Long

        ReDim afpFieldData(0)
        afpDataLength = 0
        afpSegmentCount = 0
        afpBytesRead = 0
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, afpFileNumber) Then Return False

        AFPcore_ReadFieldsData(afpFileNumber, afpFileOffset, True, 0, afpFieldData, afpDataLength, afpSegmentCount, afpBytesRead)

        If openFileNumber < 1 Then FileNum_Close(afpFileNumber)
        Return (afpSegmentCount > 0)
    End Function

    ''' <summary>
    ''' Reads the data of the run of fields of one type that starts at afpFileOffset (the Graphics
    ''' Data fields of a graphics object, the IM Image Raster Data fields of an IM image...) into one
    ''' array, without their introducers: afpBlockData(0 To afpDataLength - 1), so that orders or
    ''' image data split over several fields can be read in one go. maxFields limits the number of
    ''' fields read (0: no limit). afpBytesRead is the bytes the run takes in the file.
    ''' </summary>
    Public Function AFP_GetBlockOfFields_Bytes(ByVal afpFileName As String, ByVal afpFileOffset As Long,
                                               ByRef afpBlockData() As Byte, ByRef afpDataLength As Integer,
                                               ByVal maxFields As Integer, ByRef afpBytesRead As Integer,
                                               Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim afpFileNumber As Long
        Dim fieldCount As Integer

        ReDim afpBlockData(0)
        afpDataLength = 0
        afpBytesRead = 0
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, afpFileNumber) Then Return False

        AFPcore_ReadFieldsData(afpFileNumber, afpFileOffset, False, maxFields, afpBlockData, afpDataLength, fieldCount, afpBytesRead)

        If openFileNumber < 1 Then FileNum_Close(afpFileNumber)
        Return (fieldCount > 0)
    End Function

    ''' <summary>
    ''' Walks the fields from afpFileOffset (which must be the start of a field) to the first field of
    ''' type afpFieldType and returns its offset, which is also left in afpFileOffset; -1 when there is
    ''' none before afpEndOffset (0: the end of the file). Bytes that are no field (a CR LF after a
    ''' record) are stepped over, unless stopAtNonField is set: the search then ends there with -1.
    ''' </summary>
    Public Function AFPfile_FindFieldByType(ByVal afpFileName As String, ByVal afpFieldType As Integer,
                                            ByRef afpFileOffset As Long, Optional ByVal openFileNumber As Long = -1,
                                            Optional ByVal afpEndOffset As Long = 0,
                                            Optional ByVal stopAtNonField As Boolean = False) As Long
        Dim afpFileNumber As Long
        Dim fileSize As Long
        Dim currOffset As Long
        Dim fieldType As Integer, fieldLength As Integer, fieldFlags As Byte, introducerSize As Integer
        Dim isField As Boolean
        Dim foundOffset As Long = -1

        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, afpFileNumber) Then Return -1
        fileSize = FileNum_GetFileSize(afpFileNumber)
        If afpEndOffset < 1 Or afpEndOffset > fileSize + 1 Then afpEndOffset = fileSize + 1

        currOffset = afpFileOffset
        If currOffset < 1 Then currOffset = 1
        Do While currOffset < afpEndOffset
            isField = AFPcore_ReadIntroducer(afpFileNumber, fileSize, currOffset, fieldType, fieldLength, fieldFlags, introducerSize)
            If fieldType = 0 And stopAtNonField Then Exit Do
            ' a field cut short by the end of the file still has its type
            If fieldType = afpFieldType And fieldType <> 0 Then
                foundOffset = currOffset
                Exit Do
            End If
            If fieldLength < 1 Then Exit Do
            currOffset = currOffset + fieldLength
        Loop

        If openFileNumber < 1 Then FileNum_Close(afpFileNumber)
        If foundOffset <> -1 Then afpFileOffset = foundOffset
        Return foundOffset
    End Function

    ''' <summary>
    ''' Returns in afpComments the text of the No Operation fields at the start of the file, before
    ''' its first other field, as the raw bytes (the caller tells EBCDIC from ASCII), one after the
    ''' other with a NUL, the same in both, between them. False when the file starts with none.
    ''' </summary>
    Public Function AFPfile_GetInitialComments(ByVal afpFileName As String, ByRef afpComments As String) As Boolean
        Dim afpFileNumber As Long
        Dim currOffset As Long = 1
        Dim fieldType As Integer
        Dim fieldData() As Byte = Nothing
        Dim dataLength As Integer, segmentCount As Integer, bytesRead As Integer
        Dim sb As New System.Text.StringBuilder

        afpComments = ""
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, -1, afpFileNumber) Then Return False

        Do
            AFPfile_ReadField("", currOffset, fieldType, 0, afpFileNumber)
            If fieldType <> AFPcore_NOP Then Exit Do
            AFPfile_ReadFieldData_Segmented("", currOffset, fieldData, dataLength, segmentCount, bytesRead, afpFileNumber)
            If sb.Length > 0 Then sb.Append(vbNullChar)
            sb.Append(modDC.ArrayB_GetString(fieldData, 0, dataLength))
            currOffset = AFPcore_SkipLineEnd(afpFileNumber, FileNum_GetFileSize(afpFileNumber), currOffset + bytesRead)
        Loop

        FileNum_Close(afpFileNumber)
        afpComments = sb.ToString
        Return (afpComments <> "")
    End Function

    ''' <summary>
    ''' Reads up to numBytes from the 1-based afpFileOffset, never past the end of the file, into
    ''' retBytes(0 To count - 1) and returns the count (0, with retBytes one zero byte, when nothing
    ''' is left).
    ''' </summary>
    Private Function AFPcore_ReadBytes(ByVal afpFileNumber As Long, ByVal fileSize As Long, ByVal afpFileOffset As Long,
                                       ByVal numBytes As Integer, ByRef retBytes() As Byte) As Integer
        Dim bytesLeft As Long = fileSize - afpFileOffset + 1
        If afpFileOffset < 1 Or bytesLeft < 1 Or numBytes < 1 Then
            ReDim retBytes(0)
            Return 0
        End If
        If numBytes > bytesLeft Then numBytes = CInt(bytesLeft)
        ReDim retBytes(numBytes - 1)
        FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, numBytes, retBytes)
        Return numBytes
    End Function

    ''' <summary>
    ''' Reads and checks the introducer at afpFileOffset (see AFPfile_ReadField for the outputs).
    ''' introducerSize is the bytes before the data: 9 with the 0x5A, 8 without it.
    ''' </summary>
    Private Function AFPcore_ReadIntroducer(ByVal afpFileNumber As Long, ByVal fileSize As Long, ByVal afpFileOffset As Long,
                                            ByRef fieldType As Integer, ByRef fieldLength As Integer,
                                            ByRef fieldFlags As Byte, ByRef introducerSize As Integer) As Boolean
        Dim hdr() As Byte = Nothing
        Dim hdrCount As Integer
        Dim cc As Integer          '1 when the field starts with the carriage control
        Dim declaredLength As Integer
        Dim bytesLeft As Long

        fieldType = 0
        fieldLength = 0
        fieldFlags = 0
        introducerSize = 0
        hdrCount = AFPcore_ReadBytes(afpFileNumber, fileSize, afpFileOffset, AFPcore_IntroducerLength + 1, hdr)
        If hdrCount = 0 Then Return False

        If hdrCount >= 6 AndAlso hdr(0) = AFPcore_CarriageControl AndAlso hdr(3) = AFPcore_ClassCode Then
            cc = 1
        ElseIf hdrCount >= 5 AndAlso hdr(2) = AFPcore_ClassCode Then
            cc = 0
        Else
            fieldLength = 1
            Return False
        End If

        declaredLength = CInt(hdr(cc)) * 256 + hdr(cc + 1)
        If declaredLength < AFPcore_IntroducerLength Then
            fieldLength = 1
            Return False
        End If

        fieldType = (CInt(hdr(cc + 2)) << 16) Or (CInt(hdr(cc + 3)) << 8) Or hdr(cc + 4)
        If hdrCount > cc + 5 Then fieldFlags = hdr(cc + 5)
        introducerSize = cc + AFPcore_IntroducerLength
        fieldLength = declaredLength + cc

        ' a field longer than the rest of the file: only what is there can be read
        bytesLeft = fileSize - afpFileOffset + 1
        If fieldLength > bytesLeft Then
            fieldLength = CInt(bytesLeft)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The offset of the next record: nextOffset, or past the CR LF that some files put after each
    ''' record when one stands there instead of a field.
    ''' </summary>
    Private Function AFPcore_SkipLineEnd(ByVal afpFileNumber As Long, ByVal fileSize As Long, ByVal nextOffset As Long) As Long
        Dim twoBytes() As Byte = Nothing
        Dim fieldType As Integer, fieldLength As Integer, fieldFlags As Byte, introducerSize As Integer

        If AFPcore_ReadIntroducer(afpFileNumber, fileSize, nextOffset, fieldType, fieldLength, fieldFlags, introducerSize) Then Return nextOffset
        If AFPcore_ReadBytes(afpFileNumber, fileSize, nextOffset, 2, twoBytes) = 2 Then
            If twoBytes(0) = 13 And twoBytes(1) = 10 Then Return nextOffset + 2
        End If
        Return nextOffset
    End Function

    ''' <summary>
    ''' Reads the data of the fields from afpFileOffset on: while each is flagged segmented
    ''' (followSegments), or else while each has the type of the first (at most maxFields of them,
    ''' 0: no limit). Appends their data to retData(0 To retDataLength - 1); retFieldCount is the
    ''' fields read and retBytesRead the bytes they take in the file.
    ''' </summary>
    Private Sub AFPcore_ReadFieldsData(ByVal afpFileNumber As Long, ByVal afpFileOffset As Long,
                                       ByVal followSegments As Boolean, ByVal maxFields As Integer,
                                       ByRef retData() As Byte, ByRef retDataLength As Integer,
                                       ByRef retFieldCount As Integer, ByRef retBytesRead As Integer)
        Dim fileSize As Long = FileNum_GetFileSize(afpFileNumber)
        Dim currOffset As Long = afpFileOffset
        Dim firstType As Integer
        Dim fieldType As Integer, fieldLength As Integer, fieldFlags As Byte, introducerSize As Integer
        Dim isComplete As Boolean
        Dim fieldBytes() As Byte = Nothing
        Dim dataStart As Integer, dataLength As Integer
        Dim dataBuffer As New System.IO.MemoryStream

        retDataLength = 0
        retFieldCount = 0
        retBytesRead = 0
        Do
            isComplete = AFPcore_ReadIntroducer(afpFileNumber, fileSize, currOffset, fieldType, fieldLength, fieldFlags, introducerSize)
            If fieldType = 0 Then Exit Do
            If retFieldCount = 0 Then firstType = fieldType
            If fieldType <> firstType Then Exit Do

            AFPcore_ReadBytes(afpFileNumber, fileSize, currOffset, fieldLength, fieldBytes)
            dataStart = AFPfield_GetDataStart(fieldBytes)
            dataLength = AFPfield_GetDataEnd(fieldBytes, fieldLength) - dataStart
            If dataLength > 0 Then dataBuffer.Write(fieldBytes, dataStart, dataLength)
            retFieldCount = retFieldCount + 1
            retBytesRead = CInt(currOffset + fieldLength - afpFileOffset)

            If Not isComplete Then Exit Do
            If followSegments And (fieldFlags And AFPcore_FlagSegmented) = 0 Then Exit Do
            If maxFields > 0 And retFieldCount >= maxFields Then Exit Do
            currOffset = AFPcore_SkipLineEnd(afpFileNumber, fileSize, currOffset + fieldLength)
        Loop

        retDataLength = CInt(dataBuffer.Length)
        If retDataLength > 0 Then
            retData = dataBuffer.ToArray()
        Else
            ReDim retData(0)
        End If
    End Sub

    ''' <summary>The bytes before the data of a structured field read whole into fieldBytes, its
    ''' extension left out: 9 when it starts with the X'5A' (followed by the length and the X'D3'
    ''' class, as AFPcore_ReadIntroducer tells it), else 8.</summary>
    Private Function AFPfield_GetIntroducerLength(ByRef fieldBytes() As Byte) As Integer
        If fieldBytes.Length >= 6 AndAlso fieldBytes(0) = AFPcore_CarriageControl AndAlso fieldBytes(3) = AFPcore_ClassCode Then Return AFPcore_IntroducerLength + 1
        Return AFPcore_IntroducerLength
    End Function

    ''' <summary>Index of the first data byte of a structured field read whole into fieldBytes:
    ''' past its introducer and past the extension when the flag byte announces one (X'80').</summary>
    Private Function AFPfield_GetDataStart(ByRef fieldBytes() As Byte) As Integer
        If fieldBytes Is Nothing Then Return 0
        Dim dataStart As Integer = AFPfield_GetIntroducerLength(fieldBytes)
        If fieldBytes.Length > dataStart AndAlso (fieldBytes(dataStart - 3) And AFPcore_FlagExtension) <> 0 Then dataStart = dataStart + fieldBytes(dataStart)
        Return dataStart
    End Function

    ''' <summary>Index after the last data byte of a structured field read whole into fieldBytes:
    ''' the smallest of the buffer size, fieldLength (when above 0) and the length in the
    ''' introducer, less the padding when the flag byte announces it (X'08'; MO:DCA: the last pad
    ''' byte holds the pad length, or, when it is 0, the two bytes before it do).</summary>
    Private Function AFPfield_GetDataEnd(ByRef fieldBytes() As Byte, ByVal fieldLength As Integer) As Integer
        If fieldBytes Is Nothing Then Return 0
        Dim dataStart As Integer = AFPfield_GetDataStart(fieldBytes)
        Dim cc As Integer = AFPfield_GetIntroducerLength(fieldBytes) - AFPcore_IntroducerLength     '1 after the X'5A'
        Dim dataEnd As Integer = fieldBytes.Length
        If fieldLength > 0 AndAlso fieldLength < dataEnd Then dataEnd = fieldLength
        If fieldBytes.Length >= cc + 6 Then
            Dim declaredEnd As Integer = CInt(fieldBytes(cc)) * 256 + fieldBytes(cc + 1) + cc
            If declaredEnd >= AFPcore_IntroducerLength + cc AndAlso declaredEnd < dataEnd Then dataEnd = declaredEnd
            If (fieldBytes(cc + 5) And AFPcore_FlagPadding) <> 0 AndAlso dataEnd > dataStart Then
                Dim padLength As Integer = fieldBytes(dataEnd - 1)
                If padLength = 0 AndAlso dataEnd - 3 >= dataStart Then padLength = CInt(fieldBytes(dataEnd - 3)) * 256 + fieldBytes(dataEnd - 2)
                dataEnd = dataEnd - padLength
            End If
        End If
        Return Math.Max(dataStart, dataEnd)
    End Function

    '===========================================================================================
    '   EBCDIC AND ASCII (code page 500 and ISO 8859-1)
    '===========================================================================================

    ' AFPcore_Ebcdic2Ascii(ebcdicByte) is the ISO 8859-1 byte of the character; the table is a
    ' one-to-one map, so AFPcore_Ascii2Ebcdic is its inverse.
    Private Shared ReadOnly AFPcore_Ebcdic2Ascii() As Byte = {
        &H0, &H1, &H2, &H3, &H9C, &H9, &H86, &H7F, &H97, &H8D, &H8E, &HB, &HC, &HD, &HE, &HF,
        &H10, &H11, &H12, &H13, &H9D, &H85, &H8, &H87, &H18, &H19, &H92, &H8F, &H1C, &H1D, &H1E, &H1F,
        &H80, &H81, &H82, &H83, &H84, &HA, &H17, &H1B, &H88, &H89, &H8A, &H8B, &H8C, &H5, &H6, &H7,
        &H90, &H91, &H16, &H93, &H94, &H95, &H96, &H4, &H98, &H99, &H9A, &H9B, &H14, &H15, &H9E, &H1A,
        &H20, &HA0, &HE2, &HE4, &HE0, &HE1, &HE3, &HE5, &HE7, &HF1, &H5B, &H2E, &H3C, &H28, &H2B, &H21,
        &H26, &HE9, &HEA, &HEB, &HE8, &HED, &HEE, &HEF, &HEC, &HDF, &H5D, &H24, &H2A, &H29, &H3B, &H5E,
        &H2D, &H2F, &HC2, &HC4, &HC0, &HC1, &HC3, &HC5, &HC7, &HD1, &HA6, &H2C, &H25, &H5F, &H3E, &H3F,
        &HF8, &HC9, &HCA, &HCB, &HC8, &HCD, &HCE, &HCF, &HCC, &H60, &H3A, &H23, &H40, &H27, &H3D, &H22,
        &HD8, &H61, &H62, &H63, &H64, &H65, &H66, &H67, &H68, &H69, &HAB, &HBB, &HF0, &HFD, &HFE, &HB1,
        &HB0, &H6A, &H6B, &H6C, &H6D, &H6E, &H6F, &H70, &H71, &H72, &HAA, &HBA, &HE6, &HB8, &HC6, &HA4,
        &HB5, &H7E, &H73, &H74, &H75, &H76, &H77, &H78, &H79, &H7A, &HA1, &HBF, &HD0, &HDD, &HDE, &HAE,
        &HA2, &HA3, &HA5, &HB7, &HA9, &HA7, &HB6, &HBC, &HBD, &HBE, &HAC, &H7C, &HAF, &HA8, &HB4, &HD7,
        &H7B, &H41, &H42, &H43, &H44, &H45, &H46, &H47, &H48, &H49, &HAD, &HF4, &HF6, &HF2, &HF3, &HF5,
        &H7D, &H4A, &H4B, &H4C, &H4D, &H4E, &H4F, &H50, &H51, &H52, &HB9, &HFB, &HFC, &HF9, &HFA, &HFF,
        &H5C, &HF7, &H53, &H54, &H55, &H56, &H57, &H58, &H59, &H5A, &HB2, &HD4, &HD6, &HD2, &HD3, &HD5,
        &H30, &H31, &H32, &H33, &H34, &H35, &H36, &H37, &H38, &H39, &HB3, &HDB, &HDC, &HD9, &HDA, &H9F}

    Private Shared ReadOnly AFPcore_Ascii2Ebcdic() As Byte = AFPcore_InvertTable(AFPcore_Ebcdic2Ascii)

    ' the character that Chr gives for each byte
    Private Shared ReadOnly AFPcore_ByteChars() As Char = AFPcore_BuildByteChars()

    Private Shared Function AFPcore_InvertTable(ByRef byteTable() As Byte) As Byte()
        Dim invTable(255) As Byte
        Dim i As Integer
        For i = 0 To 255
            invTable(byteTable(i)) = CByte(i)
        Next i
        Return invTable
    End Function

    Private Shared Function AFPcore_BuildByteChars() As Char()
        Dim byteChars(255) As Char
        Dim i As Integer
        For i = 0 To 255
            byteChars(i) = Chr(i)
        Next i
        Return byteChars
    End Function

    ''' <summary>The byte a character of a byte string stands for (see the class summary).</summary>
    Private Shared Function AFPcore_CharByte(ByVal c As Char) As Byte
        Dim code As Integer = AscW(c)
        If code < 128 Then Return CByte(code)
        Return CByte(Asc(c) And &HFF)
    End Function

    ''' <summary>EBCDIC text (code page 500), one byte per character, to its ASCII (ISO 8859-1) text.</summary>
    Public Function AFP_ebcdic2ascii_String(ByVal ebcdicString As String) As String
        If String.IsNullOrEmpty(ebcdicString) Then Return ""
        Dim chars(ebcdicString.Length - 1) As Char
        Dim i As Integer
        For i = 0 To ebcdicString.Length - 1
            chars(i) = AFPcore_ByteChars(AFPcore_Ebcdic2Ascii(AFPcore_CharByte(ebcdicString.Chars(i))))
        Next i
        Return New String(chars)
    End Function

    ''' <summary>ASCII text to EBCDIC (code page 500), one byte per character.</summary>
    Public Function AFP_ascii2ebcdic_String(ByVal asciiString As String) As String
        If String.IsNullOrEmpty(asciiString) Then Return ""
        Dim chars(asciiString.Length - 1) As Char
        Dim i As Integer
        For i = 0 To asciiString.Length - 1
            chars(i) = AFPcore_ByteChars(AFPcore_Ascii2Ebcdic(AFPcore_CharByte(asciiString.Chars(i))))
        Next i
        Return New String(chars)
    End Function

    ''' <summary>Converts the first numBytes of ebcdicBytes from EBCDIC to ASCII, in place.</summary>
    Public Sub AFP_ebcdic2ascii_Bytes(ByRef ebcdicBytes() As Byte, ByVal numBytes As Integer)
        Dim i As Integer
        If ebcdicBytes Is Nothing Then Exit Sub
        If numBytes > ebcdicBytes.Length Then numBytes = ebcdicBytes.Length
        For i = 0 To numBytes - 1
            ebcdicBytes(i) = AFPcore_Ebcdic2Ascii(ebcdicBytes(i))
        Next i
    End Sub

    ''' <summary>
    ''' True when the text (one byte per character) reads better as EBCDIC than as ASCII: more of its
    ''' bytes are EBCDIC letters, digits, blanks and punctuation than ASCII ones.
    ''' </summary>
    Public Function AFP_IsTextEbcdic(ByVal theText As String) As Boolean
        If String.IsNullOrEmpty(theText) Then Return False
        Dim textBytes(theText.Length - 1) As Byte
        Dim i As Integer
        For i = 0 To theText.Length - 1
            textBytes(i) = AFPcore_CharByte(theText.Chars(i))
        Next i
        Return AFP_IsTextEbcdic_Bytes(textBytes, textBytes.Length)
    End Function

    ''' <summary>AFP_IsTextEbcdic for the first numBytes of textBytes.</summary>
    Public Function AFP_IsTextEbcdic_Bytes(ByRef textBytes() As Byte, ByVal numBytes As Integer) As Boolean
        Dim ebcdicCount As Integer = 0
        Dim asciiCount As Integer = 0
        Dim i As Integer
        If textBytes Is Nothing Then Return False
        If numBytes > textBytes.Length Then numBytes = textBytes.Length
        For i = 0 To numBytes - 1
            If AFPcore_IsEbcdicTextByte(textBytes(i)) Then ebcdicCount = ebcdicCount + 1
            If textBytes(i) >= &H20 And textBytes(i) <= &H7E Then asciiCount = asciiCount + 1
        Next i
        Return (ebcdicCount > asciiCount)
    End Function

    ' blank, letters, digits and the common punctuation of EBCDIC
    Private Shared Function AFPcore_IsEbcdicTextByte(ByVal b As Byte) As Boolean
        Select Case b
            Case &H40, &H4B To &H50, &H5A To &H61, &H6B To &H6F, &H7A To &H7F,
                 &H81 To &H89, &H91 To &H99, &HA2 To &HA9,
                 &HC1 To &HC9, &HD1 To &HD9, &HE2 To &HE9, &HF0 To &HF9
                Return True
        End Select
        Return False
    End Function

    '===========================================================================================
    '   BUILDING FIELDS
    '===========================================================================================

    ''' <summary>A Begin Resource Group field named resGroupName (ASCII), as a byte string.</summary>
    Public Function AFP_BuildBRGstring(ByVal resGroupName As String) As String
        Dim fieldBytes() As Byte = AFP_BuildField_Bytes(&HD3A8C6, AFPobj_StringToBytes(AFP_ascii2ebcdic_String(Left(resGroupName & Space(8), 8))))
        Return modDC.ArrayB_GetString(fieldBytes, 0, fieldBytes.Length)
    End Function

    ''' <summary>An End Resource Group field named resGroupName (ASCII), as a byte string.</summary>
    Public Function AFP_BuildERGstring(ByVal resGroupName As String) As String
        Dim fieldBytes() As Byte = AFP_BuildField_Bytes(&HD3A9C6, AFPobj_StringToBytes(AFP_ascii2ebcdic_String(Left(resGroupName & Space(8), 8))))
        Return modDC.ArrayB_GetString(fieldBytes, 0, fieldBytes.Length)
    End Function

    ''' <summary>An Invoke Medium Map field for the medium map named mediumMapName, given in EBCDIC.</summary>
    Public Function AFP_BuildIMMstring(ByVal mediumMapName As String) As String
        Dim fieldBytes() As Byte = AFP_BuildField_Bytes(&HD3ABCC, AFPobj_StringToBytes(Left(mediumMapName & New String(AFPcore_ByteChars(&H40), 8), 8)))
        Return modDC.ArrayB_GetString(fieldBytes, 0, fieldBytes.Length)
    End Function

    ''' <summary>A whole structured field as bytes: X'5A', length, type fieldType, flag and reserved
    ''' bytes (0), then fieldData.</summary>
    Public Function AFP_BuildField_Bytes(ByVal fieldType As Integer, ByRef fieldData() As Byte) As Byte()
        Dim fieldLength As Integer = AFPcore_IntroducerLength + fieldData.Length
        Dim fieldBytes(fieldLength) As Byte
        fieldBytes(0) = AFPcore_CarriageControl
        fieldBytes(1) = CByte(fieldLength >> 8)
        fieldBytes(2) = CByte(fieldLength And &HFF)
        fieldBytes(3) = CByte((fieldType >> 16) And &HFF)
        fieldBytes(4) = CByte((fieldType >> 8) And &HFF)
        fieldBytes(5) = CByte(fieldType And &HFF)
        Array.Copy(fieldData, 0, fieldBytes, AFPcore_IntroducerLength + 1, fieldData.Length)
        Return fieldBytes
    End Function

End Class
