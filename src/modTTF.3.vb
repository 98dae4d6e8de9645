' Serializes individual TrueType tables into big-endian byte arrays and parses some of them back:
' the builders for hmtx, EBDT, EBLC, loca, maxp, name and OS/2 each size their ByRef output array
' and then write fields at fixed offsets, while the readers for maxp, name and cvt decode those
' layouts into ByRef outputs. Multi-byte fields are split with TTF_4BytesFromLONG and joined with
' TTF_4BytesToINT, and for 16-bit fields the callers pass placeholder zeros for the two high-order
' bytes. The EBDT builder returns per-glyph offset and length arrays, so it must run before any
' code that consumes them, and the loca builder likewise depends on glyf offsets and lengths
' computed by its caller. Private ArrayB_ helpers convert between strings and byte runs, either
' one byte per character or two big-endian bytes per UTF-16 code unit, for the name table.
Imports System.Runtime.InteropServices

Partial Module modTTF

    Private Const GLYFflag_WE_HAVE_AN_X_AND_Y_SCALE As Int32 = 64

#Region "TTF header table"
    ''' <summary>
    ''' Writes one 4-byte record per long horizontal metric: a 2-byte advance width followed by a
    ''' 2-byte left side bearing, both taken from the caller's arrays at the same index. The first
    ''' record starts at byte 4, so the array is sized to hheaNumOfHMetrics * 4 + 4 bytes and bytes
    ''' 0-3 are never written here. For example, with 2 metrics the array has indexes 0..11 and the
    ''' records start at 4 and 8. Both input arrays must have at least hheaNumOfHMetrics entries.
    ''' </summary>
    Public Sub TTF_BuildTable_HMTX(ByRef hmtxBytes() As Byte,
                                   ByVal hheaNumOfHMetrics As Integer,
                                   ByRef charAdvanceWidths_FUnits() As Integer,
                                    ByRef charLSBs() As Integer)

        Dim byte1 As Byte, byte0 As Byte
        Dim bytIdx As Integer, i As Integer

        'NOTE: This table needs onlyupto numOfLongHorMetrics

        'resize the byte array
        ReDim Preserve hmtxBytes(0 To (hheaNumOfHMetrics * 4 - 1) + 4)

        'copy
        bytIdx = 4
        ' ReDim Preserve keeps any bytes already in the first positions, and each pass writes only
        ' the low 16 bits of each value into the current 4-byte slot.
        For i = 0 To hheaNumOfHMetrics - 1
            'advancewidth
            TTF_4BytesFromLONG(charAdvanceWidths_FUnits(i), 0, 0, byte0, byte1)
            hmtxBytes(bytIdx + 0) = byte0
            hmtxBytes(bytIdx + 1) = byte1
            'lsb
            TTF_4BytesFromLONG(charLSBs(i), 0, 0, byte0, byte1)
            hmtxBytes(bytIdx + 2) = byte0
            hmtxBytes(bytIdx + 3) = byte1
            bytIdx = bytIdx + 4
        Next

    End Sub
#End Region


#Region "TTF EBLC, EBDT tables"

    ''' <summary>
    ''' Lays out one glyph record after another: each record is the marshalled small-metrics block
    ''' followed by that glyph's raster bytes, with no padding between them. The offset and length
    ''' of every record are returned to the caller for use in an index table. For example, if the
    ''' metrics block is m bytes and the rasters are 10 and 12 bytes long, glyph 0 is at offset 0
    ''' with length m+10 and glyph 1 is at offset m+10 with length m+12.
    ''' </summary>
    Public Sub TTF_BuildTable_EBDT_Fmt1(ByRef ebdtBytes() As Byte,
                                        ByVal maxpNumGlyphs As Integer,
                                         ByRef glyphRasterData() As TTF_RasterBytes,
                                        ByRef glyphSmallMetrics() As TTF_smallGlyphMetrics,
                                        ByRef retGlyphOffsetsInEBDT() As Integer,
                                        ByRef retGlyphLengthsInEBDT() As Integer)

        Dim gId As Integer

        Dim tmpBytes() As Byte

        ' Plain ReDim without Preserve, so the returned offset and length arrays are always new,
        ' with one entry per glyph.
        ReDim retGlyphOffsetsInEBDT(0 To maxpNumGlyphs - 1)
        ReDim retGlyphLengthsInEBDT(0 To maxpNumGlyphs - 1)

        ' The record size comes from the marshalled size of the structure, so it has to agree with
        ' the byte count that TTFmarshal_SMALLGLYPHMETRICS_ToBytes produces, because the copy
        ' below uses tmpBytes.Length while the offset advances by this size.
        Dim sizeOf_SMALLGLYPHMETRICS = Marshal.SizeOf(Of TTF_smallGlyphMetrics)(New TTF_smallGlyphMetrics)

        'initialize
        Dim currFileSize As Integer = 4 + sizeOf_SMALLGLYPHMETRICS * maxpNumGlyphs
        ' Offsets count from byte 0 of the array, although the size computed above includes a
        ' 4-byte allowance on top of the glyph records.
        Dim currFileOffset As Integer = 0

        'calculate byte sizes
        For gId = 0 To maxpNumGlyphs - 1
            ' A first pass sums the raster lengths so that the whole array can be allocated once
            ' before anything is copied into it.
            currFileSize = currFileSize + glyphRasterData(gId).ByteArray.Length
        Next

        'resize the array
        ReDim ebdtBytes(0 To currFileSize - 1)

        ' A second pass records where each glyph starts and how long it is, then copies the
        ' metrics and the raster in that order while advancing currFileOffset past each part.
        For gId = 0 To maxpNumGlyphs - 1
            retGlyphOffsetsInEBDT(gId) = currFileOffset
            retGlyphLengthsInEBDT(gId) = sizeOf_SMALLGLYPHMETRICS + glyphRasterData(gId).ByteArray.Length

            'copy the metrics
            tmpBytes = TTFmarshal_SMALLGLYPHMETRICS_ToBytes(glyphSmallMetrics(gId))

            ' The metrics bytes go first, so every offset returned above points at the glyph's
            ' metrics block, not at its raster data.
            Array.Copy(tmpBytes, 0,
                       ebdtBytes, currFileOffset,
                       tmpBytes.Length)
            currFileOffset = currFileOffset + sizeOf_SMALLGLYPHMETRICS

            ' The raster bytes follow immediately; a glyph with an empty ByteArray still receives
            ' a record made of the metrics block alone.
            Array.Copy(glyphRasterData(gId).ByteArray, 0,
                        ebdtBytes, currFileOffset,
                       glyphRasterData(gId).ByteArray.Length)
            currFileOffset = currFileOffset + glyphRasterData(gId).ByteArray.Length
        Next

    End Sub

    ''' <summary>
    ''' Produces a fixed 8-byte index subtable header; the output array is replaced on every call
    ''' and its contents do not depend on maxpNumGlyphs or on the offset and length arrays passed
    ''' in.
    ''' </summary>
    Public Sub TTF_BuildTable_EBLC_SubTableFmt1or3(ByRef eblcBytes() As Byte,
                                                  ByVal maxpNumGlyphs As Integer,
                                                  ByRef glyphOffsetsInEBDT() As Integer,
                                                  ByRef glyphLengthsInEBDT() As Integer)

        Dim currFileSize As Integer
        Dim prevOffsetValue As Integer

        'initialize: the 8-byte index subtable header written below
        currFileSize = 8

        ' The header fields are written big-endian, a 16-bit index format and a 16-bit image
        ' format followed by a 32-bit image data offset.
        ReDim eblcBytes(0 To currFileSize - 1)

        ' Both bytes of each 16-bit field are written by hand, with the high byte first.
        eblcBytes(0) = 0 : eblcBytes(1) = 2 'indexFormat = 2
        eblcBytes(2) = 0 : eblcBytes(3) = 0 'imageFormat = 0
        ' The 32-bit field is split into all four bytes directly in the output array, so bytes 4-7
        ' hold the value 1 in big-endian order.
        prevOffsetValue = 1
        'since all glyphs use the same metrics, only one imageDataOffset value is stored
        TTF_4BytesFromLONG(prevOffsetValue, eblcBytes(4), eblcBytes(5), eblcBytes(6), eblcBytes(7))
    End Sub

#End Region

#Region "TTF LOCA table"
    ''' <summary>
    ''' Builds the offset array for glyf: with headIndexToLocFormat 1 each entry is a 4-byte offset,
    ''' and with any other value each entry is a 2-byte offset divided by 2. The first entry is left
    ''' zero, each glyph's start offset is written one entry further on, and a final entry holds the
    ''' end of the last glyph rounded up to a multiple of 4. This gives maxpNumGlyphs + 2 entries in
    ''' total.
    ''' </summary>
    Public Sub TTF_BuildTable_LOCA(ByRef locaBytes() As Byte,
                                   ByVal headIndexToLocFormat As Integer,
                                   ByVal maxpNumGlyphs As Integer,
                                   ByRef glyphOffsetsInGLYF() As Integer,
                                    ByRef glyphLengthsInGLYF() As Integer)

        Dim currFileOffset As Integer, currFileSize As Integer
        Dim gId As Integer

        Dim byteN As Integer
        Dim byte0 As Byte, byte1 As Byte, byte2 As Byte, byte3 As Byte

        Dim glyphEndOffset As Integer
        Dim lastGlyphOffset As Integer

        'initialize
        byteN = 2
        ' Any format value other than 1, including invalid ones, falls back to the 2-byte short
        ' format.
        If headIndexToLocFormat = 1 Then byteN = 4
        'reset file size and resize array
        currFileSize = ((maxpNumGlyphs + 2) * byteN) - 1
        ' The upper bound is (numGlyphs + 2) * byteN - 1. For example, 3 glyphs in the short
        ' format give 8 entries... no: they give 5 entries, or 10 bytes with indexes 0..9, where
        ' glyph entries sit at 2, 4 and 6 and the end entry sits at 8.
        ReDim Preserve locaBytes(0 To currFileSize)

        'copy the offsets
        'note that the first two bytes correspond to the notdef
        'initialize the file pointer
        currFileOffset = 0
        ' Skips the first entry so that bytes 0..byteN-1 stay zero; every glyph entry is therefore
        ' shifted one slot past its index.
        currFileOffset = currFileOffset + byteN

        For gId = 0 To maxpNumGlyphs - 1

            ' In the short format the stored value is the offset divided by 2 with integer
            ' division, so glyph offsets need to be even or they lose their low bit.
            If byteN = 2 Then
                TTF_4BytesFromLONG(glyphOffsetsInGLYF(gId) \ 2, 0, 0, byte0, byte1)

                'assign
                locaBytes(currFileOffset + 0) = byte0
                locaBytes(currFileOffset + 1) = byte1

            ElseIf byteN = 4 Then
                ' In the long format the full 32-bit offset is written high byte first.
                TTF_4BytesFromLONG(glyphOffsetsInGLYF(gId), byte0, byte1, byte2, byte3)

                'assign
                locaBytes(currFileOffset + 0) = byte0
                locaBytes(currFileOffset + 1) = byte1
                locaBytes(currFileOffset + 2) = byte2
                locaBytes(currFileOffset + 3) = byte3
            End If
            'increment the file pointer
            currFileOffset = currFileOffset + byteN
        Next

        'calculate (and insert) the end offset of last glyph ****
        glyphEndOffset = glyphOffsetsInGLYF(maxpNumGlyphs - 1) + glyphLengthsInGLYF(maxpNumGlyphs - 1)

        ' Rounds the end offset up to the next multiple of 4. For example, an end of 37 has
        ' remainder 1 and becomes 40, which is stored as 20 in the short format; an end that is
        ' already a multiple of 4 stays unchanged.
        lastGlyphOffset = (glyphEndOffset + 0) Mod 4
        If lastGlyphOffset Then
            glyphEndOffset = glyphEndOffset + (4 - lastGlyphOffset)
        End If

        ' The end entry uses the same encoding as the glyph entries and lands in the last slot of
        ' the array, because currFileOffset has advanced past all maxpNumGlyphs entries.
        If byteN = 2 Then
            TTF_4BytesFromLONG(glyphEndOffset \ 2, 0, 0, byte0, byte1)

            'assign
            locaBytes(currFileOffset + 0) = byte0
            locaBytes(currFileOffset + 1) = byte1

        ElseIf byteN = 4 Then
            TTF_4BytesFromLONG(glyphEndOffset, byte0, byte1, byte2, byte3)

            'assign
            locaBytes(currFileOffset + 0) = byte0
            locaBytes(currFileOffset + 1) = byte1
            locaBytes(currFileOffset + 2) = byte2
            locaBytes(currFileOffset + 3) = byte3
        End If
        'increment the file pointer
        currFileOffset = currFileOffset + byteN
    End Sub
#End Region

#Region "TTF MAXP table"
    ''' <summary>
    ''' Writes the 32-byte version 1.0 maxp layout: a 4-byte fixed-point version followed by
    ''' fourteen 16-bit fields in argument order, from the glyph count at bytes 4-5 to the component
    ''' depth at bytes 30-31. Each argument is truncated to its low 16 bits and no value is
    ''' range-checked.
    ''' </summary>
    Public Sub TTF_BuildTable_MAXP(ByRef maxpBytes() As Byte,
                                     ByVal maxpNumGlyphs As Integer,
                                     ByVal maxpMaxPoints_NonComposite As Integer,
                                     ByVal maxpMaxContours_NonComposite As Integer,
                                     ByVal maxpMaxPoints_Composite As Integer,
                                     ByVal maxpMaxContours_Composite As Integer,
                                     ByVal maxpMaxZones As Integer,
                                     ByVal maxpMaxTwilightZonePoints As Integer,
                                     ByVal maxpMaxStorageLocations As Integer,
                                     ByVal maxpMaxFunctionDefs As Integer,
                                     ByVal maxpMaxInstructionDefs As Integer,
                                     ByVal maxpMaxStackElements As Integer,
                                     ByVal maxpMaxGlyphInstructionBytes As Integer,
                                     ByVal maxpMaxComponentElements As Integer,
                                     ByVal maxpMaxComponentDepth As Integer)

        ' This is scratch space for the 4-byte fixed-point encoding of the version number.
        Dim byteArray(0 To 3) As Byte

        Dim fileSize As Integer
        Dim doubleValue As Double

        'initialize
        fileSize = 32 'constant
        ' Plain ReDim replaces whatever array the caller passed in with a new 32-byte array.
        ReDim maxpBytes(0 To fileSize - 1)

        'table version is fixed to version 1
        doubleValue = 1.0
        ' The version is always 1.0, encoded as a 16.16 fixed-point value and copied into bytes
        ' 0-3.
        TTF_DoubleToFIXED_Bytes(doubleValue, byteArray)
        Array.Copy(byteArray, 0, maxpBytes, 0, 4)

        'in the following we do not perform mistake checking
        'eg: i version vlaues are checked vs what we input
        TTF_4BytesFromLONG(maxpNumGlyphs, 0, 0, maxpBytes(4), maxpBytes(5))

        ' Each following field takes the next two bytes, so the byte positions must keep this
        ' exact order to match TTF_GetMAXPinfo.
        TTF_4BytesFromLONG(maxpMaxPoints_NonComposite, 0, 0, maxpBytes(6), maxpBytes(7))

        TTF_4BytesFromLONG(maxpMaxContours_NonComposite, 0, 0, maxpBytes(8), maxpBytes(9))

        TTF_4BytesFromLONG(maxpMaxPoints_Composite, 0, 0, maxpBytes(10), maxpBytes(11))

        TTF_4BytesFromLONG(maxpMaxContours_Composite, 0, 0, maxpBytes(12), maxpBytes(13))

        TTF_4BytesFromLONG(maxpMaxZones, 0, 0, maxpBytes(14), maxpBytes(15))

        TTF_4BytesFromLONG(maxpMaxTwilightZonePoints, 0, 0, maxpBytes(16), maxpBytes(17))

        TTF_4BytesFromLONG(maxpMaxStorageLocations, 0, 0, maxpBytes(18), maxpBytes(19))

        TTF_4BytesFromLONG(maxpMaxFunctionDefs, 0, 0, maxpBytes(20), maxpBytes(21))

        TTF_4BytesFromLONG(maxpMaxInstructionDefs, 0, 0, maxpBytes(22), maxpBytes(23))

        TTF_4BytesFromLONG(maxpMaxStackElements, 0, 0, maxpBytes(24), maxpBytes(25))

        TTF_4BytesFromLONG(maxpMaxGlyphInstructionBytes, 0, 0, maxpBytes(26), maxpBytes(27))

        TTF_4BytesFromLONG(maxpMaxComponentElements, 0, 0, maxpBytes(28), maxpBytes(29))

        TTF_4BytesFromLONG(maxpMaxComponentDepth, 0, 0, maxpBytes(30), maxpBytes(31))

    End Sub

    ''' <summary>
    ''' Reads the fields back from the same offsets that TTF_BuildTable_MAXP writes to: the version
    ''' from bytes 0-3 as a fixed-point double, then each 16-bit field from its 2-byte slot. A table
    ''' shorter than 8 bytes yields zeros for every field after the glyph count.
    ''' </summary>
    Public Sub TTF_GetMAXPinfo(ByRef maxpBytes() As Byte, ByRef maxpTableVersion As Double, ByRef maxpNumGlyphs As Integer, ByRef maxpMaxPoints_NonComposite As Integer, ByRef maxpMaxContours_NonComposite As Integer, ByRef maxpMaxPoints_Composite As Integer, ByRef maxpMaxContours_Composite As Integer, ByRef maxpMaxZones As Integer, ByRef maxpMaxTwilightZonePoints As Integer, ByRef maxpMaxStorageLocations As Integer, ByRef maxpMaxFunctionDefs As Integer, ByRef maxpMaxInstructionDefs As Integer, ByRef maxpMaxStackElements As Integer, ByRef maxpMaxGlyphInstructionBytes As Integer, ByRef maxpMaxComponentElements As Integer, ByRef maxpMaxComponentDepth As Integer)

        Dim fixedInt1 As Integer, fixedInt2 As Integer

        'note that the "maxpNumGlyphs" used for assigning file offsets
        'includes a glyph index 0 (for mandatory note-def glyph)

        fixedInt1 = TTF_4BytesToINT(0, 0, maxpBytes(0), maxpBytes(1), 0)
        ' The two 16-bit halves of the fixed-point version, integer part first, are combined by
        ' TTF_FIXEDtoDOUBLE.
        fixedInt2 = TTF_4BytesToINT(0, 0, maxpBytes(2), maxpBytes(3), 0)
        maxpTableVersion = TTF_FIXEDtoDOUBLE(fixedInt1, fixedInt2)

        ' The glyph count is read before the length check, so bytes 4-5 are read even for short
        ' input.
        maxpNumGlyphs = TTF_4BytesToINT(0, 0, maxpBytes(4), maxpBytes(5), 0)

        'check values for mistake and exit if issue found
        If maxpBytes.Length < 8 Then
            ' Every remaining output is set explicitly so that the caller never sees stale values
            ' from an earlier call.
            maxpMaxPoints_NonComposite = 0
            maxpMaxContours_NonComposite = 0
            maxpMaxPoints_Composite = 0
            maxpMaxContours_Composite = 0
            maxpMaxZones = 0
            maxpMaxTwilightZonePoints = 0
            maxpMaxStorageLocations = 0
            maxpMaxInstructionDefs = 0
            maxpMaxFunctionDefs = 0
            maxpMaxStackElements = 0
            maxpMaxGlyphInstructionBytes = 0
            maxpMaxComponentElements = 0
            maxpMaxComponentDepth = 0
            Exit Sub
        End If

        ' The offsets 6 through 31 mirror the writer, so this part needs a full 32-byte array.
        maxpMaxPoints_NonComposite = TTF_4BytesToINT(0, 0, maxpBytes(6), maxpBytes(7), 0)
        maxpMaxContours_NonComposite = TTF_4BytesToINT(0, 0, maxpBytes(8), maxpBytes(9), 0)
        maxpMaxPoints_Composite = TTF_4BytesToINT(0, 0, maxpBytes(10), maxpBytes(11), 0)
        maxpMaxContours_Composite = TTF_4BytesToINT(0, 0, maxpBytes(12), maxpBytes(13), 0)
        maxpMaxZones = TTF_4BytesToINT(0, 0, maxpBytes(14), maxpBytes(15), 0)
        maxpMaxTwilightZonePoints = TTF_4BytesToINT(0, 0, maxpBytes(16), maxpBytes(17), 0)
        maxpMaxStorageLocations = TTF_4BytesToINT(0, 0, maxpBytes(18), maxpBytes(19), 0)

        maxpMaxFunctionDefs = TTF_4BytesToINT(0, 0, maxpBytes(20), maxpBytes(21), 0)
        maxpMaxInstructionDefs = TTF_4BytesToINT(0, 0, maxpBytes(22), maxpBytes(23), 0)

        maxpMaxStackElements = TTF_4BytesToINT(0, 0, maxpBytes(24), maxpBytes(25), 0)
        maxpMaxGlyphInstructionBytes = TTF_4BytesToINT(0, 0, maxpBytes(26), maxpBytes(27), 0)

        maxpMaxComponentElements = TTF_4BytesToINT(0, 0, maxpBytes(28), maxpBytes(29), 0)
        maxpMaxComponentDepth = TTF_4BytesToINT(0, 0, maxpBytes(30), maxpBytes(31), 0)
    End Sub
#End Region

#Region "TTF NAME table"
    ''' <summary>
    ''' Builds a name table with exactly eight records: Microsoft platform, Unicode encoding,
    ''' language 1033, and name IDs 0 through 7 in argument order, with the version number formatted
    ''' as text. The record headers take 6 + 8 * 12 = 102 bytes, and the UTF-16 big-endian strings
    ''' follow back to back in the storage area. The array is allocated at 65536 bytes and trimmed
    ''' at the end, so the total must fit in that size.
    ''' </summary>
    Public Sub TTF_BuildTable_NAME(ByRef nameBytes() As Byte,
                                    ByVal nameCopyright As String,
                                    ByVal nameFamily As String,
                                    ByVal nameSubFamily As String,
                                    ByVal nameUniqueName As String,
                                    ByVal nameFullName As String,
                                    ByVal nameVersion As Double,
                                    ByVal namePostScriptName As String,
                                    ByVal nameTradeMark As String)

        Dim byte0 As Byte, byte1 As Byte
        Dim fileSize As Long
        Dim currFileOffset As Integer, currFileOffset2 As Integer
        Dim cpystringOffset As Integer, thisStringLength As Integer
        Dim thisString As String
        Dim thisStringBytes() As Byte
        Dim nameCount As Integer
        Dim eachString() As String
        Dim i As Integer

        ' 2^16 * 2^0 is 65536; this working size is cut down to the exact length after all strings
        ' have been copied.
        fileSize = CInt(2 ^ 16 * 2 ^ 0) 'max limit, we'll resize

        ReDim nameBytes(0 To fileSize - 1)

        ' The name count is fixed at 8, which matches the eight entries in eachString below and
        ' the name IDs 0..7.
        nameCount = 8

        'initialize
        'count
        TTF_4BytesFromLONG(nameCount, 0, 0, byte0, byte1)
        nameBytes(2) = byte0
        nameBytes(3) = byte1

        'the offset for pointing to actual string area
        currFileOffset2 = 6 + (nameCount * 12)
        ' The storage offset is 102, the first byte after the eight 12-byte records; the string
        ' offsets stored in the records are relative to it.
        TTF_4BytesFromLONG(currFileOffset2, 0, 0, byte0, byte1)
        nameBytes(4) = byte0
        nameBytes(5) = byte1

        'initialize
        currFileOffset = 6
        cpystringOffset = 0
        thisStringLength = 0

        thisString = ""
        ReDim thisStringBytes(0 To 0)

        ' The order of this array sets each name ID, because the record loop writes the array
        ' index as the nameID.
        ReDim eachString(0 To nameCount - 1)
        eachString(0) = nameCopyright
        eachString(1) = nameFamily
        eachString(2) = nameSubFamily
        eachString(3) = nameUniqueName
        eachString(4) = nameFullName
        ' With "#0.0#" the version keeps one or two decimals, so 2 gives "2.0", 1.5 gives "1.5"
        ' and 1.234 gives "1.23".
        eachString(5) = Format$(nameVersion, "#0.0#")
        eachString(6) = namePostScriptName
        eachString(7) = nameTradeMark

        'the header part
        For i = 0 To nameCount - 1

            thisString = eachString(i) 'the name string
            ' Each character becomes two bytes, so the byte length is always twice the character
            ' count, and an empty string gives zero bytes.
            thisStringBytes = ArrayB_GetUnicodeBytes(thisString)

            'bytes 0-1 platformID    = 3 (microsoft)
            'bytes 2-3 encodingID    = 1 (unicode)
            'bytes 4-5 languageID    = 1033 (english us)
            'bytes 6-7 nameID        = string index
            nameBytes(currFileOffset + 0) = 0
            ' The platform and encoding IDs are written as 16-bit big-endian values, 3 and 1.
            nameBytes(currFileOffset + 1) = 3
            nameBytes(currFileOffset + 2) = 0
            nameBytes(currFileOffset + 3) = 1

            ' Bytes 4 and 9 form 0x0409, which is 1033.
            nameBytes(currFileOffset + 4) = 4
            nameBytes(currFileOffset + 5) = 9
            nameBytes(currFileOffset + 6) = 0
            ' The loop index is assigned directly to the low byte, which works because i stays
            ' between 0 and 7.
            nameBytes(currFileOffset + 7) = i

            'string length and offset
            thisStringLength = thisStringBytes.Length
            ' The length field counts bytes, not characters. For example, "Ab" gives a length of
            ' 4.
            TTF_4BytesFromLONG(thisStringLength, 0, 0, byte0, byte1)
            nameBytes(currFileOffset + 8) = byte0
            nameBytes(currFileOffset + 9) = byte1

            ' Each string's offset is the running total of the earlier byte lengths: with "Ab"
            ' first, the second string starts at offset 4.
            TTF_4BytesFromLONG(cpystringOffset, 0, 0, byte0, byte1)
            nameBytes(currFileOffset + 10) = byte0
            nameBytes(currFileOffset + 11) = byte1

            ' Moves to the next record; the string itself is copied at the storage offset plus its
            ' relative offset.
            currFileOffset = currFileOffset + 12
            'copy the string
            Array.Copy(thisStringBytes, 0, nameBytes, currFileOffset2 + cpystringOffset, thisStringBytes.Length)

            'for next loop
            cpystringOffset = cpystringOffset + thisStringLength
        Next

        ' Trims the array to the header plus all string bytes, dropping the unused part of the
        ' 65536-byte buffer.
        ReDim Preserve nameBytes(0 To currFileOffset2 + cpystringOffset - 1)

    End Sub

    ''' <summary>
    ''' Walks the name records and fills each output from the first record with a matching name ID
    ''' whose decoded string is non-empty; later records with the same ID are ignored. Records or
    ''' strings that would run past the end of the array are skipped, and every output starts as ""
    ''' so that missing IDs come back empty.
    ''' </summary>
    Public Sub TTF_GetNAMEinfo(ByRef nameBytes() As Byte, ByRef nameCopyright As String, ByRef nameFamily As String, ByRef nameSubFamily As String, ByRef nameUniqueName As String, ByRef nameFullName As String, ByRef nameVersion As String, ByRef namePostScriptName As String, ByRef nameTradeMark As String)
        Dim thisString As String = ""
        Dim thisStringBytes() As Byte = {0}
        Dim i As Integer, eachStringBytes() As Byte
        Dim nameCount As Integer, cpystringOffset As Long, thisStringOffset As Long
        Dim platformID As Integer, encodingID As Integer, languageID As Integer
        Dim nameID As Integer, nameStrLength As Integer
        'initialize
        nameCopyright = ""
        nameFamily = ""
        nameSubFamily = ""
        nameUniqueName = ""
        nameFullName = ""
        nameVersion = ""
        namePostScriptName = ""
        nameTradeMark = ""

        ' Six bytes hold the format, count and storage offset; with less than that, or with no
        ' array, all outputs stay empty.
        If nameBytes Is Nothing OrElse nameBytes.Length < 6 Then Exit Sub

        'get the number of names
        nameCount = TTF_4BytesToINT(0, 0, nameBytes(2), nameBytes(3), 0)
        ' String offsets in the records are relative to this storage offset, so both are added
        ' together when the string is copied.
        cpystringOffset = TTF_4BytesToINT(0, 0, nameBytes(4), nameBytes(5), 0)

        'eg: [platformID 3][encodingID 1][languageID 2057]
        '[nameID 10][strLength 33][curveOffset 554]
        For i = 0 To nameCount - 1
            ' The loop stops at the first record that would not fit completely, even if nameCount
            ' claims more records.
            If CLng(i) * 12 + 6 + 12 > nameBytes.Length Then Exit For
            eachStringBytes = New Byte(0 To 11) {}
            ' Each record is copied into its own 12-byte buffer at 6 + i * 12 and then decoded as
            ' six 16-bit big-endian fields.
            Array.Copy(nameBytes, i * 12 + 6, eachStringBytes, 0, eachStringBytes.Length)

            platformID = TTF_4BytesToINT(0, 0, eachStringBytes(0), eachStringBytes(1), 0)
            encodingID = TTF_4BytesToINT(0, 0, eachStringBytes(2), eachStringBytes(3), 0)
            languageID = TTF_4BytesToINT(0, 0, eachStringBytes(4), eachStringBytes(5), 0)
            nameID = TTF_4BytesToINT(0, 0, eachStringBytes(6), eachStringBytes(7), 0)
            nameStrLength = TTF_4BytesToINT(0, 0, eachStringBytes(8), eachStringBytes(9), 0)
            thisStringOffset = TTF_4BytesToINT(0, 0, eachStringBytes(10), eachStringBytes(11), 0)

            If nameStrLength > 0 Then
                ' Continue For skips only this record; its string would extend past the end of the
                ' table.
                If thisStringOffset + cpystringOffset + nameStrLength > nameBytes.Length Then Continue For
                thisStringBytes = New Byte(0 To nameStrLength - 1) {}
                Array.Copy(nameBytes, thisStringOffset + cpystringOffset, thisStringBytes, 0, thisStringBytes.Length)

                ' Only Microsoft platform records with encoding 1 are decoded as UTF-16 pairs;
                ' every other combination maps each byte to one character.
                If platformID = TTF_PlatformID_Microsoft Then
                    If encodingID = 1 Then
                        thisString = ArrayB_GetUnicodeString(thisStringBytes, 0, nameStrLength)
                    Else
                        thisString = ArrayB_GetString(thisStringBytes, 0, nameStrLength)
                    End If
                Else
                    thisString = ArrayB_GetString(thisStringBytes, 0, nameStrLength)
                End If
            End If
            ' Removes embedded null characters, so byte-per-character decoding of UTF-16 data does
            ' not leave zero characters between letters.
            thisString = Replace(thisString, vbNullChar, "")

            ' The "" test on each output gives first-wins behaviour, so a table with several
            ' languages keeps the first non-empty record for each ID.
            Select Case nameID
                Case TTF_NameID_Copyright
                    If nameCopyright = "" Then nameCopyright = thisString
                Case TTF_NameID_FontFamily
                    If nameFamily = "" Then nameFamily = thisString
                Case TTF_NameID_FontSubFamily
                    If nameSubFamily = "" Then nameSubFamily = thisString
                Case TTF_NameID_FontUniqueID
                    If nameUniqueName = "" Then nameUniqueName = thisString
                Case TTF_NameID_FontFullName
                    If nameFullName = "" Then nameFullName = thisString
                Case TTF_NameID_FontVersion
                    If nameVersion = "" Then nameVersion = thisString
                Case TTF_NameID_PostScriptName
                    If namePostScriptName = "" Then namePostScriptName = thisString
                Case TTF_NameID_Trademark
                    If nameTradeMark = "" Then nameTradeMark = thisString
                Case Else
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Converts strLength bytes starting at strStartPos into one character each with Chr. If the
    ''' range runs past the end of the array, the error handler returns only the characters filled
    ''' before that point. For example, asking for 5 bytes when 3 remain gives a 3-character string.
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String

        Dim strCount As Integer, i As Integer

        If strLength < 1 Then
            ArrayB_GetString = ""
            Exit Function
        End If

        ' The result is pre-filled with null characters so that Mid$ can overwrite each position
        ' in place.
        ArrayB_GetString = New String(Chr(0), strLength)
        On Error GoTo byteErr

        strCount = strLength
        For i = 1 To strCount
            ' Position i of the string takes the byte at strStartPos + i - 1; an out-of-range
            ' index raises the error that jumps to byteErr.
            Mid$(ArrayB_GetString, i, 1) = Chr(byteArray(strStartPos + i - 1))
        Next

        Exit Function

byteErr:
        ' i is the position that failed, so Left$ keeps the i - 1 positions that were already
        ' written.
        If i > 1 Then
            ArrayB_GetString = Left$(ArrayB_GetString, i - 1)
        Else
            ArrayB_GetString = ""
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Encodes each UTF-16 code unit of the string as two bytes, high byte first. The result is
    ''' always exactly twice the string length, and an empty string gives an empty array.
    ''' </summary>
    Private Function ArrayB_GetUnicodeBytes(ByVal inpString As String) As Byte()

        Dim strLength As Integer, i As Integer, charStr As Integer
        Dim arrayIdx As Integer
        Dim retBytes() As Byte

        strLength = inpString.Length
        ' The bound 0 To -1 for an empty string produces a zero-length array, which is what lets
        ' the name builder store a length of 0.
        ReDim retBytes(0 To (strLength * 2) - 1)

        arrayIdx = 0

        For i = 0 To strLength - 1
            charStr = AscW(inpString(i))

            ' AscW gives the 16-bit code unit, and the last two output arguments receive its high
            ' and low bytes.
            TTF_4BytesFromLONG(charStr, 0, 0, retBytes(arrayIdx), retBytes(arrayIdx + 1))
            'increment
            arrayIdx = arrayIdx + 2
        Next

        Return retBytes

    End Function

    ''' <summary>
    ''' Reads consecutive length-prefixed strings, each made of one length byte followed by that
    ''' many bytes, from byteStartIdx to the end of the array. For example, the bytes 2,'a','b',0
    ''' give "ab" followed by "". A length that overruns the array yields a truncated final string
    ''' through ArrayB_GetString.
    ''' </summary>
    Private Sub ArrayB_PascalStringsToStringArray(ByRef byteArray() As Byte, ByVal byteStartIdx As Integer, ByRef retStrArray() As String)

        Dim byteIdx As Integer, strLength As Integer
        Dim strIdx As Integer

        byteIdx = byteStartIdx
        strLength = 0
        strIdx = 0

        ' Each string takes at least its length byte, so the byte count is an upper bound on the
        ' number of strings; the array is trimmed after the loop.
        ReDim retStrArray(0 To byteArray.Length - 1)

        Do
            If byteIdx > byteArray.Length - 1 Then
                Exit Do
            End If

            ' The length byte ranges from 0 to 255, and a zero length gives an empty string
            ' without consuming any text bytes.
            strLength = byteArray(byteIdx)
            byteIdx = byteIdx + 1

            retStrArray(strIdx) = ArrayB_GetString(byteArray, byteIdx, strLength)
            byteIdx = byteIdx + strLength
            strIdx = strIdx + 1
        Loop

        ' When no strings are read, strIdx is 0 and the bound 0 To -1 leaves an empty array.
        ReDim Preserve retStrArray(0 To strIdx - 1)
    End Sub
    ''' <summary>
    ''' Decodes strLength bytes as big-endian UTF-16 code units, two bytes per character, and
    ''' appends each one with ChrW. If the byte range runs past the end of the array, the error
    ''' handler returns a shortened result.
    ''' </summary>
    Private Function ArrayB_GetUnicodeString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String

        Dim i As Integer, charStr As Integer

        If strLength < 1 Then
            Return ""
        End If

        ArrayB_GetUnicodeString = ""
        On Error GoTo byteErr

        ' The loop steps by 2 from strStartPos, so a byte length of 6 produces 3 characters.
        For i = strStartPos To strStartPos + strLength - 1 Step 2
            ' The high byte comes first, and the pair is combined into an unsigned 16-bit code
            ' unit.
            charStr = TTF_4BytesToINT(0, 0, byteArray(i), byteArray(i + 1), 0)
            ArrayB_GetUnicodeString = ArrayB_GetUnicodeString & ChrW(charStr)
        Next

        Exit Function

byteErr:
        If i > 1 Then
            ArrayB_GetUnicodeString = Left$(ArrayB_GetUnicodeString, i - 1)
        Else
            ArrayB_GetUnicodeString = ""
        End If

        Exit Function

    End Function
#End Region

#Region "TTF CVT table"
    ''' <summary>
    ''' Decodes the control value table as consecutive 16-bit big-endian values and sets
    ''' cvtValueCount to half the byte length. If the array is missing, holds fewer than 2 bytes or
    ''' has an odd byte count, the sub returns without touching either output.
    ''' </summary>
    Public Sub TTF_GetCVTinfo(ByRef cvtBytes() As Byte, ByRef cvtValues_Funits() As Integer, ByRef cvtValueCount As Integer)
        Dim i As Integer, lowerIdx As Integer, upperIdx As Integer
        upperIdx = -1
        'check first for mistake
        On Error Resume Next
        ' UBound fails on an array that was never allocated; with errors ignored, upperIdx keeps
        ' -1 and the check below exits.
        upperIdx = UBound(cvtBytes)
        On Error GoTo 0
        ' An odd upper bound means an even byte count, since the array starts at 0; for example, 6
        ' bytes give an upper bound of 5 and 3 values.
        If upperIdx < 1 Or upperIdx Mod 2 <> 1 Then Exit Sub
        lowerIdx = LBound(cvtBytes)
        ' Integer division by 2 gives the number of 2-byte values, and the output array is
        ' reallocated to exactly that size.
        cvtValueCount = (upperIdx - lowerIdx + 1) \ 2
        'resize the array
        ReDim cvtValues_Funits(0 To cvtValueCount - 1)

        'each value is a short interpreted as signed, and has the same resolution
        'as the glyf y-coordinates
        'values can be positive or negative
        For i = 0 To cvtValueCount - 1
            ' Value i is read from bytes 2i and 2i+1; the last argument requests the signed 16-bit
            ' interpretation.
            cvtValues_Funits(i) = TTF_4BytesToINT(0, 0, cvtBytes(i * 2 + 0), cvtBytes(i * 2 + 1), 16)
        Next
    End Sub

#End Region

#Region "TTF OS2 table"
    ''' <summary>
    ''' Builds an 86-byte version 1 OS/2 table. The embedding flag comes from the two booleans, and
    ''' the metrics, family class, panose, Unicode ranges, vendor ID, character range, ascender and
    ''' descender values, and code page ranges are placed at fixed offsets. Bytes 62-63 are never
    ''' written and stay zero. os2Panose10bytes needs at least 10 bytes and os2VendorID at least 4
    ''' characters.
    ''' </summary>
    Public Sub TTF_BuildTable_OS2(ByRef os2Bytes() As Byte,
                                    ByVal os2AvgCharWidth As Integer,
                                    ByVal os2WeightClass As Integer,
                                    ByVal os2WidthClass As Integer,
                                    ByVal os2embedAllowPrint As Boolean,
                                    ByVal os2embedAllowEdit As Boolean,
                                    ByVal os2SubscriptXsize As Integer,
                                    ByVal os2SubscriptYsize As Integer,
                                    ByVal os2SubscriptXoffset As Integer,
                                    ByVal os2SubscriptYoffset As Integer,
                                    ByVal os2SuperscriptXsize As Integer,
                                    ByVal os2SuperscriptYsize As Integer,
                                    ByVal os2SuperscriptXoffset As Integer,
                                    ByVal os2SuperscriptYoffset As Integer,
                                    ByVal os2StrikeWidth As Integer,
                                    ByVal os2StrikeYoffset As Integer,
                                    ByVal os2FamilyClass As Byte,
                                    ByVal os2FamilySubClass As Byte,
                                    ByVal os2Panose10bytes() As Byte,
                                    ByVal os2VendorID As String,
                                    ByVal os2UnicodeFirstChar As Integer,
                                    ByVal os2UnicodeLastChar As Integer,
                                    ByVal os2TypographicAscender As Integer,
                                    ByVal os2TypographicDescender As Integer,
                                    ByVal os2TypographicLineGap As Integer,
                                    ByVal os2WindowsAscender As Integer,
                                    ByVal os2WindowsDescender As Integer,
                                    ByRef os2UnicodeRanges() As Boolean,
                                    ByRef os2CodepageRanges() As Boolean)

        'US code page ranges based on cp 1252

        Dim os2FSselection As Integer  'see values from book page 133
        Dim fileSize As Integer
        Dim i As Integer
        Dim ufByteWeb() As Byte
        Dim cpByteWeb() As Byte

        ' Neither permission gives 2, print only gives 4, and edit gives 8 whatever the print flag
        ' is.
        If Not (os2embedAllowEdit) And Not (os2embedAllowPrint) Then
            os2FSselection = &H2
        ElseIf os2embedAllowPrint And Not os2embedAllowEdit Then
            os2FSselection = &H4
        ElseIf os2embedAllowEdit Then
            os2FSselection = &H8
        Else
            os2FSselection = 0
        End If

        'initialize
        fileSize = 86
        ' Plain ReDim replaces the caller's array, so every byte not written below is zero.
        ReDim os2Bytes(0 To fileSize - 1)

        'version
        os2Bytes(0) = 0 : os2Bytes(1) = 1     'version

        'average width
        TTF_4BytesFromLONG(os2AvgCharWidth, 0, 0, os2Bytes(2), os2Bytes(3))
        'weight class
        TTF_4BytesFromLONG(os2WeightClass, 0, 0, os2Bytes(4), os2Bytes(5))
        'width class
        TTF_4BytesFromLONG(os2WidthClass, 0, 0, os2Bytes(6), os2Bytes(7))
        'type
        TTF_4BytesFromLONG(os2FSselection, 0, 0, os2Bytes(8), os2Bytes(9))

        'subscript values
        TTF_4BytesFromLONG(os2SubscriptXsize, 0, 0, os2Bytes(10), os2Bytes(11))
        TTF_4BytesFromLONG(os2SubscriptYsize, 0, 0, os2Bytes(12), os2Bytes(13))
        TTF_4BytesFromLONG(os2SubscriptXoffset, 0, 0, os2Bytes(14), os2Bytes(15))
        TTF_4BytesFromLONG(os2SubscriptYoffset, 0, 0, os2Bytes(16), os2Bytes(17))
        'superscript values
        TTF_4BytesFromLONG(os2SuperscriptXsize, 0, 0, os2Bytes(18), os2Bytes(19))
        TTF_4BytesFromLONG(os2SuperscriptYsize, 0, 0, os2Bytes(20), os2Bytes(21))
        TTF_4BytesFromLONG(os2SuperscriptXoffset, 0, 0, os2Bytes(22), os2Bytes(23))
        TTF_4BytesFromLONG(os2SuperscriptYoffset, 0, 0, os2Bytes(24), os2Bytes(25))
        'strike values
        TTF_4BytesFromLONG(os2StrikeWidth, 0, 0, os2Bytes(26), os2Bytes(27))
        TTF_4BytesFromLONG(os2StrikeYoffset, 0, 0, os2Bytes(28), os2Bytes(29))

        'font family class and subclass
        os2Bytes(30) = os2FamilyClass
        os2Bytes(31) = os2FamilySubClass

        'panose 10 bytes
        Array.Copy(os2Panose10bytes, 0, os2Bytes, 32, 10)

        'unicode ranges, bytes 42 to 57
        ReDim cpByteWeb(0 To 16 - 1)
        ' The Unicode range booleans are packed into 16 bytes, which fill bytes 42 to 57.
        TTF_BoolArray_ToBytes(os2UnicodeRanges, cpByteWeb)
        Array.Copy(cpByteWeb, 0, os2Bytes, 42, cpByteWeb.Length)

        'vendor id, bytes 58 59 60 61
        For i = 0 To 3
            ' Each of the first four characters of the vendor ID is stored as one byte using Asc;
            ' any characters beyond the fourth are ignored.
            os2Bytes(58 + i) = Asc(os2VendorID(i))
        Next

        'file offsets for unicode range or code page range
        'have been hard-corded based on the values used in LiberationSans.ttf
        'refer notes file for original values

        'because the original table LiberationSans.ttf, os2 table extensions
        'are present, the following values are available for assignment
        TTF_4BytesFromLONG(os2UnicodeFirstChar, 0, 0, os2Bytes(64), os2Bytes(65))
        ' The first and last character codes are truncated to 16 bits, so values above 65535 keep
        ' only their low bits.
        TTF_4BytesFromLONG(os2UnicodeLastChar, 0, 0, os2Bytes(66), os2Bytes(67))
        'TypographicAscender and descender
        TTF_4BytesFromLONG(os2TypographicAscender, 0, 0, os2Bytes(68), os2Bytes(69))
        TTF_4BytesFromLONG(os2TypographicDescender, 0, 0, os2Bytes(70), os2Bytes(71))
        TTF_4BytesFromLONG(os2TypographicLineGap, 0, 0, os2Bytes(72), os2Bytes(73))
        'Windows Ascender and descender
        TTF_4BytesFromLONG(os2WindowsAscender, 0, 0, os2Bytes(74), os2Bytes(75))
        TTF_4BytesFromLONG(os2WindowsDescender, 0, 0, os2Bytes(76), os2Bytes(77))
        'windows code page range bytes 78 to 85
        ReDim ufByteWeb(0 To 8 - 1)
        ' The code page booleans are packed into 8 bytes, which fill bytes 78 to 85, the end of
        ' the 86-byte table.
        TTF_BoolArray_ToBytes(os2CodepageRanges, ufByteWeb)
        Array.Copy(ufByteWeb, 0, os2Bytes, 78, ufByteWeb.Length)
    End Sub
#End Region

End Module
