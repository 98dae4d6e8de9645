' Builds TIFF structures as strings of single-byte characters and reads TIFF field values back as
' text. The builders append header and directory entries to a shared ByRef string. Values too
' large for an entry's 4-byte value field are written into NUL space reserved earlier in that
' string, and the entry stores that 1-based position minus one as the 0-based file offset. The
' readers take a value offset, data type and count, clamp the count to the bytes actually present,
' and decode each element with the same byte-order flag the builders use. The rest wraps raw LZW
' strip data in a TIFF header, decodes it with GDI+ and re-encodes it as JPEG, picks between two
' candidate Group 4 image sizes, and unpacks 1-bit raster rows into BitArrays.
Imports System.IO

Partial Module modTIF


#Region "TIF field types"

#End Region


#Region "TIF creation"

    '---------------------------------------------------------------------------------------------------
    Private Sub TIF_BuildStringFieldStr(ByRef outStr As String,
                                        ByVal tifFieldType As Integer,
                                        ByRef tifFieldData As String,
                                        ByVal tifOffsetForLargeData As Integer,
                                        ByVal tifReverseBytes As Boolean)
        ' Appends one ASCII directory entry to outStr. When the text does not fit in the entry's
        ' 4-byte value field, it also writes the text into outStr at tifOffsetForLargeData, a
        ' 1-based string position. outStr must already reach past that position, because the Mid$
        ' statement replaces characters but never lengthens the string; TIF_BuildFileHeaderStr_LZW
        ' arranges this by reserving NUL bytes in the header first.
        Dim tmpLongValStr As String
        Dim tmpLargeDataStr As String

        ' Adds the NUL terminator, then pads to a multiple of 4. For example, "abc" becomes 4
        ' characters and stays inline, while "abcd" becomes 5 and is padded to 8, so it goes out
        ' of line.
        tmpLargeDataStr = tifFieldData & Chr(0)
        If Len(tmpLargeDataStr) Mod 4 <> 0 Then tmpLargeDataStr = tmpLargeDataStr & New String(vbNullChar, 4 - (Len(tmpLargeDataStr) Mod 4))

        If Len(tmpLargeDataStr) > 4 Then
            ' String position p corresponds to file offset p - 1, so text placed at position 25 is
            ' recorded as offset 24.
            tmpLongValStr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            ' Three characters or fewer plus the terminator fill the 4-byte value field exactly.
            ' Clearing tmpLargeDataStr makes the out-of-line write below skip.
            tmpLongValStr = tmpLargeDataStr
            tmpLargeDataStr = ""
        End If

        outStr = outStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        outStr = outStr & TIF_2CharsFromLONG(TIF_DataType_ASCII, tifReverseBytes)
        ' The count is the length of the text as passed, without the terminator or padding added
        ' above.
        outStr = outStr & TIF_4CharsFromLONG(Len(tifFieldData), tifReverseBytes)
        outStr = outStr & tmpLongValStr

        ' Len used as a condition is True for any nonzero length, so only out-of-line text is
        ' written.
        If Len(tmpLargeDataStr) Then
            ' Overwrites the reserved NUL placeholders in place; characters past the current end
            ' of outStr would not be written.
            Mid$(outStr, tifOffsetForLargeData) = tmpLargeDataStr
        End If

        Return
    End Sub


    '---------------------------------------------------------------------------------------------------
    Private Function TIF_BuildFileHeaderStr(ByRef outStr As String,
                                            ByVal tifReverseBytes As Boolean,
                                            Optional ByVal tifFileHeaderReservedBytes As Integer = 0) _
                                            As String

        ' In TIFF, "II" marks little-endian and "MM" big-endian byte order. The same flag goes to
        ' the number encoders, so the marker always matches how the numbers are written.
        If tifReverseBytes Then
            outStr = outStr & "II"
        Else
            outStr = outStr & "MM"
        End If

        ' 42 is the fixed TIFF identification number that follows the byte-order marker.
        outStr = outStr & TIF_2CharsFromLONG(42, tifReverseBytes)
        ' The first directory starts after the 8-byte header plus the reserved gap.
        ' TIF_BuildFileHeaderStr_LZW with no comment reserves 16 bytes, giving offset 24.
        outStr = outStr & TIF_4CharsFromLONG(8 + tifFileHeaderReservedBytes, tifReverseBytes)
        ' The gap is filled with NULs so that later Mid$ writes of rationals and long text have
        ' characters to overwrite.
        outStr = outStr & New String(vbNullChar, tifFileHeaderReservedBytes)

        ' The result is returned and also left in the ByRef outStr, so callers may use either.
        TIF_BuildFileHeaderStr = outStr
    End Function


    '---------------------------------------------------------------------------------------------------
    Private Function TIFwrite_AddFileHeader(ByVal tifFileName As String,
                                            ByVal tifReverseBytes As Boolean,
                                            Optional ByVal tifFileHeaderReservedBytes As Integer = 0,
                                            Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim tmpStr As String
        Dim fNum As Long

        ' With no open file number, the file is opened for output and closed again, which creates
        ' or empties it, before it is reopened for binary writes. Errors in that emptying step are
        ' ignored.
        If openFileNumber < 1 Then

            On Error Resume Next
            FileNum_OpenOUTPUT(tifFileName, fNum)
            FileNum_Close(fNum)
            On Error GoTo 0

            FileNum_OpenBINARY(tifFileName, fNum)

        Else
            ' A caller-supplied file number is used as is and left open for the caller to close.
            fNum = openFileNumber
        End If

        tmpStr = ""
        If tifReverseBytes Then
            tmpStr = tmpStr & "II"
        Else
            tmpStr = tmpStr & "MM"
        End If
        tmpStr = tmpStr & TIF_2CharsFromLONG(42, tifReverseBytes)
        tmpStr = tmpStr & TIF_4CharsFromLONG(8 + tifFileHeaderReservedBytes, tifReverseBytes)
        tmpStr = tmpStr & New String(vbNullChar, tifFileHeaderReservedBytes)
        ' Position 1 is the first byte for these file-number routines, so the header always
        ' overwrites the start of the file.
        FileNum_Binary_PutString(fNum, 1, tmpStr)

        ' Closes the file only if this function opened it.
        If openFileNumber < 1 Then FileNum_Close(fNum)

        TIFwrite_AddFileHeader = True
        Exit Function
PROC_ERR:
        If openFileNumber < 1 Then FileNum_Close(fNum)
        TIFwrite_AddFileHeader = False
    End Function


    '---------------------------------------------------------------------------------------------------
    Private Function TIFwrite_AddField_Rational(ByVal tifFileName As String,
                                                ByVal tifFieldType As Integer,
                                                ByVal tifFieldDataType As Integer,
                                                ByRef tifFieldDataNumeratorArray() As Integer,
                                                ByRef tifFieldDataDenominatorArray() As Integer,
                                                ByVal tifOffsetForLargeData As Integer,
                                                ByVal tifFieldDataCount As Integer,
                                                ByVal tifReverseBytes As Boolean,
                                                Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        Dim ifdFileSize As Long
        Dim ifdNextEntryPos As Long
        Dim buf(11) As Byte
        '
        Dim n As Integer
        Dim intAsStr As String
        Dim tmpLongValStr As String
        Dim headerStr As String
        '
        'A': ASCII character string
        'B': Unsigned char values (1 byte each);
        'b': Signed char values (1 byte each)
        'I': Unsigned short values (2 bytes each, also known as UINT16);
        'i': Signed short values (2 bytes each, also known as INT16)
        'L': Unsigned long values (4 bytes each, also known as UINT32);
        'l': Signed long values (4 bytes each, also known as INT32);
        'F': Single precision (4-byte) IEEE format; (not in BASIC)
        'D': Double precision (8-byte) IEEE format; (not in BASIC)
        'R': Two longs: numerator and denominator of a fraction
        'S': Two shorts: numerator and denominator of a fraction

        If openFileNumber < 1 Then
            ' Errors are routed to PROC_ERR only while opening the file.
            On Error GoTo PROC_ERR
            FileNum_OpenBINARY(tifFileName, fNum)
            On Error GoTo 0
        Else
            fNum = openFileNumber
        End If

        ifdFileSize = FileNum_GetFileSize(fNum)
        ' File size plus one is the 1-based position just past the last byte. Each call therefore
        ' appends its directory entry at the end of the file, and callers must add entries in the
        ' order the directory needs.
        ifdNextEntryPos = ifdFileSize + 1

        Dim ifdCountFieldLOC As Integer
        ifdCountFieldLOC = 8 'immediately after the header

        Dim p As Integer

        tmpLongValStr = ""
        ' Each rational is written as numerator then denominator, 8 bytes per value, so a count of
        ' 2 produces 16 bytes.
        For p = 0 To tifFieldDataCount - 1
            tmpLongValStr = tmpLongValStr & TIF_4CharsFromLONG(tifFieldDataNumeratorArray(p), tifReverseBytes)
            tmpLongValStr = tmpLongValStr & TIF_4CharsFromLONG(tifFieldDataDenominatorArray(p), tifReverseBytes)
        Next p
        ' The length is a multiple of 8 here, so this padding adds nothing.
        If Len(tmpLongValStr) Mod 4 <> 0 Then tmpLongValStr = tmpLongValStr & New String(vbNullChar, 4 - (Len(tmpLongValStr) Mod 4))

        ' A rational never fits the 4-byte value field, so the entry always carries an offset. The
        ' 1-based position is converted to a 0-based file offset.
        intAsStr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)

        headerStr = ""
        headerStr = headerStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        headerStr = headerStr & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        headerStr = headerStr & TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        headerStr = headerStr & intAsStr

        ' The entry goes to the end of the file, and the value bytes go to the position the caller
        ' gave. That area must not overlap other data.
        FileNum_Binary_PutString(fNum, ifdNextEntryPos, headerStr)
        FileNum_Binary_PutString(fNum, tifOffsetForLargeData, tmpLongValStr)

        If openFileNumber < 1 Then FileNum_Close(fNum)
        TIFwrite_AddField_Rational = True

        Exit Function

PROC_ERR:
        If openFileNumber < 1 Then FileNum_Close(fNum)
        TIFwrite_AddField_Rational = False
    End Function


#End Region

    '---------------------------------------------------------------------------------------------------

#Region "TIF file read value and copy value to array functions"

    '---------------------------------------------------------------------------------------------------
    Private Function TIF_LimitValueCount(ByVal valCount As Integer,
                                         ByVal elemSize As Integer,
                                         ByVal bytesAvailable As Long) As Integer
        ' Clamps a requested element count to the whole elements that fit in bytesAvailable. For
        ' example, 10 rationals of 8 bytes with 20 bytes left gives 2, and negative space gives 0.
        ' Non-positive sizes or counts are returned unchanged.
        If elemSize <= 0 OrElse valCount <= 0 Then Return valCount
        Dim maxCount As Long = Math.Max(0L, bytesAvailable) \ elemSize
        If valCount > maxCount Then Return CInt(maxCount)
        Return valCount
    End Function

    '---------------------------------------------------------------------------------------------------
    Private Function TIFfile_ReadValue(ByVal tifFileName As String,
                                       ByVal tifValueOffset As Long,
                                       ByVal valDataType As Byte,
                                       ByVal valCount As Integer,
                                       ByVal tifReverseBytes As Boolean,
                                       Optional ByVal openFileNumber As Long = -1) As String

        Dim b() As Byte
        Dim dataTypeByteSize As Integer
        Dim n As Integer
        Dim x As Integer
        Dim c As Integer
        Dim int32 As Integer
        Dim dividend As Integer
        Dim divisor As Integer
        Dim frac As Double
        Dim nBits As Integer
        Dim tmpVal As String
        Dim fNum As Long

        ReDim b(3)

        ' A file is opened here only when no file number is given; otherwise the caller's file
        ' number is read.
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(tifFileName, fNum, 100000)
        Else
            fNum = openFileNumber
        End If

        FileNum_Binary_GetBytes(fNum, tifValueOffset, -1, b)
        n = TIF_GetDataTypeSize(valDataType)
        ' tifValueOffset is 1-based, so the bytes from it to the end number size - offset + 1. A
        ' 100-byte file read at 97 has 4 bytes left, which allows one LONG or two SHORTs.
        valCount = TIF_LimitValueCount(valCount, n, FileNum_GetFileSize(fNum) - tifValueOffset + 1)
        ' A zero element size or count gives an empty array here and an empty result string.
        ReDim b(n * valCount - 1)
        FileNum_Binary_GetBytes(fNum, tifValueOffset, -1, b)

        ' Closes the file only if it was opened above, before any decoding.
        If openFileNumber < 1 Then FileNum_Close(fNum)

        tmpVal = ""
        For x = 0 To valCount - 1
            ' Integer types 1, 3, 4, 6, 8 and 9. Types above 5 are signed, and nBits passes their
            ' width in bits; 0 marks unsigned.
            If valDataType = 1 Or valDataType = 3 Or valDataType = 4 Or valDataType = 6 Or valDataType = 8 Or valDataType = 9 Then
                'Return Byte 1; ushort 3; uint 4; sByte 6; short 8; int 9
                If valDataType > 5 Then 'should return negative
                    nBits = n * 8
                Else
                    nBits = 0 'unsigned
                End If
                ' Dim with bounds inside the loop creates a fresh zeroed array on each pass, so
                ' slots not filled below are 0.
                Dim tmpB(3) As Byte
                For c = 0 To n - 1
                    ' Big-endian values are right-aligned and little-endian ones left-aligned. A
                    ' SHORT's two bytes land in tmpB(2..3) or tmpB(0..1), so the high-order slots
                    ' hold zeros in either byte order.
                    If tifReverseBytes = False Then
                        tmpB(4 - n + c) = b(x * n + c)
                    Else
                        tmpB(c) = b(x * n + c)
                    End If
                Next c
                int32 = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                ' Each integer is followed by ", ", and the last separator is trimmed after the
                ' loop; three SHORTs 8, 8, 8 give "8, 8, 8".
                tmpVal = tmpVal & int32 & ", "
            ElseIf valDataType = 2 Or valDataType = 7 Then
                ' Takes one character per element from its first byte, with no separator, so the
                ' elements form a plain string.
                tmpVal = tmpVal & Chr(b(x * n))
            ElseIf valDataType = 5 Or valDataType = 10 Then
                'Return Fract [as 4+4 bytes] 5; sFract
                If valDataType > 5 Then 'should return negative
                    nBits = 32
                Else
                    nBits = 0 'unsigned
                End If
                Dim tmpB(3) As Byte
                For c = 0 To 3
                    ' The first 4 bytes of each element are the numerator and the next 4 the
                    ' denominator. Both are read with the same sign mode and byte-order flag.
                    tmpB(c) = b(x * n + c)
                Next c
                dividend = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                ReDim tmpB(3)
                For c = 0 To 3
                    tmpB(c) = b(x * n + c + 4)
                Next c
                divisor = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                ' A zero denominator yields 0 rather than a division. Stored values 300 and 1 give
                ' "300", and 1 and 3 give 0.333….
                If divisor <> 0 Then
                    frac = dividend / divisor
                Else
                    frac = 0
                End If
                ' Converting a Double to text follows the current culture, so the decimal
                ' separator may be a comma.
                tmpVal = tmpVal & frac & ", "
            ElseIf valDataType = 11 Then
                'Return Float [as 4 bytes] 11
            ElseIf valDataType = 12 Then
                'Return Dfloat [as 8 bytes] 12
            End If
        Next x

        ' Type 2 drops one trailing NUL terminator. Every other type drops the final ", ". Types
        ' 11 and 12, and any unlisted code, append nothing and give an empty string.
        If valDataType = 2 Then
            If Right$(tmpVal, 1) = Chr(0) Then tmpVal = Left$(tmpVal, Len(tmpVal) - 1)
        Else
            If Right$(tmpVal, 2) = ", " Then tmpVal = Left$(tmpVal, Len(tmpVal) - 2)
        End If

        Return tmpVal
    End Function


    ''' <summary>
    ''' Decodes the same way as TIFfile_ReadValue, but reads from a Stream whose Position is
    ''' 0-based, so the bytes left are Length - offset with no +1. The stream stays open and is left
    ''' positioned after the bytes read.
    ''' </summary>
    Private Function TIFstream_ReadValue(ByVal tifStream As Stream,
                                       ByVal tifValueOffset As Long,
                                       ByVal valDataType As Byte,
                                       ByVal valCount As Integer,
                                       ByVal tifReverseBytes As Boolean) As String
        Dim b() As Byte
        Dim dataTypeByteSize As Integer
        Dim n As Integer
        Dim x As Integer
        Dim c As Integer
        Dim int32 As Integer
        Dim dividend As Integer
        Dim divisor As Integer
        Dim frac As Double
        Dim nBits As Integer
        Dim tmpVal As String

        ReDim b(3)

        tifStream.Position = tifValueOffset
        tifStream.Read(b, 0, b.Length)
        n = TIF_GetDataTypeSize(valDataType)
        ' For a 100-byte stream read at offset 96 there are 4 bytes left, so a request for 3 LONGs
        ' becomes 1.
        valCount = TIF_LimitValueCount(valCount, n, tifStream.Length - tifValueOffset)
        ReDim b(n * valCount - 1)
        tifStream.Position = tifValueOffset
        ' Any bytes Read leaves unfilled stay zero and decode as zero values.
        tifStream.Read(b, 0, b.Length)

        tmpVal = ""
        For x = 0 To valCount - 1
            If valDataType = 1 Or valDataType = 3 Or valDataType = 4 Or valDataType = 6 Or valDataType = 8 Or valDataType = 9 Then
                'Return Byte 1; ushort 3; uint 4; sByte 6; short 8; int 9
                If valDataType > 5 Then 'should return negative
                    nBits = n * 8
                Else
                    nBits = 0 'unsigned
                End If
                Dim tmpB(3) As Byte
                For c = 0 To n - 1
                    If tifReverseBytes = False Then
                        tmpB(4 - n + c) = b(x * n + c)
                    Else
                        tmpB(c) = b(x * n + c)
                    End If
                Next c
                int32 = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                tmpVal = tmpVal & int32 & ", "
            ElseIf valDataType = 2 Or valDataType = 7 Then
                tmpVal = tmpVal & Chr(b(x * n))
            ElseIf valDataType = 5 Or valDataType = 10 Then
                'Return Fract [as 4+4 bytes] 5; sFract
                If valDataType > 5 Then 'should return negative
                    nBits = 32
                Else
                    nBits = 0 'unsigned
                End If
                Dim tmpB(3) As Byte
                For c = 0 To 3
                    tmpB(c) = b(x * n + c)
                Next c
                dividend = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                ReDim tmpB(3)
                For c = 0 To 3
                    tmpB(c) = b(x * n + c + 4)
                Next c
                divisor = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                If divisor <> 0 Then
                    frac = dividend / divisor
                Else
                    frac = 0
                End If
                tmpVal = tmpVal & frac & ", "
            ElseIf valDataType = 11 Then
                'Return Float [as 4 bytes] 11
            ElseIf valDataType = 12 Then
                'Return Dfloat [as 8 bytes] 12
            End If
        Next x

        If valDataType = 2 Then
            If Right$(tmpVal, 1) = Chr(0) Then tmpVal = Left$(tmpVal, Len(tmpVal) - 1)
        Else
            If Right$(tmpVal, 2) = ", " Then tmpVal = Left$(tmpVal, Len(tmpVal) - 2)
        End If

        Return tmpVal
    End Function

    ''' <summary>
    ''' Always opens the file by name, with the same 1-based offsets as TIFfile_ReadValue, and
    ''' closes it before formatting. It collects the text in a StringBuilder and otherwise decodes
    ''' the same way.
    ''' </summary>
    Public Function TIFfile_ReadValueAsString(ByVal tifFileName As String,
                                       ByVal tifValueOffset As Long,
                                       ByVal valDataType As Byte,
                                       ByVal valCount As Integer,
                                       ByVal tifReverseBytes As Boolean) As String
        Dim b() As Byte
        Dim dataTypeByteSize As Integer
        Dim n As Integer
        Dim x As Integer
        Dim c As Integer
        Dim int32 As Integer
        Dim dividend As Integer
        Dim divisor As Integer
        Dim frac As Double
        Dim nBits As Integer
        Dim fNum As Long

        ReDim b(3)

        FileNum_OpenBINARY_ReadOnly(tifFileName, fNum, 100000)

        FileNum_Binary_GetBytes(fNum, tifValueOffset, -1, b)
        n = TIF_GetDataTypeSize(valDataType)
        ' A type whose size is 0 returns a fixed message instead of an empty string. The file is
        ' closed first because the normal close below is skipped.
        If n = 0 Then
            FileNum_Close(fNum)
            Return "No Value (0 bytes)"
        End If
        valCount = TIF_LimitValueCount(valCount, n, FileNum_GetFileSize(fNum) - tifValueOffset + 1)
        ReDim b(n * valCount - 1)
        FileNum_Binary_GetBytes(fNum, tifValueOffset, -1, b)

        FileNum_Close(fNum)

        ' Appends each element's text the same way TIFfile_ReadValue concatenates strings.
        Dim sb As New Text.StringBuilder
        Dim tmpVal As String

        For x = 0 To valCount - 1
            If valDataType = 1 Or valDataType = 3 Or valDataType = 4 Or valDataType = 6 Or valDataType = 8 Or valDataType = 9 Then
                'Return Byte 1; ushort 3; uint 4; sByte 6; short 8; int 9
                If valDataType > 5 Then 'should return negative
                    nBits = n * 8
                Else
                    nBits = 0 'unsigned
                End If
                Dim tmpB(3) As Byte
                For c = 0 To n - 1
                    If tifReverseBytes = False Then
                        tmpB(4 - n + c) = b(x * n + c)
                    Else
                        tmpB(c) = b(x * n + c)
                    End If
                Next c
                int32 = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                sb.Append(int32 & ", ")
            ElseIf valDataType = 2 Or valDataType = 7 Then
                sb.Append(Chr(b(x * n)))
            ElseIf valDataType = 5 Or valDataType = 10 Then
                'Return Fract [as 4+4 bytes] 5; sFract
                If valDataType > 5 Then 'should return negative
                    nBits = 32
                Else
                    nBits = 0 'unsigned
                End If
                Dim tmpB(3) As Byte
                For c = 0 To 3
                    tmpB(c) = b(x * n + c)
                Next c
                dividend = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                ReDim tmpB(3)
                For c = 0 To 3
                    tmpB(c) = b(x * n + c + 4)
                Next c
                divisor = TIF_4BytesToINT(tmpB(0), tmpB(1), tmpB(2), tmpB(3), nBits, tifReverseBytes)
                If divisor <> 0 Then
                    frac = dividend / divisor
                Else
                    frac = 0
                End If
                sb.Append(frac & ", ")
            ElseIf valDataType = 11 Then
                'Return Float [as 4 bytes] 11
            ElseIf valDataType = 12 Then
                'Return Dfloat [as 8 bytes] 12
            End If
        Next x

        ' Trims the same way as the other readers: one NUL for type 2, otherwise the final ", ".
        tmpVal = sb.ToString
        If valDataType = 2 Then
            If Right$(tmpVal, 1) = Chr(0) Then tmpVal = Left$(tmpVal, Len(tmpVal) - 1)
        Else
            If Right$(tmpVal, 2) = ", " Then tmpVal = Left$(tmpVal, Len(tmpVal) - 2)
        End If

        Return tmpVal
    End Function

#End Region


    Public Function LZWbytes_to_JPEGbytes(ByRef lzwBytes() As Byte, ByVal lzwByteCount As Integer, ByVal lzwWidth As Integer, ByVal lzwHeight As Integer, ByVal lzwBitDepth As Integer, ByRef jpgBytes() As Byte, ByRef jpgByteCount As Integer) As Boolean
        ' converts a compressed byte array to JPEG
        ' first we need the converted data as image

        Dim i As Integer
        Dim tifHdr As String
        Dim hdrLength As Integer
        Dim tmpBytes() As Byte

        ' The DPI arguments are 0, and the compressed byte count is passed as the strip length.
        ' The header length found below is where the compressed bytes start in the combined
        ' buffer.
        tifHdr = TIF_BuildFileHeaderStr_LZW_8bitGray(lzwWidth, lzwHeight,
                                                     0, 0, lzwBitDepth,
                                                     lzwByteCount)
        hdrLength = Len(tifHdr)
        ' The buffer holds the header followed by exactly lzwByteCount compressed bytes.
        ReDim tmpBytes(lzwByteCount + hdrLength - 1)
        For i = 0 To hdrLength - 1
            ' Each header character becomes one byte through Asc, so the header string must hold
            ' only single-byte character codes.
            tmpBytes(i) = Asc(Mid$(tifHdr, i + 1, 1))
        Next i
        ' Copies lzwByteCount bytes, so lzwBytes must hold at least that many.
        Array.Copy(lzwBytes, 0, tmpBytes, hdrLength, lzwByteCount)

        Dim tifStream As MemoryStream = Nothing
        Dim img As Image = Nothing
        Try
            ' Decoding is attempted only when lzwBytes has at least two elements.
            If lzwBytes.GetUpperBound(0) > 0 Then
                tifStream = New MemoryStream(tmpBytes)
                img = Image.FromStream(tifStream)
            Else
                img = Nothing
            End If
        Catch ex As Exception
            img = Nothing
            LZWbytes_to_JPEGbytes = False
            Exit Function
        End Try

        Dim t As New MemoryStream()
        ' Encodes with the GDI+ JPEG encoder at its default settings.
        img.Save(t, Imaging.ImageFormat.Jpeg)
        t.Position = 0
        ' t.Length is a Long and is narrowed to Integer here.
        jpgByteCount = t.Length
        ReDim jpgBytes(t.Length - 1)
        t.Read(jpgBytes, 0, jpgBytes.Length)
        t.Close()
        t.Dispose()
        ' The source stream is closed only after Save, because an Image created by
        ' Image.FromStream needs its stream open for as long as the image is in use.
        tifStream.Close()
        tifStream.Dispose()
        img.Dispose()
        LZWbytes_to_JPEGbytes = True
    End Function


    ''' <summary>
    ''' Builds a big-endian, single-strip, LZW-compressed TIFF header as a string. Sixteen bytes
    ''' are reserved after the 8-byte header for the XResolution and YResolution rationals at
    ''' file positions 9 and 17, and after them room for a comment of more than three characters.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW(ByVal imgWidth As Integer,
                                               ByVal imgHeight As Integer,
                                               ByVal imgDPIx As Integer,
                                               ByVal imgDPIy As Integer,
                                               ByVal imgBitDepth As Integer,
                                               ByVal imgNumBytes As Integer,
                                               Optional ByVal imgCOMMENT As String = "") _
                                               As String
        Dim numDirEntries As Integer
        Dim tifReverseBytes As Boolean
        Dim tifCommentOffset As Integer
        Dim tifFileHeaderReservedBytes As Integer
        Dim int32SingleValArray(0) As Integer
        Dim int32NumeratorArray(0) As Integer
        Dim int32DenominatorArray(0) As Integer
        Dim tmpIMGstripOffset As Integer
        Dim tmpByteStr As String

        ' The entry count must equal the number of fields appended below: 14 fields, plus
        ' ImageDescription when a comment is given.
        If imgCOMMENT <> "" Then
            numDirEntries = 15
        Else
            numDirEntries = 14
        End If

        tifReverseBytes = False 'False - because macros do not read MM data correctly
        tifCommentOffset = 9

        ' Both resolutions are stored with denominator 1, so the DPI values are whole numbers.
        int32DenominatorArray(0) = 1
        ' The strip data is expected after the 24 bytes of header and rationals, the comment
        ' text that does not fit in its entry, and the directory of 2 + 12 per entry + 4 bytes.
        tifFileHeaderReservedBytes = 0
        ' The reservation equals the padded out-of-line length TIF_BuildStringFieldStr writes. A
        ' 10-character comment reserves 12 (10 + NUL = 11, padded to 12), and 3 characters or
        ' fewer stay inline and reserve 0.
        If Len(imgCOMMENT) > 3 Then tifFileHeaderReservedBytes = (Len(imgCOMMENT) \ 4 + 1) * 4
        ' With no comment, 14 entries give 30 + 168 = 198. A 10-character comment gives 15 entries
        ' and 30 + 180 + 12 = 222.
        tmpIMGstripOffset = 30 + 12 * numDirEntries + tifFileHeaderReservedBytes

        tmpByteStr = ""


        ' Reserves 16 bytes for the two rationals plus the comment area as NUL placeholders that
        ' the rational and comment fields later overwrite with Mid$. The first directory then
        ' starts at 24 plus the comment reservation.
        TIF_BuildFileHeaderStr(tmpByteStr, tifReverseBytes,
                               16 + tifFileHeaderReservedBytes)
        ' Starts the directory with its entry count, which must equal the number of fields
        ' appended below.
        TIF_BuildBeginImageDirStr(tmpByteStr, numDirEntries, tifReverseBytes)


        int32SingleValArray(0) = imgWidth
        ' Data type 3 is TIFF SHORT. Fields appended here follow ascending tag order, which TIFF
        ' requires, with ImageDescription slotted between FillOrder and StripOffsets.
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_ImageWidth, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        int32SingleValArray(0) = imgHeight
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_ImageHeight, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        int32SingleValArray(0) = imgBitDepth

        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_BitsPerSample, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        int32SingleValArray(0) = TIF_Compression_LZW 'Lempel-Ziv & Welch compression
        ' (see TIFF Rev 6,  p. 61)

        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_Compression, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        ' PhotometricInterpretation 1 means zero is black in TIFF.
        int32SingleValArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_PhotoInterpret, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        int32SingleValArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_FillOrder, _
                                 3, _
                                 int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        If Len(imgCOMMENT) > 0 Then
            ' String position 25 is just past the two 8-byte rationals at 9 and 17, so the comment
            ' lands at file offset 24.
            TIF_BuildStringFieldStr(tmpByteStr, TIF_FieldType_ImageDescription,
                                    imgCOMMENT, tifCommentOffset + 16,
                                    tifReverseBytes)
        End If

        'should give the start of the 1. strip
        '(see TIFF Rev 6, p. 36)
        int32SingleValArray(0) = tmpIMGstripOffset
        ' Data type 4 is TIFF LONG, used for the strip offset and byte count so that values above
        ' 65535 fit.
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_StripOffsets,
                                 4, int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        'Samples Per Pixel
        'min. value = 1
        int32SingleValArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_SamplesPerPixel,
                                 3, int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        'Rows per Strip
        'LZW: at least 8kb per strip recommended
        int32SingleValArray(0) = imgHeight
        ' RowsPerStrip equal to the image height puts the whole image in one strip, matching the
        ' single StripOffsets and StripByteCounts values.
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_RowsPerStrip,
                                 3, int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        'Strip Byte Counts
        int32SingleValArray(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_StripByteCounts,
                                 4, int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        'XResolution
        int32NumeratorArray(0) = imgDPIx
        ' The rational's 8 bytes go to string position 9, which is file offset 8, right after the
        ' 8-byte header.
        TIF_BuildRationalFieldStr(tmpByteStr, TIF_FieldType_XResolution, 5,
                                  int32NumeratorArray, int32DenominatorArray,
                                  tifCommentOffset, 1,
                                  tifReverseBytes)

        'YResolution
        int32NumeratorArray(0) = imgDPIy
        TIF_BuildRationalFieldStr(tmpByteStr, TIF_FieldType_YResolution, 5,
                                  int32NumeratorArray, int32DenominatorArray,
                                  tifCommentOffset + 8, 1,
                                  tifReverseBytes)

        'resolution unit: 1 - no absolute unit of measurement
        '2 - inch
        int32SingleValArray(0) = 2
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_ResolutionUnit,
                                 3, int32SingleValArray, 0, 1,
                                 tifReverseBytes)

        ' PageNumber holds two SHORTs, the page number 0 and the total page count 1.
        ReDim int32SingleValArray(1)
        int32SingleValArray(0) = &H0
        int32SingleValArray(1) = &H1
        TIF_BuildIntegerFieldStr(tmpByteStr, TIF_FieldType_PageNumber,
                                 3, int32SingleValArray, 0, 2,
                                 tifReverseBytes)

        ' A next-directory offset of 0 marks this as the only image in the file.
        TIF_BuildEndImageDirStr(tmpByteStr, 0, tifReverseBytes)

        TIF_BuildFileHeaderStr_LZW = tmpByteStr

    End Function

#Region "CCITT Group4 (2D 1bit) S/W related routines"

    '---------------------------------------------------------------------------------------------------
    Public Function CCITT_TestForCorrectG4Size_NEW(ByRef g42dBytes() As Byte,
                                                   ByVal reverseBits As Boolean,
                                                   ByVal testSize1 As Size,
                                                   ByVal testSize2 As Size,
                                                   ByRef retSize As Size) As Integer

        'same as CCITT_TestForCorrectG4Size,
        'except it uses the width as given by PIC for testing

        'only accept either of the two given sizes as resulting value.

        Dim C1 As Integer
        Dim R1 As Integer
        Dim decSize1 As Size
        Dim C2 As Integer
        Dim R2 As Integer
        Dim decSize2 As Size


        ' Chooses one of two candidate sizes by decoding with each width. Every path returns 0,
        ' and the answer is in retSize. Identical candidates are accepted without decoding.
        If testSize1.Width = testSize2.Width AndAlso testSize1.Height = testSize2.Height Then
            retSize = testSize1
            Return 0
        Else
            If testSize1.Width = testSize2.Width AndAlso testSize1.Height = testSize2.Height Then
                If testSize1.Width Mod 8 = 0 Then
                    'if pixels fit exactly, we don't need to remove filler
                    testSize1 = testSize1
                End If
            End If

            ' Both decodes below use the second candidate's height R2 and differ only in width.
            C1 = testSize1.Width
            R1 = testSize1.Height
            C2 = testSize2.Width
            R2 = testSize2.Height
            'try without filler
            decSize1 = CCITT_Bits_GetDecodedImageSize(g42dBytes, C1, R2, reverseBits)
            'try with filler
            decSize2 = CCITT_Bits_GetDecodedImageSize(g42dBytes, C2, R2, reverseBits)

            ' Size 1 wins when its decode reproduces width C1 with one row fewer than R2 and the
            ' size-2 decode does not reproduce C2.
            If decSize1.Width = C1 And decSize1.Height = R2 - 1 Then
                If decSize2.Width <> C2 Then
                    retSize = testSize1
                    Return 0
                End If
            End If

            ' Otherwise, size 2 wins when its decode reproduces C2 with R2 - 1 rows.
            If decSize2.Width = C2 And decSize2.Height = R2 - 1 Then
                retSize = testSize2
                Return 0
            End If

            ' As a fallback, the first decode's width decides: size 1 if it equals C1, otherwise
            ' size 2. For example, with candidates 1728 and 1736 wide, a first decode that is 1736
            ' wide selects size 2.
            If decSize1.Width = C1 Then
                retSize = testSize1
            ElseIf decSize1.Width = C2 Then
                retSize = testSize2
            Else
                retSize = testSize2
            End If
            Return 0
        End If

    End Function

    '---------------------------------------------------------------------------------------------------
    Public Function CCITT_TestForCorrectG4Size(ByRef g42dBytes() As Byte,
                                               ByVal reverseBits As Boolean,
                                               ByVal testSize1 As Size,
                                               ByVal testSize2 As Size,
                                               ByRef retSize As Size) As Integer

        'takes test sizes and returns valid size for image
        'continues with filler removal if this is suspected as well as failed.
        'could take size from tag info

        'only accept either of the two given sizes as resulting value.

        If testSize1.Width = testSize2.Width AndAlso testSize1.Height = testSize2.Height Then
            ' Equal candidates are returned without decoding. Otherwise the choice and its return
            ' value, which is 0 on every path, come from CCITT_TestForCorrectG4Size_NEW.
            retSize = testSize1
            Return 0
        End If

        Return CCITT_TestForCorrectG4Size_NEW(g42dBytes, reverseBits, _
                                              testSize1, testSize2, _
                                              retSize)

    End Function

#End Region


#Region "Convert RasterBytes 1bit S/W to Group4 2D bits using PREV RasterBits"

    '---------------------------------------------------------------------------------------------------
    Private Sub CCITT_RasterBytes1bitToGroup4_GetRasterBitsFromRasterRow(ByRef imgData() As Byte,
                                                            ByVal imgWidth As Integer,
                                                            ByVal imgDataStartPos As Integer,
                                                            ByRef arrayBits As Collections.BitArray)

        ' function sets arrayBits to the sequence of bits from the current rasterRow,
        ' further fillBits not processed.
        ' can be problematic, if width not equal or higher than 8 or not divisible by 8.

        Dim b, n As Integer
        ' Unpacks one row of packed 1-bit pixels, most significant bit first, into arrayBits,
        ' where True marks a set bit.
        Dim w As Integer 'width in byte
        Dim t As Double
        Dim tmpByte As Byte
        Dim weightingFactor As Byte
        Dim bitCountDn As Integer
        Dim arrayIndex As Integer


        ' Rounds the byte count up: width 10 gives 10 \ 8 = 1 and 1.25 > 1, so 2 bytes are read.
        w = imgWidth \ 8 '(integer division)
        t = imgWidth / 8
        If t > w Then w = w + 1

        arrayIndex = 0

        ' Resizing to the width and clearing all bits lets the same BitArray be reused row after
        ' row, with only set bits written.
        arrayBits.Length = imgWidth
        arrayBits.SetAll(False)

        For n = 0 To w - 1

            ' Reads w bytes from imgDataStartPos, so the row must start on a byte boundary with at
            ' least w bytes present.
            tmpByte = imgData(imgDataStartPos + n)

            'for all CCITT: filler bits at end of row are ignored, not sent.

            weightingFactor = &H80 '=128= most left bit

            bitCountDn = 7 'from 7 down to 0
            Do
                ' Stops at imgWidth, so padding bits in the last byte are skipped. With width 10
                ' and bytes &HC0, &H40, indexes 0, 1 and 9 become True.
                If arrayIndex < imgWidth Then

                    If (tmpByte And weightingFactor) = weightingFactor Then
                        'bit set to 1, pixel set ("black")
                        arrayBits.Set(arrayIndex, True)
                    End If

                    arrayIndex = arrayIndex + 1

                    'increase weightingfactor to next bits weighting value
                    weightingFactor = weightingFactor >> 1
                    ' The reset happens only after the eighth shift, when bitCountDn also ends the
                    ' loop for this byte.
                    If weightingFactor = 0 Then
                        weightingFactor = &H80
                    End If

                    bitCountDn = bitCountDn - 1
                Else
                    Exit Do
                End If
            Loop While bitCountDn >= 0

        Next n

    End Sub

    '---------------------------------------------------------------------------------------------------
    Private Sub CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow(ByVal currRowBits As Collections.BitArray,
                                                     ByVal prevRowBits As Collections.BitArray,
                                                     ByVal imgWidth As Integer,
                                                     ByRef retRowBitsG4 As Collections.BitArray,
                                                     ByRef retNumG4bits As Integer,
                                                     ByVal isFirstRow As Boolean)
        ' Forwards all arguments unchanged to the _INT routine, which fills retRowBitsG4 and
        ' retNumG4bits.
        CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow_INT(currRowBits, prevRowBits, imgWidth, retRowBitsG4, retNumG4bits, isFirstRow)
    End Sub


#End Region

End Module
