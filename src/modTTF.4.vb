Option Strict Off
Option Explicit On

Partial Module modTTF

#Region "TTF flags"

#End Region

#Region "TTF build functions"

    Public Sub TTF_GetOS2info(ByRef os2Bytes() As Byte, ByRef os2TableVersion As Integer, _
                              ByRef os2AvgCharWidth As Integer, ByRef os2WeightClass As Integer, ByRef os2WidthClass As Integer, _
                              ByRef os2embedAllowPrint As Boolean, ByRef os2embedAllowEdit As Boolean, _
                              ByRef os2SubscriptXsize As Integer, ByRef os2SubscriptYsize As Integer, ByRef os2SubscriptXoffset As Integer, ByRef os2SubscriptYoffset As Integer, _
                              ByRef os2SuperscriptXsize As Integer, ByRef os2SuperscriptYsize As Integer, ByRef os2SuperscriptXoffset As Integer, ByRef os2SuperscriptYoffset As Integer, _
                              ByRef os2StrikeWidth As Integer, ByRef os2StrikeYoffset As Integer, ByRef os2FamilyClass As Byte, ByRef os2FamilySubClass As Byte, _
                              ByRef os2Panose10bytes() As Byte, ByRef os2VendorID As String, _
                              ByRef os2UnicodeFirstChar As Integer, ByRef os2UnicodeLastChar As Integer, _
                              ByRef os2TypographicAscender As Integer, ByRef os2TypographicDescender As Integer, ByRef os2TypographicLineGap As Integer, ByRef os2WindowsAscender As Integer, ByRef os2WindowsDescender As Integer, _
                              ByRef os2UnicodeRanges() As Boolean, ByRef os2CodepageRanges() As Boolean)

        'let's retrieve that information from the binary bytes
        '(note that the Length of this table may vary - see the ttf spec.)

        os2Panose10bytes = New Byte(9) {}

        Dim i As Integer, j As Integer
        os2TableVersion = TTF_4BytesToINT(0, 0, os2Bytes(0), os2Bytes(1), 0)
        os2AvgCharWidth = TTF_4BytesToINT(0, 0, os2Bytes(2), os2Bytes(3), 16)
        os2WeightClass = TTF_4BytesToINT(0, 0, os2Bytes(4), os2Bytes(5), 0)
        os2WidthClass = TTF_4BytesToINT(0, 0, os2Bytes(6), os2Bytes(7), 0)

        Dim tmpWord As Integer
        os2embedAllowPrint = True
        os2embedAllowEdit = True
        tmpWord = TTF_4BytesToINT(0, 0, os2Bytes(8), os2Bytes(9), 0)
        '0x0004 Restricted License embedding: no embedding of any kind is permitted.
        If (tmpWord Mod 4 <> 0) Then
            os2embedAllowPrint = False
            os2embedAllowEdit = False
            tmpWord = tmpWord - (tmpWord Mod 4)
        End If
        '0x0008 Preview & Print embedding: The font may be embedded, and temporarily loaded on the remote system. Documents containing Preview & Print fonts must be opened "read-only." No edits can be applied to the document.
        If (tmpWord Mod 8 <> 0) Then
            os2embedAllowPrint = True
            os2embedAllowEdit = False
            tmpWord = tmpWord - (tmpWord Mod 8)
        End If
        '0x0010 Editable embedding: The font may be embedded, and temporarily loaded on the remote system. Documents containing Editable fonts may be opened for reading, editing is permitted, and changes may be saved.
        If (tmpWord Mod 16 <> 0) Then
            os2embedAllowPrint = True
            os2embedAllowEdit = True
        End If

        os2SubscriptXsize = TTF_4BytesToINT(0, 0, os2Bytes(10), os2Bytes(11), 16)
        os2SubscriptYsize = TTF_4BytesToINT(0, 0, os2Bytes(12), os2Bytes(13), 16)
        os2SubscriptXoffset = TTF_4BytesToINT(0, 0, os2Bytes(14), os2Bytes(15), 16)
        os2SubscriptYoffset = TTF_4BytesToINT(0, 0, os2Bytes(16), os2Bytes(17), 16)
        os2SuperscriptXsize = TTF_4BytesToINT(0, 0, os2Bytes(18), os2Bytes(19), 16)
        os2SuperscriptYsize = TTF_4BytesToINT(0, 0, os2Bytes(20), os2Bytes(21), 16)
        os2SuperscriptXoffset = TTF_4BytesToINT(0, 0, os2Bytes(22), os2Bytes(23), 16)
        os2SuperscriptYoffset = TTF_4BytesToINT(0, 0, os2Bytes(24), os2Bytes(25), 16)
        os2StrikeWidth = TTF_4BytesToINT(0, 0, os2Bytes(26), os2Bytes(27), 16)
        os2StrikeYoffset = TTF_4BytesToINT(0, 0, os2Bytes(28), os2Bytes(29), 16)
        os2FamilyClass = os2Bytes(30)
        os2FamilySubClass = os2Bytes(31)

        For i = 0 To 9
            os2Panose10bytes(i) = os2Bytes(32 + i)
        Next i

        Dim u1 As UInteger
        Dim aryBooleans1(0) As Boolean
        u1 = TTF_4BytesToUINT(os2Bytes(42), os2Bytes(43), os2Bytes(44), os2Bytes(45))
        TTF_BoolArray_FromUINT(u1, aryBooleans1)

        Dim u2 As UInteger
        Dim aryBooleans2(0) As Boolean
        u2 = TTF_4BytesToUINT(os2Bytes(46), os2Bytes(47), os2Bytes(48), os2Bytes(49))
        TTF_BoolArray_FromUINT(u2, aryBooleans2)

        Dim u3 As UInteger
        Dim aryBooleans3(0) As Boolean
        u3 = TTF_4BytesToUINT(os2Bytes(50), os2Bytes(51), os2Bytes(52), os2Bytes(53))
        TTF_BoolArray_FromUINT(u3, aryBooleans3)

        Dim u4 As UInteger
        Dim aryBooleans4(0) As Boolean
        u4 = TTF_4BytesToUINT(os2Bytes(54), os2Bytes(55), os2Bytes(56), os2Bytes(57))
        TTF_BoolArray_FromUINT(u4, aryBooleans4)

        ReDim os2UnicodeRanges(127)
        Array.Copy(aryBooleans1, 0, os2UnicodeRanges, 0, aryBooleans1.Length)
        Array.Copy(aryBooleans2, 0, os2UnicodeRanges, 32, aryBooleans2.Length)
        Array.Copy(aryBooleans3, 0, os2UnicodeRanges, 64, aryBooleans3.Length)
        Array.Copy(aryBooleans4, 0, os2UnicodeRanges, 96, aryBooleans4.Length)

        For i = 58 To 61
            os2VendorID = os2VendorID & Chr(os2Bytes(i))
        Next i
        os2VendorID = Trim(Replace(os2VendorID, Chr(0), Chr(32)))

        os2UnicodeFirstChar = TTF_4BytesToINT(0, 0, os2Bytes(64), os2Bytes(65), 0)
        os2UnicodeLastChar = TTF_4BytesToINT(0, 0, os2Bytes(66), os2Bytes(67), 0)

        If (UBound(os2Bytes) + 1) < 70 Then Exit Sub
        '----------------------------------------------------------------------------------

        os2TypographicAscender = TTF_4BytesToINT(0, 0, os2Bytes(68), os2Bytes(69), 0)
        os2TypographicDescender = TTF_4BytesToINT(0, 0, os2Bytes(70), os2Bytes(71), 16)
        os2TypographicLineGap = TTF_4BytesToINT(0, 0, os2Bytes(72), os2Bytes(73), 0)
        os2WindowsAscender = TTF_4BytesToINT(0, 0, os2Bytes(74), os2Bytes(75), 0)
        os2WindowsDescender = TTF_4BytesToINT(0, 0, os2Bytes(76), os2Bytes(77), 0)

        If (UBound(os2Bytes) + 1) < 79 Then Exit Sub
        '----------------------------------------------------------------------------------

        Dim u_1 As UInteger
        Dim aryBooleans_1(0) As Boolean
        u_1 = TTF_4BytesToUINT(os2Bytes(78), os2Bytes(79), os2Bytes(80), os2Bytes(81))
        TTF_BoolArray_FromUINT(u_1, aryBooleans_1)

        Dim u_2 As UInteger
        Dim aryBooleans_2(0) As Boolean
        u_2 = TTF_4BytesToUINT(os2Bytes(82), os2Bytes(83), os2Bytes(84), os2Bytes(85))
        TTF_BoolArray_FromUINT(u_2, aryBooleans_2)

        ReDim os2CodepageRanges(63)
        Array.Copy(aryBooleans_1, 0, os2CodepageRanges, 0, aryBooleans_1.Length)
        Array.Copy(aryBooleans_2, 0, os2CodepageRanges, 32, aryBooleans_2.Length)

    End Sub

    Public Sub TTF_GetEBLCinfo(ByRef eblcBytes() As Byte, ByRef eblcTableVersion As Double, ByRef eblcSizeTables() As TTF_bitmapSizeTable, ByRef eblcNumSizeTables As Integer)
        'let's retrieve that information from the binary bytes

        Dim tmp1 As Integer, tmp2 As Integer, tmp3 As Integer, tmp4 As Integer

        tmp1 = TTF_4BytesToINT(0, 0, eblcBytes(0), eblcBytes(1), 0)
        tmp2 = TTF_4BytesToINT(0, 0, eblcBytes(2), eblcBytes(3), 0)
        eblcTableVersion = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        eblcNumSizeTables = TTF_4BytesToINT(eblcBytes(4), eblcBytes(5), eblcBytes(6), eblcBytes(7), 0)

        Dim sizeofBitmapSizeTable As Integer
        sizeofBitmapSizeTable = Runtime.InteropServices.Marshal.SizeOf(New TTF_bitmapSizeTable)
        Dim sizeofIndexSubHeader As Integer
        sizeofIndexSubHeader = Runtime.InteropServices.Marshal.SizeOf(New TTF_IndexSubHeader)

        'the number of size tables cannot exceed what the table bytes can hold
        Dim maxSizeTables As Integer = Math.Max(0, (eblcBytes.Length - 8) \ sizeofBitmapSizeTable)
        If eblcNumSizeTables < 0 OrElse eblcNumSizeTables > maxSizeTables Then eblcNumSizeTables = maxSizeTables

        Dim currOffset As Integer : currOffset = 8
        ReDim eblcSizeTables(eblcNumSizeTables - 1)
        Dim i As Integer
        'an array of Byte to hold the bytes of one size table
        Dim byteArr(0 To sizeofBitmapSizeTable - 1) As Byte

        For i = 0 To eblcNumSizeTables - 1 Step 1
            Array.Copy(eblcBytes, currOffset, byteArr, 0, byteArr.Length)
            eblcSizeTables(i) = TTFmarshal_BITMAPSIZETABLE_FromBytes(byteArr)

            Dim SubOffset As UInteger = eblcSizeTables(i).indexSubTblArrayOffset
            Dim numOfSubs As Integer = eblcSizeTables(i).numberOfIndexSubTables
            Dim sizeofIndexSubTableArray As Integer = Runtime.InteropServices.Marshal.SizeOf(New TTF_IndexSubTableArray)

            Dim j As Integer
            For j = 0 To numOfSubs - 1
                Dim indexSubTableArrayBytes(0 To sizeofIndexSubTableArray - 1) As Byte
                System.Array.Copy(eblcBytes, SubOffset, indexSubTableArrayBytes, 0, indexSubTableArrayBytes.Length)
                Dim localtTTF_IndexSubTableArray As TTF_IndexSubTableArray = TTFmarshal_INDEXSUBTABLEARRAY_FromBytes(indexSubTableArrayBytes)
                Dim actualOffsetForSub As Integer = SubOffset + localtTTF_IndexSubTableArray.AdditionalOffsetToIdxSubtable
                Dim SizeofSNM As Integer = TTFmarshal_GetSizeOfIndexSubTable(localtTTF_IndexSubTableArray.FirstGlyphIndex, localtTTF_IndexSubTableArray.LastGlyphIndex, eblcBytes, actualOffsetForSub)
            Next

            currOffset += sizeofBitmapSizeTable
        Next

    End Sub
    Public Sub TTF_GetEBSCinfo(ByRef ebscBytes() As Byte, ByRef ebscTableVersion As Double, ByRef ebscScaleTables() As TTF_bitmapScaleTable, ByRef ebscNumScaleTables As Integer)
        Dim tmp1 As Integer, tmp2 As Integer

        tmp1 = TTF_4BytesToINT(0, 0, ebscBytes(0), ebscBytes(1), 0)
        tmp2 = TTF_4BytesToINT(0, 0, ebscBytes(2), ebscBytes(3), 0)
        ebscTableVersion = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        ebscNumScaleTables = TTF_4BytesToINT(ebscBytes(4), ebscBytes(5), ebscBytes(6), ebscBytes(7), 0)

        Dim sizeofBitmapScaleTable As Integer
        sizeofBitmapScaleTable = Runtime.InteropServices.Marshal.SizeOf(New TTF_bitmapScaleTable)

        'the number of scale tables cannot exceed what the table bytes can hold
        Dim maxScaleTables As Integer = Math.Max(0, (ebscBytes.Length - 8) \ sizeofBitmapScaleTable)
        If ebscNumScaleTables < 0 OrElse ebscNumScaleTables > maxScaleTables Then ebscNumScaleTables = maxScaleTables

        Dim currOffset As Integer : currOffset = 8
        ReDim ebscScaleTables(ebscNumScaleTables - 1)
        Dim i As Integer
        Dim tmpBytes(0 To sizeofBitmapScaleTable - 1) As Byte

        For i = 0 To ebscNumScaleTables - 1 Step 1
            Array.Copy(ebscBytes, currOffset, tmpBytes, 0, tmpBytes.Length)
            ebscScaleTables(i) = TTFmarshal_BITMAPSCALETABLE_FromBytes(tmpBytes)

            currOffset += sizeofBitmapScaleTable
        Next
    End Sub

    Public Sub TTF_BuildTable_HEAD(ByRef headBytes() As Byte, ByVal headFontRevision As Double, ByVal headCreatedDateTime As DateTime, ByVal headModifiedDateTime As DateTime, _
                                   ByVal headBBoxMinWidth_FUnits As Integer, ByVal headBBoxMaxWidth_FUnits As Integer, ByVal headBBoxMinHeight_FUnits As Integer, ByVal headBBoxMaxHeight_FUnits As Integer, _
                                   ByVal headMacStyleBold As Boolean, ByVal headMacStyleItalic As Boolean, ByVal headMinPixelsPerEM As Integer, ByVal headFUnitsPerEM As Integer, _
                                   ByVal headIndextoLocFormat As Integer, ByVal headFileChecksum As UInteger)

        Dim tmpWord As Integer, tmpLong As Integer, tmpByte As Byte, tmpByte2 As Byte
        Dim bytes(3) As Byte

        'let's build the HEAD table binary

        Dim sizeofHEADtable As Integer
        sizeofHEADtable = 54
        ReDim headBytes(0 To sizeofHEADtable - 1)

        'the version of this table; currently 1.0
        '0x00010000 for version 1.0.
        Dim tmpDouble As Double
        tmpDouble = 1
        TTF_DoubleToFIXED_Bytes(tmpDouble, bytes)
        Array.Copy(bytes, 0, headBytes, 0, 4)

        'the revision of the font that's currently in the file. 
        '	When that font file is part of a font family, the value for each member of the family should be different. 
        '	The revision number is used by font vendors.
        '	To prevent any confusion, it should be incremented whenever the font is changed
        TTF_DoubleToFIXED_Bytes(headFontRevision, bytes)
        Array.Copy(bytes, 0, headBytes, 4, 4)

        '0x5F0F3CF5 = 1594834165
        'the magic number; set this value to 0x5F0F3CF5. 
        tmpLong = &H5F0F3CF5
        TTF_4BytesFromLONG(tmpLong, headBytes(12), headBytes(13), headBytes(14), headBytes(15))

        'the design units per em for the font
        tmpByte = 0 : tmpByte2 = 0
        TTF_4BytesFromLONG(headFUnitsPerEM, tmpByte, tmpByte2, headBytes(18), headBytes(19))

        'the seconds since midnight 1 JAN 1904
        TTFdate_DateObject_2_8bytes(headCreatedDateTime, headBytes(20), headBytes(21), headBytes(22), headBytes(23), headBytes(24), headBytes(25), headBytes(26), headBytes(27))
        'seconds since midnight 1 JAN 1904
        TTFdate_DateObject_2_8bytes(headModifiedDateTime, headBytes(28), headBytes(29), headBytes(30), headBytes(31), headBytes(32), headBytes(33), headBytes(34), headBytes(35))


        'min and max bounding box values, covering ALL the glyphs (in the GLYF table).
        '	When fonts are scaled, you can determine the bounding box in pixels=
        '	virtually any tasks that require a bounding box in pixels can be calculated by using the given minimum and maximum bounding boxes in font units (in this table), and the Font Matrix. 
        '	Some characters will not reach the bounding box limits (e.g., punctuation or lower case in many fonts), so their bounding boxes will be smaller than the values indicated in this header.
        tmpByte2 = 0 : tmpByte = 0
        TTF_4BytesFromLONG(headBBoxMinWidth_FUnits, tmpByte2, tmpByte, headBytes(36), headBytes(37))
        tmpByte = 0 : tmpByte2 = 0
        TTF_4BytesFromLONG(headBBoxMinHeight_FUnits, tmpByte, tmpByte2, headBytes(38), headBytes(39))
        tmpByte2 = 0 : tmpByte = 0
        TTF_4BytesFromLONG(headBBoxMaxWidth_FUnits, tmpByte2, tmpByte, headBytes(40), headBytes(41))
        tmpByte = 0 : tmpByte2 = 0
        TTF_4BytesFromLONG(headBBoxMaxHeight_FUnits, tmpByte, tmpByte2, headBytes(42), headBytes(43))


        'Bit number   Meaning
        '0 Bold (if set to 1);
        '1 Italic (if set to 1)
        '2 This used to be called "underline" but that little-used style was moved to the TTO layout table. Actual underline fonts are no longer supported.
        '3 Outline (if set to 1)
        '4 Shadow (if set to 1)
        '5 Condensed (if set to 1)
        '6 Extended (if set to 1)
        '15-7 = Reserved (set to 0).
        tmpWord = 0
        If headMacStyleBold = True Then tmpWord = tmpWord Or 1
        If headMacStyleItalic = True Then tmpWord = tmpWord Or 2
        tmpByte2 = 0 : tmpByte = 0
        TTF_4BytesFromLONG(tmpWord, tmpByte2, tmpByte, headBytes(44), headBytes(45))

        'smallest readable size in pixels (important for text display)
        tmpByte = 0 : tmpByte2 = 0
        TTF_4BytesFromLONG(headMinPixelsPerEM, tmpByte, tmpByte2, headBytes(46), headBytes(47))


        'indexToLocFormat
        '0 for short offsets, 1 for long.
        '	This should be "1" if any, even one, of the locations is beyond "ffff" hex; 
        tmpByte2 = 0 : tmpByte = 0
        TTF_4BytesFromLONG(headIndextoLocFormat, tmpByte2, tmpByte, headBytes(50), headBytes(51))

        '0 always (glyphdataformat) -- reserved

    End Sub

    Public Sub TTF_GetHEADinfo(ByRef headBytes() As Byte, ByRef headTableVersion As Double, ByRef headFontRevision As Double, _
                               ByRef headCreatedDateTime As DateTime, ByRef headModifiedDateTime As DateTime, _
                               ByRef headBBoxMinWidth_FUnits As Integer, ByRef headBBoxMaxWidth_FUnits As Integer, ByRef headBBoxMinHeight_FUnits As Integer, ByRef headBBoxMaxHeight_FUnits As Integer, _
                               ByRef headMacStyleBold As Boolean, ByRef headMacStyleItalic As Boolean, ByRef headMinPixelsPerEM As Integer, ByRef headFUnitsPerEM As Integer, _
                               ByRef headIndextoLocFormat As Integer, ByRef headFileChecksum As UInteger)
        'let's retrieve that information from the binary bytes

        Dim tmp1 As Integer, tmp2 As Integer, tmp3 As Integer, tmp4 As Integer

        tmp1 = TTF_4BytesToINT(0, 0, headBytes(0), headBytes(1), 0)
        tmp2 = TTF_4BytesToINT(0, 0, headBytes(2), headBytes(3), 0)
        headTableVersion = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        tmp3 = TTF_4BytesToINT(0, 0, headBytes(4), headBytes(5), 0)
        tmp4 = TTF_4BytesToINT(0, 0, headBytes(6), headBytes(7), 0)
        headFontRevision = TTF_FIXEDtoDOUBLE(tmp3, tmp4)

        headFileChecksum = TTF_4BytesToUINT(headBytes(8), headBytes(9), headBytes(10), headBytes(11))


        headFUnitsPerEM = TTF_4BytesToINT(0, 0, headBytes(18), headBytes(19), 0)

        Dim i As Integer
        Dim tmp8(0 To 7) As Byte

        For i = 0 To 7
            tmp8(i) = headBytes(20 + i)
        Next i
        headCreatedDateTime = TTFdate_MacDate_2_DateObject(tmp8)
        For i = 0 To 7
            tmp8(i) = headBytes(28 + i)
        Next i
        headModifiedDateTime = TTFdate_MacDate_2_DateObject(tmp8)


        'min and max bounding box values, covering ALL the glyphs (in the GLYF table).
        '	When fonts are scaled, you can determine the bounding box in pixels=
        '	virtually any tasks that require a bounding box in pixels can be calculated by using the given minimum and maximum bounding boxes in font units (in this table), and the Font Matrix. 
        '	Some characters will not reach the bounding box limits (e.g., punctuation or lower case in many fonts), so their bounding boxes will be smaller than the values indicated in this header.
        headBBoxMinWidth_FUnits = TTF_4BytesToINT(0, 0, headBytes(36), headBytes(37), 16)
        headBBoxMinHeight_FUnits = TTF_4BytesToINT(0, 0, headBytes(38), headBytes(39), 16)
        headBBoxMaxWidth_FUnits = TTF_4BytesToINT(0, 0, headBytes(40), headBytes(41), 16)
        headBBoxMaxHeight_FUnits = TTF_4BytesToINT(0, 0, headBytes(42), headBytes(43), 16)

        headMacStyleBold = False
        headMacStyleItalic = False

        'Bit number   Meaning
        '0 Bold (if set to 1);
        '1 Italic (if set to 1)
        '2 This used to be called "underline" but that little-used style was moved to the TTO layout table. Actual underline fonts are no longer supported.
        '3 Outline (if set to 1)
        '4 Shadow (if set to 1)
        '5 Condensed (if set to 1)
        '6 Extended (if set to 1)
        '15-7 = Reserved (set to 0).
        tmp1 = TTF_4BytesToINT(0, 0, headBytes(44), headBytes(45), 0)
        If (tmp1 Mod 2 = 1) Then headMacStyleBold = True : tmp1 = tmp1 - 1
        tmp1 = tmp1 \ 2
        If (tmp1 Mod 2 = 1) Then headMacStyleItalic = True : tmp1 = tmp1 - 1

        'smallest readable size in pixels (important for text display)
        headMinPixelsPerEM = TTF_4BytesToINT(0, 0, headBytes(46), headBytes(47), 0)

        headIndextoLocFormat = TTF_4BytesToINT(0, 0, headBytes(50), headBytes(51), 0)

        '0 always (glyphdataformat) -- reserved

    End Sub

    ''' <summary>
    ''' A head table date (LONGDATETIME) is a big-endian count of seconds since midnight,
    ''' 1 January 1904. A count past the range of Date gives that starting date.
    ''' </summary>
    Private Function TTFdate_MacDate_2_DateObject(ByRef mac8bytes() As Byte) As DateTime
        Dim hostBytes(7) As Byte
        Array.Copy(mac8bytes, hostBytes, 8)
        Array.Reverse(hostBytes)
        Dim macSeconds As UInt64 = TTF_8BytesToUINT64(hostBytes, 0)
        Dim macEpoch As New DateTime(1904, 1, 1, 0, 0, 0)
        If macSeconds > CULng((DateTime.MaxValue - macEpoch).TotalSeconds) Then Return macEpoch
        Return macEpoch.AddSeconds(macSeconds)
    End Function

    Private Sub TTFdate_DateObject_2_8bytes(ByVal dateObj As DateTime, ByRef byte0 As Byte, ByRef byte1 As Byte, ByRef byte2 As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte, ByRef byte6 As Byte, ByRef byte7 As Byte)
        Dim macSeconds As Int64 = CLng(Math.Floor((dateObj - New DateTime(1904, 1, 1, 0, 0, 0)).TotalSeconds))
        Dim hostBytes() As Byte = BitConverter.GetBytes(macSeconds)
        byte0 = hostBytes(7) : byte1 = hostBytes(6) : byte2 = hostBytes(5) : byte3 = hostBytes(4)
        byte4 = hostBytes(3) : byte5 = hostBytes(2) : byte6 = hostBytes(1) : byte7 = hostBytes(0)
    End Sub

    Private Sub TTF_BoolArray_ToBytes(ByRef inpArrayBools() As Boolean, ByRef retBytes() As Byte)
        'length should be a multiple of 32
        Dim i As Integer
        Dim len As Integer : len = UBound(inpArrayBools) + 1
        Dim numBytes As Integer : numBytes = len \ 8
        ReDim retBytes(0 To numBytes - 1)

        Dim bytPart As Integer : bytPart = 0
        'let's get each batch of 4 (32bits)
        For i = 0 To len - 1 Step 32
            Dim boolArray(0 To 31) As Boolean
            Array.Copy(inpArrayBools, i, boolArray, 0, boolArray.Length)
            Dim tmpLong As UInteger
            TTF_BoolArray_ToLong(boolArray, tmpLong)
            Dim test1 As Byte, test2 As Byte, test3 As Byte, test4 As Byte
            TTF_4BytesFromLONG(tmpLong, test1, test2, test3, test4)

            retBytes(bytPart + 0) = test1
            retBytes(bytPart + 1) = test2
            retBytes(bytPart + 2) = test3
            retBytes(bytPart + 3) = test4

            bytPart += 4
        Next
    End Sub
    Private Sub TTF_BoolArray_ToLong(ByRef inpArray32bools() As Boolean, ByRef retLong As UInteger)
        'length should be 32 bools, and so this one returns a ULONG
        Dim i As Integer

        Dim len As Integer : len = 32
        retLong = 0

        Dim tmp As UInteger
        For i = 0 To len - 1
            If inpArray32bools(i) = True Then
                tmp = 2 ^ i
                retLong = retLong Or tmp
            End If
        Next
    End Sub
    Private Sub TTF_BoolArray_FromULONG(ByVal inpLong As ULong, ByRef array64bools() As Boolean)
        Dim i As Integer
        Dim len As Integer : len = 64
        ReDim array64bools(0 To len - 1)

        Dim tmp As ULong
        For i = 0 To len - 1
            tmp = 2 ^ i
            If ((inpLong And tmp) = tmp) Then
                array64bools(i) = True
            Else
                array64bools(i) = False
            End If
        Next
    End Sub
    Private Sub TTF_BoolArray_FromUINT(ByVal inpLong As UInteger, ByRef array32bools() As Boolean)
        Dim i As Integer
        Dim len As Integer : len = 32
        ReDim array32bools(0 To len - 1)

        Dim tmp As UInteger
        For i = 0 To len - 1
            tmp = 2 ^ i
            If ((inpLong And tmp) = tmp) Then
                array32bools(i) = True
            Else
                array32bools(i) = False
            End If
        Next
    End Sub


    Public Sub TTF_BuildTable_POST(ByRef postBytes() As Byte, ByVal postItalicAngle As Double, ByVal postULposition_Funits As Integer, ByVal postULwidth_Funits As Integer, ByVal postFixedPitchFont As Boolean, _
                                   ByVal postVMemMin As Integer, ByVal postVMemMax As Integer, ByVal postVMemMin_Type1 As Integer, ByVal postVMemMax_Type1 As Integer, _
                                   ByRef postCharNames() As String)

        Dim tmp2(0) As Byte

        Dim tmpInt As Integer
        Dim tmpDouble As Double
        Dim tmpUword As UInt16

        Dim i As Integer, j As Integer, k1 As Integer, k2 As Integer

        Dim tmpL1 As Byte, tmpL2 As Byte, tmpL3 As Byte, tmpL4 As Byte
        Dim tmpLo As Byte, tmpHi As Byte

        Dim postTableVersion As Double


        'let's get the size first, by adding up all the different parts
        'the font program (right after the char names) can be any size, and is NOT required
        Dim sizeofPOSTtable As Integer
        sizeofPOSTtable = 34 + (postCharNames.Length * 2) + postCharNames.Length
        For i = 0 To postCharNames.Length - 1
            If IsNothing(postCharNames(i)) Then postCharNames(i) = ""
            sizeofPOSTtable += postCharNames(i).Length
        Next
        ReDim postBytes(0 To sizeofPOSTtable - 1)

        'the version of this table; 2.0
        '0x00020000 for version 2.0.
        postTableVersion = 2
        j = 0
        TTF_DoubleToFIXED_Bytes(postTableVersion, tmp2)
        Array.Copy(tmp2, 0, postBytes, j, 4)
        j += 4

        '2.0 Italic angle in degrees. Used primarily for fonts of scripts that run left to right (e.g. Latin and Cyrillic). Most such fonts are slanted to the right, and have a positive value specifying the number of degrees of slant.
        'Negative values mean that the font is slanted to the left.
        TTF_DoubleToFIXED_Bytes(postItalicAngle, tmp2)
        Array.Copy(tmp2, 0, postBytes, j, tmp2.Length)
        j += 4

        'This is the suggested distance of the top of the underline from the baseline (negative values indicate below baseline). 
        'SINT16;  positive here is upwards, negative below baseline
        '---------------in design units ---------------------
        tmpL3 = 0 : tmpL4 = 0
        TTF_4BytesFromLONG(postULposition_Funits, tmpL3, tmpL4, tmpHi, tmpLo)
        postBytes(j) = tmpHi
        postBytes(j + 1) = tmpLo
        j += 2

        'suggested values for the underline thickness. In general, the underline thickness should match the thickness of the underscore character (U+005F LOW LINE), and should also match the strikeout thickness, which is specified in the OS/2 table.
        tmpL4 = 0 : tmpL3 = 0
        TTF_4BytesFromLONG(postULwidth_Funits, tmpL4, tmpL3, tmpHi, tmpLo)
        postBytes(j) = tmpHi
        postBytes(j + 1) = tmpLo
        j += 2

        'isFixedPitch: 0 if the font is proportionally spaced, nonzero if the font is monospaced
        postBytes(j + 0) = 0
        postBytes(j + 1) = 0
        postBytes(j + 2) = 0
        If postFixedPitchFont = True Then : postBytes(j + 3) = 1
        Else : postBytes(j + 3) = 0
        End If
        j += 4

        'Minimum memory usage when downloading the font as a Type 42 font. If this field is set to zero, then no information is present.
        TTF_4BytesFromLONG(postVMemMin, tmpL1, tmpL2, tmpL3, tmpL4)
        postBytes(j + 0) = tmpL1
        postBytes(j + 1) = tmpL2
        postBytes(j + 2) = tmpL3
        postBytes(j + 3) = tmpL4
        j += 4

        'Maximum memory usage when downloading the font as a Type 42 font.
        TTF_4BytesFromLONG(postVMemMax, tmpL1, tmpL2, tmpL3, tmpL4)
        postBytes(j + 0) = tmpL1
        postBytes(j + 1) = tmpL2
        postBytes(j + 2) = tmpL3
        postBytes(j + 3) = tmpL4
        j += 4

        'Minimum memory usage when downloading the font as a Type 1 font. If this field is set to zero, then no information is present.
        TTF_4BytesFromLONG(postVMemMin_Type1, tmpL1, tmpL2, tmpL3, tmpL4)
        postBytes(j + 0) = tmpL1
        postBytes(j + 1) = tmpL2
        postBytes(j + 2) = tmpL3
        postBytes(j + 3) = tmpL4
        j += 4

        'Maximum memory usage when downloading the font as a Type 1 font.
        TTF_4BytesFromLONG(postVMemMax_Type1, tmpL1, tmpL2, tmpL3, tmpL4)
        postBytes(j + 0) = tmpL1
        postBytes(j + 1) = tmpL2
        postBytes(j + 2) = tmpL3
        postBytes(j + 3) = tmpL4
        j += 4

        If postTableVersion = 2.0 Then
            'numberOfGlyphs; USHORT
            tmpInt = postCharNames.Length
            tmpL3 = 0 : tmpL4 = 0
            TTF_4BytesFromLONG(tmpInt, tmpL3, tmpL4, tmpHi, tmpLo)
            postBytes(j) = tmpHi
            postBytes(j + 1) = tmpLo
            j += 2
            For k1 = 0 To postCharNames.Length - 1
                tmpInt = k1 + 258

                'Array of indices into the string data; USHORT
                'If the index number is >= 258, then it is an index into the list of Pascal strings at the end of the table. Subtract 258 from the index value, then index into the list of Pascal strings to find the custom glyph name to use for the glyph.
                tmpL4 = 0 : tmpL3 = 0
                TTF_4BytesFromLONG(tmpInt, tmpL4, tmpL3, tmpHi, tmpLo)
                postBytes(j) = tmpHi
                postBytes(j + 1) = tmpLo
                j += 2

            Next
            For k1 = 0 To postCharNames.Length - 1

                'the glyph names as Pascal strings (a length byte followed by the characters)
                If postCharNames.Length > 0 Then
                    postBytes(j) = CByte(postCharNames(k1).Length)
                    j += 1
                    For k2 = 0 To postCharNames(k1).Length - 1
                        postBytes(j) = CByte(Asc(postCharNames(k1)(k2)))
                        j += 1
                    Next
                End If
            Next
        End If

        ReDim Preserve postBytes(j - 1)
    End Sub
    Public Sub TTF_GetPOSTinfo(ByRef postBytes() As Byte, ByRef postTableVersion As Double, ByRef postItalicAngle As Double, ByRef postULposition_Funits As Integer, ByRef postULwidth_Funits As Integer, ByRef postFixedPitchFont As Boolean, _
                               ByRef postVMemMin As Integer, ByRef postVMemMax As Integer, ByRef postVMemMin_Type1 As Integer, ByRef postVMemMax_Type1 As Integer, _
                               ByRef postCharNames() As String)

        Dim tmpInt As Integer
        Dim i As Integer, k1 As Integer
        Dim tmp1 As Integer, tmp2 As Integer

        tmp1 = TTF_4BytesToINT(0, 0, postBytes(0), postBytes(1), 0)
        tmp2 = TTF_4BytesToINT(0, 0, postBytes(2), postBytes(3), 0)
        postTableVersion = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        tmp1 = TTF_4BytesToINT(0, 0, postBytes(4), postBytes(5), 16)
        tmp2 = TTF_4BytesToINT(0, 0, postBytes(6), postBytes(7), 0)
        postItalicAngle = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        postULposition_Funits = TTF_4BytesToINT(0, 0, postBytes(8), postBytes(9), 16)
        postULwidth_Funits = TTF_4BytesToINT(0, 0, postBytes(10), postBytes(11), 16)

        'isFixedPitch
        tmp1 = TTF_4BytesToINT(postBytes(12), postBytes(13), postBytes(14), postBytes(15), 0)
        If tmp1 <> 0 Then postFixedPitchFont = True Else postFixedPitchFont = False

        postVMemMin = TTF_4BytesToINT(postBytes(16), postBytes(17), postBytes(18), postBytes(19), 0)
        postVMemMax = TTF_4BytesToINT(postBytes(20), postBytes(21), postBytes(22), postBytes(23), 0)
        postVMemMin_Type1 = TTF_4BytesToINT(postBytes(24), postBytes(25), postBytes(26), postBytes(27), 0)
        postVMemMax_Type1 = TTF_4BytesToINT(postBytes(28), postBytes(29), postBytes(30), postBytes(31), 0)

        If postTableVersion <> 2.0 Then
            ReDim postCharNames(-1)
        Else
            Dim numGlyphs As Integer : numGlyphs = TTF_4BytesToINT(0, 0, postBytes(32), postBytes(33), 0)
            Dim tmpIndex(0 To numGlyphs - 1) As Integer
            Dim orderedNames(0 To numGlyphs - 1) As String

            Dim tmpCurrOffset As Integer
            tmpCurrOffset = 34

            '34 is the start of the index array (indices into the string data)

            Dim strStart As Integer
            strStart = 0

            If postTableVersion = 2.0 Then
                For i = 0 To numGlyphs - 1
                    'one index per glyph, in font order
                    tmpIndex(i) = TTF_4BytesToINT(0, 0, postBytes(tmpCurrOffset), postBytes(tmpCurrOffset + 1), 0)
                    tmpCurrOffset += 2
                Next

                'let's grab those pascal strings
                Dim tmpStrings(0) As String
                ArrayB_PascalStringsToStringArray(postBytes, tmpCurrOffset, tmpStrings)

                Dim glyphNameIndex As Integer : glyphNameIndex = 0
                For i = 0 To numGlyphs - 1
                    'we ignore any indices < 258, as they point to the standard Macintosh glyph names
                    glyphNameIndex = tmpIndex(i)
                    If glyphNameIndex >= 258 Then
                        glyphNameIndex -= 258
                        If glyphNameIndex < tmpStrings.Length Then orderedNames(i) = tmpStrings(glyphNameIndex)
                    End If
                Next
            End If

            postCharNames = orderedNames
        End If

    End Sub

    Public Sub TTF_BuildTable_PCLT(ByRef pcltBytes() As Byte, ByVal pcltFontNum As UInteger, ByVal pcltPitch_Funits As Integer, ByVal pcltXHeight_Funits As Integer, _
                                   ByVal pcltStyleStructure As PCLT_Style_Structure, ByVal pcltStyleWidth As PCLT_Style_Width, _
                                   ByVal pcltStylePosture As PCLT_Style_Posture, ByVal pcltTypeFamily_VendorCode As PCLT_TypeFamily_VendorCode, _
                                   ByVal pcltTypeFamily_FamilyCode As UInt16, ByVal pcltCapHeight_Funits As Integer, _
                                   ByVal pcltSymbolSetNumber As UInt16, ByVal pcltSymbolSetID As Byte, _
                                   ByVal pcltTypeFaceName As String, ByVal pcltCharComplement As Boolean(), _
                                   ByVal pcltFileName As String, ByVal pcltStrokeWeight As SByte, ByVal pcltWidthType As SByte, _
                                   ByVal pcltSerifStyleType As PCLT_SerifStyle_SerifType, ByVal pcltSerifStyleCharacteristics As PCLT_SerifStyle_Characteristics)

    End Sub

    ''' <summary>
    ''' Reads the 54-byte PCLT table. The style word holds posture (bits 0-1), width (bits 2-4) and
    ''' structure (bits 5-9); the type family word holds the vendor (bits 12-15) and the family
    ''' (bits 0-11); the symbol set word is number * 32 + (terminator letter - 64); the serif style
    ''' byte holds the serif type (bits 0-5) and its characteristics (bits 6-7).
    ''' </summary>
    Public Sub TTF_GetPCLTinfo(ByRef pcltBytes() As Byte, ByRef pcltTableVersion As Double, ByRef pcltFontNum As UInt32, ByRef pcltPitch_Funits As Integer, ByRef pcltXHeight_Funits As Integer, _
                               ByRef pcltStyleStructure As PCLT_Style_Structure, ByRef pcltStyleWidth As PCLT_Style_Width, _
                               ByRef pcltStylePosture As PCLT_Style_Posture, ByRef pcltTypeFamily_VendorCode As PCLT_TypeFamily_VendorCode, _
                               ByRef pcltTypeFamily_FamilyCode As UInt16, ByRef pcltCapHeight_Funits As Integer, _
                               ByRef pcltSymbolSetNumber As UInt16, ByRef pcltSymbolSetID As Byte, _
                               ByRef pcltTypeFaceName As String, ByRef pcltCharComplement() As Boolean, _
                               ByRef pcltFileName As String, ByRef pcltStrokeWeight As SByte, ByRef pcltWidthType As SByte, _
                               ByRef pcltSerifStyleType As PCLT_SerifStyle_SerifType, ByRef pcltSerifStyleCharacteristics As PCLT_SerifStyle_Characteristics)

        Dim tmp1 As Integer, tmp2 As Integer

        tmp1 = TTF_4BytesToINT(0, 0, pcltBytes(0), pcltBytes(1), 0)
        tmp2 = TTF_4BytesToINT(0, 0, pcltBytes(2), pcltBytes(3), 0)
        pcltTableVersion = TTF_FIXEDtoDOUBLE(tmp1, tmp2)

        pcltFontNum = TTF_4BytesToUINT(pcltBytes(4), pcltBytes(5), pcltBytes(6), pcltBytes(7))
        pcltPitch_Funits = TTF_4BytesToINT(0, 0, pcltBytes(8), pcltBytes(9), 0)
        pcltXHeight_Funits = TTF_4BytesToINT(0, 0, pcltBytes(10), pcltBytes(11), 0)

        tmp1 = TTF_4BytesToINT(0, 0, pcltBytes(12), pcltBytes(13), 0)
        pcltStylePosture = CType(tmp1 And &H3, PCLT_Style_Posture)
        pcltStyleWidth = CType((tmp1 \ 4) And &H7, PCLT_Style_Width)
        pcltStyleStructure = CType((tmp1 \ 32) And &H1F, PCLT_Style_Structure)

        tmp1 = TTF_4BytesToINT(0, 0, pcltBytes(14), pcltBytes(15), 0)
        pcltTypeFamily_VendorCode = CType(tmp1 \ 4096, PCLT_TypeFamily_VendorCode)
        pcltTypeFamily_FamilyCode = CUShort(tmp1 And &HFFF)

        pcltCapHeight_Funits = TTF_4BytesToINT(0, 0, pcltBytes(16), pcltBytes(17), 0)

        tmp1 = TTF_4BytesToINT(0, 0, pcltBytes(18), pcltBytes(19), 0)
        pcltSymbolSetNumber = CUShort(tmp1 \ 32)
        pcltSymbolSetID = CByte((tmp1 And &H1F) + 64)

        pcltTypeFaceName = RTrim(Replace(ArrayB_GetString(pcltBytes, 20, 16), vbNullChar, ""))

        'characterComplement: 64 bits, big-endian
        Dim hostBytes(7) As Byte
        Array.Copy(pcltBytes, 36, hostBytes, 0, 8)
        Array.Reverse(hostBytes)
        TTF_BoolArray_FromULONG(TTF_8BytesToUINT64(hostBytes, 0), pcltCharComplement)

        pcltFileName = RTrim(Replace(ArrayB_GetString(pcltBytes, 44, 6), vbNullChar, ""))

        pcltStrokeWeight = TTF_ByteToSByte(pcltBytes(50))
        pcltWidthType = TTF_ByteToSByte(pcltBytes(51))

        pcltSerifStyleType = CType(pcltBytes(52) And &H3F, PCLT_SerifStyle_SerifType)
        pcltSerifStyleCharacteristics = CType(pcltBytes(52) \ 64, PCLT_SerifStyle_Characteristics)
    End Sub
    Private Function TTF_ByteToSByte(ByVal inpByte As Byte) As SByte
        Dim tmpSByte As SByte : tmpSByte = 0
        '0-127 stay as they are, 128-255 become a -128 to -1 value (the two's complement)
        '    +   strokeWeight   SInt8;  Stroke weight. The range (-7 to 7) defines an ordinal scale.
        '    +   widthType      SInt8;  Width type. The range (-5 to 5) defines an ordinal scale.
        If inpByte < 128 Then
            tmpSByte = CSByte(inpByte)
        Else
            tmpSByte = inpByte - 256
        End If
        Return tmpSByte
    End Function

#End Region

End Module
