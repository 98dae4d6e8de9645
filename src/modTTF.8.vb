' Rewrites a TrueType file under a new family name, adds or removes a font file for this process
' only, and declares byte-packed bitmap record layouts and PCLT code enumerations. The rename path
' reads the source table directory, extracts the name table, rebuilds it with new strings, then
' copies every table into a new file in directory order with 4-byte padding. Once all tables are
' placed, the directory's checksum, offset and length fields are patched, head's
' checkSumAdjustment is zeroed, and a checksum over the whole new file is written into that slot.
' File positions here are 1-based, while offsets stored in the directory are 0-based.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Partial Module modTTF

    ''' <summary>
    ''' Builds newTTFfileName from ttfFileName with a replaced name table; all other tables are
    ''' copied byte for byte, so only the name table's length can change and push later tables to
    ''' new offsets.
    ''' </summary>
    Public Function TTFfile_ChangeFamilyName(ttfFileName As String, newTTFfileName As String, newFamilyName As String) As Boolean
        Dim success As Boolean
        Dim ix As Integer
        ' One-element placeholders handed to TTFfile_GetTableDirectoryInfo, which fills them and
        ' numTables; they are read up to index numTables - 1 below.
        Dim tblOffset(0) As Long, tblSize(0) As Integer, tblTag(0) As String, tblChecksum(0) As UInteger
        Dim numTables As Integer
        success = TTFfile_GetTableDirectoryInfo(ttfFileName, tblOffset, tblSize, tblTag, tblChecksum, numTables)
        If Not success Then Return False
        ' Working copy of the directory that receives the new offsets, sizes and checksums, while
        ' the tbl arrays keep the source positions used for reading. Offsets are not copied
        ' because every entry is overwritten in the copy loop.
        Dim ttfTBLoffset((numTables - 1)) As Long, ttfTBLsize((numTables - 1)) As Integer, ttfTBLtag((numTables - 1)) As String, ttfTBLchecksum((numTables - 1)) As UInteger
        Dim ttfTotalTables As Integer = numTables
        Array.Copy(tblTag, ttfTBLtag, tblTag.Length)
        Array.Copy(tblSize, ttfTBLsize, tblSize.Length)
        Array.Copy(tblChecksum, ttfTBLchecksum, tblChecksum.Length)
        Dim srcTTF As Long
        FileNum_OpenBINARY_ReadOnly(ttfFileName, srcTTF, 100000)
        Dim NEWttf As Long
        Dim offsetFromBeginningOfFile As Long
        ' Next free 1-based write position in the new file.
        offsetFromBeginningOfFile = 1
        File_Delete(newTTFfileName)
        FileNum_OpenOUTPUT_LockAll(newTTFfileName, NEWttf)
        Dim sizeOfOffsetTable As Integer
        ' A 12-byte offset-table header plus one 16-byte record per table; for example, 10 tables
        ' give 16 * 10 + 12 = 172 bytes.
        sizeOfOffsetTable = 16 * ttfTotalTables + 12
        Dim NEW_offsetTable() As Byte
        ReDim NEW_offsetTable(sizeOfOffsetTable - 1)
        ' The source header and directory are copied whole, so the version, search fields and tags
        ' carry over and only checksum, offset and length are patched later.
        FileNum_Binary_GetBytes(srcTTF, 1, sizeOfOffsetTable, NEW_offsetTable)
        offsetFromBeginningOfFile = offsetFromBeginningOfFile + sizeOfOffsetTable
        ' Reserves the header space so the first table is written straight after it.
        FileNum_SetFileSize(NEWttf, offsetFromBeginningOfFile - 1)

        Dim recordLocationHEAD As Long
        Dim NAME_bytes() As Byte
        ReDim NAME_bytes(0)

        Dim ttfCopyright As String = ""
        Dim ttfFamilyName As String = ""
        Dim ttfSubFamilyName As String = ""
        Dim ttfFullFontName As String = ""
        Dim ttfVersion As String = ""
        Dim ttfPostScriptName As String = ""
        Dim ttfTrademark As String = ""
        Dim ttfManufacturer As String = ""

        ' If the directory lists the name tag more than once, the last entry's bytes are the ones
        ' kept.
        For ix = 0 To numTables - 1
            Select Case tblTag(ix)
                Case TTF_NAME
                    ReDim NAME_bytes(tblSize(ix) - 1)
                    FileNum_Binary_GetBytes(srcTTF, tblOffset(ix), tblSize(ix), NAME_bytes)
            End Select
        Next

        TTF_GetNAMEinfo(NAME_bytes, ttfCopyright, ttfFamilyName, ttfSubFamilyName, ttfFullFontName, ttfManufacturer, ttfVersion, ttfPostScriptName, ttfTrademark)
        ttfFullFontName = Replace(ttfFullFontName, ttfFamilyName, newFamilyName)
        If ttfFullFontName = "" Then
            ttfFullFontName = ttfFamilyName
        End If
        ttfPostScriptName = Replace(ttfPostScriptName, ttfFamilyName, newFamilyName)
        If ttfPostScriptName = "" Then
            ttfPostScriptName = ttfFamilyName
        End If
        ttfPostScriptName = newFamilyName
        ttfManufacturer = newFamilyName

        ' Case-sensitive match; for example, subfamily "Bold" with new family "Foo" gives full
        ' name "Foo Bold", while "REGULAR" gives just "Foo".
        If ttfSubFamilyName = "REGULAR" Then
            ttfFullFontName = newFamilyName
        Else
            ttfFullFontName = newFamilyName & " " & ttfSubFamilyName
            ttfFullFontName = Replace(ttfFullFontName, ttfFamilyName, newFamilyName)
        End If
        ttfFamilyName = newFamilyName

        ' The version string reaches the builder as the number Val parses from it.
        TTF_BuildTable_NAME(NAME_bytes, ttfCopyright, ttfFamilyName, ttfSubFamilyName, ttfFullFontName, ttfManufacturer, Val(ttfVersion), ttfPostScriptName, ttfTrademark)
        Dim NAMEchecksum As UInteger
        NAMEchecksum = TTF_CalculateTableChecksum(NAME_bytes, NAME_bytes.Length)

        recordLocationHEAD = 0

        ' Tables are written in directory order, each starting at the first 4-byte boundary after
        ' the previous one ended.
        For ix = 0 To ttfTotalTables - 1
            Select Case tblTag(ix)
                Case TTF_NAME
                    FileNum_Binary_PutBytes(NEWttf, offsetFromBeginningOfFile, NAME_bytes)
                    ttfTBLchecksum(ix) = NAMEchecksum
                    ' The new length replaces the source length, so every later table is placed
                    ' relative to it.
                    ttfTBLsize(ix) = NAME_bytes.Length
                    ttfTBLoffset(ix) = offsetFromBeginningOfFile
                    offsetFromBeginningOfFile = offsetFromBeginningOfFile + NAME_bytes.Length
                Case Else
                    If tblTag(ix) = TTF_HEAD Then
                        ' 1-based start of head, used after the loop to reach checkSumAdjustment
                        ' at byte 8 of that table.
                        recordLocationHEAD = offsetFromBeginningOfFile
                    End If
                    Dim SRCbytes() As Byte
                    Dim cksum As UInteger
                    ReDim SRCbytes(tblSize(ix) - 1)
                    FileNum_Binary_GetBytes(srcTTF, tblOffset(ix), tblSize(ix), SRCbytes)
                    ' The directory gets the checksum of the bytes actually copied, not the value
                    ' stored in the source; for head with checkSumAdjustment taken as zero.
                    If tblTag(ix) = TTF_HEAD Then Array.Clear(SRCbytes, 8, 4)
                    cksum = TTF_CalculateTableChecksum(SRCbytes, SRCbytes.Length)
                    If cksum <> tblChecksum(ix) Then
                        tblChecksum(ix) = cksum
                    End If
                    ' A second, unmodified read is what gets written, so the copied head still
                    ' holds the source checkSumAdjustment until it is zeroed after the loop.
                    Dim fontTableBytes() As Byte
                    ReDim fontTableBytes(tblSize(ix) - 1)
                    FileNum_Binary_GetBytes(srcTTF, tblOffset(ix), tblSize(ix), fontTableBytes)
                    FileNum_Binary_PutBytes(NEWttf, offsetFromBeginningOfFile, fontTableBytes)
                    ttfTBLtag(ix) = tblTag(ix)
                    ttfTBLchecksum(ix) = tblChecksum(ix)
                    ttfTBLsize(ix) = tblSize(ix)
                    ttfTBLoffset(ix) = offsetFromBeginningOfFile
                    offsetFromBeginningOfFile = offsetFromBeginningOfFile + tblSize(ix)
            End Select
            ' Advances offsetFromBeginningOfFile past any padding, so the next table starts on a
            ' 4-byte boundary.
            TTF_PadTo4ByteBoundary(NEWttf, offsetFromBeginningOfFile)
        Next

        Dim cntxt As Integer
        Dim bytx() As Byte
        ' cntxt is a 0-based index into the header; record ix starts at 12 + 16 * ix, and the
        ' first increment skips its 4-byte tag.
        cntxt = 12
        ReDim bytx(3)
        For ix = 0 To ttfTotalTables - 1
            cntxt = cntxt + 4
            ' BitConverter yields host byte order; reversing gives the big-endian order the font
            ' stores, assuming a little-endian host.
            bytx = BitConverter.GetBytes(ttfTBLchecksum(ix))
            Array.Reverse(bytx)
            Array.Copy(bytx, 0, NEW_offsetTable, cntxt, bytx.Length)
            cntxt = cntxt + 4
            ' Converts the 1-based position to a 0-based offset; a table written at position 173
            ' is recorded as offset 172.
            bytx = BitConverter.GetBytes(CInt(ttfTBLoffset(ix) - 1))
            Array.Reverse(bytx)
            Array.Copy(bytx, 0, NEW_offsetTable, cntxt, bytx.Length)
            cntxt = cntxt + 4
            bytx = BitConverter.GetBytes(ttfTBLsize(ix))
            Array.Reverse(bytx)
            Array.Copy(bytx, 0, NEW_offsetTable, cntxt, bytx.Length)
            cntxt = cntxt + 4
        Next

        FileNum_Binary_PutBytes(NEWttf, 1, NEW_offsetTable)

        Dim bytCheckSum() As Byte
        ReDim bytCheckSum(3)
        ' Zeroes checkSumAdjustment in the file before the whole-file sum, so the old value does
        ' not enter it.
        FileNum_Binary_PutBytes(NEWttf, recordLocationHEAD + 8, bytCheckSum)

        Dim newTTFfileLength As Long
        newTTFfileLength = FileNum_GetFileSize(NEWttf)
        Dim NEWttfBytes() As Byte
        ' CInt limits the buffer to files whose length fits in an Integer.
        ReDim NEWttfBytes(CInt(newTTFfileLength - 1))
        FileNum_Binary_GetBytes(NEWttf, 1, CInt(newTTFfileLength), NEWttfBytes)
        Dim fileChecksum As UInteger
        fileChecksum = TTF_CalculateFileChecksum(NEWttfBytes, NEWttfBytes.Length)
        Dim bytAR() As Byte
        ReDim bytAR(3)
        bytAR = BitConverter.GetBytes(fileChecksum)
        Array.Reverse(bytAR)
        ' recordLocationHEAD is 1-based, so one is subtracted to index the 0-based array at byte 8
        ' of head.
        Array.Copy(bytAR, 0, NEWttfBytes, recordLocationHEAD + 8 - 1, bytAR.Length)
        ' Writes the whole buffer back over the file, carrying the new checksum into place.
        FileNum_Binary_PutBytes(NEWttf, 1, NEWttfBytes)
        FileNum_Close(srcTTF)
        FileNum_Close(NEWttf)

        ' Only a failed directory read returns False; the file helper calls above are not checked.
        TTFfile_ChangeFamilyName = True

    End Function

    ''' <summary>
    ''' Adds the font for this process and posts WM_FONTCHANGE so top-level windows can refresh
    ''' their font lists; returns True when the call reported at least one font added.
    ''' </summary>
    Public Function TTFfile_InstallFontFilePrivate(ttfFileName As String) As Boolean
        Dim sts As Integer
        Dim wndHandle As IntPtr
        ' FR_PRIVATE makes the font visible only to this process, and it is released when
        ' the process ends. A return of 0 means no font was added.
        sts = AddFontResourceEx(ttfFileName & vbNullChar, FR_PRIVATE, 0)
        ' 0xFFFF is HWND_BROADCAST; PostMessage returns without waiting for any window to handle
        ' the message.
        wndHandle = New IntPtr(&HFFFF)
        PostMessage_Long(wndHandle, WM_FONTCHANGE, IntPtr.Zero, IntPtr.Zero)
        TTFfile_InstallFontFilePrivate = (sts <> 0)
    End Function

    ''' <summary>
    ''' Mirror of TTFfile_InstallFontFilePrivate; the same FR_PRIVATE flag is passed because removal
    ''' must use the flags the font was added with.
    ''' </summary>
    Public Function TTFfile_UninstallFontFilePrivate(ttfFileName As String) As Boolean
        Dim sts As Integer
        Dim wndHandle As IntPtr
        sts = RemoveFontResourceEx(ttfFileName & vbNullChar, FR_PRIVATE, 0)
        wndHandle = New IntPtr(&HFFFF)
        PostMessage_Long(wndHandle, WM_FONTCHANGE, IntPtr.Zero, IntPtr.Zero)
        TTFfile_UninstallFontFilePrivate = (sts <> 0)
    End Function

    ''' <summary>
    ''' Sequential layout with 1-byte packing leaves no padding; the field widths sum to 48 bytes:
    ''' four 4-byte values, two 12-byte line-metric records, two 2-byte glyph indices and four
    ''' bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_bitmapSizeTable
        Public indexSubTblArrayOffset As UInteger
        Public indexTablesSize As UInteger
        Public numberOfIndexSubTables As UInteger
        Public colorRef As UInteger
        Public lineMetrics_Horz As TTF_sbitLineMetrics
        Public lineMetrics_Vert As TTF_sbitLineMetrics
        Public startGlyphIndex As UInt16
        Public endGlyphIndex As UInt16
        Public ppemX As Byte
        Public ppemY As Byte
        Public bitDepth As Byte
        Public flags As Byte
    End Class

    ''' <summary>
    ''' Fields sum to 28 bytes: two 12-byte line-metric records and four single bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_bitmapScaleTable
        Public lineMetrics_Horz As TTF_sbitLineMetrics
        Public lineMetrics_Vert As TTF_sbitLineMetrics
        Public ppemX As Byte
        Public ppemY As Byte
        Public substitutePPEMx As Byte
        Public substitutePPEMy As Byte
    End Class

    ''' <summary>
    ''' Twelve one-byte fields; pad1 and pad2 fill the record out to 12 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_sbitLineMetrics
        Public Ascender As SByte
        Public Descender As SByte
        Public WidthMax As Byte
        Public caretSlopeNumerator As SByte
        Public caretSlopeDenominator As SByte
        Public caretOffset As SByte
        Public minOriginSB As SByte
        Public minAdvanceSB As SByte
        Public maxBeforeBL As SByte
        Public MinAfterBL As SByte
        Public pad1 As SByte
        Public pad2 As SByte
    End Class

    ''' <summary>
    ''' Eight one-byte fields, with separate bearings and advance for horizontal and vertical
    ''' layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_bigGlyphMetrics
        Public Height As Byte
        Public Width As Byte
        Public HorzBearingX As SByte
        Public HorzBearingY As SByte
        Public HorzAdvance As Byte
        Public VertBearingX As SByte
        Public VertBearingY As SByte
        Public VertAdvance As Byte
    End Class

    ''' <summary>
    ''' Five one-byte fields holding a single bearing pair and advance.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_smallGlyphMetrics
        Public Height As Byte
        Public Width As Byte
        Public BearingX As SByte
        Public BearingY As SByte
        Public Advance As Byte
    End Class

    ''' <summary>
    ''' 8 bytes per entry: an inclusive glyph range and a 4-byte offset to its index subtable.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_IndexSubTableArray
        Public FirstGlyphIndex As UInt16
        Public LastGlyphIndex As UInt16
        Public AdditionalOffsetToIdxSubtable As UInt32
    End Class

    ''' <summary>
    ''' 8 bytes: two 2-byte format codes and a 4-byte offset into image data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_IndexSubHeader
        Public IndexFormat As UInt16
        Public ImageFormat As UInt16
        Public ImageDataOffsetInEBDT As UInt32
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class TTF_RasterBytes
        Public ByteArray() As Byte
    End Class

    ''' <summary>
    ''' Wraps a byte array so a whole table's bytes can be held as one value.
    ''' </summary>
    Public Structure TTF_TableBytes
        Public ByteArray() As Byte
    End Structure

    ''' <summary>
    ''' Signed scale centred on Regular at 0, from -7 for the lightest to 7 for the heaviest.
    ''' </summary>
    Public Enum PCLT_StrokeWeight As SByte
        UltraThin = -7
        ExtraThin = -6
        Thin = -5
        ExtraLight = -4
        Light = -3
        DemiLight = -2
        SemiLight = -1
        Regular = 0
        SemiBold = 1
        DemiBold = 2
        Bold = 3
        ExtraBold = 4
        Black = 5
        ExtraBlack = 6
        UltraBlack = 7
    End Enum

    ''' <summary>
    ''' Each value is one byte; Regular's 82, for example, is the ASCII code of "R".
    ''' </summary>
    Public Enum PCLT_TreatmentFlag As Byte
        Regular = 82
        Italic = 73
        Bold = 66
        BoldItalic = 74
        DemiBold = 68
        DemiBoldItalic = 69
        Black = 75
        BlackItalic = 71
        Light = 76
        LightItalic = 80
        Condensed = 67
        CondensedItalic = 65
        BoldCondensed = 70
        BoldCondensedItalic = 72
        SemiBold = 83
        SemiBoldItalic = 84
    End Enum

    ''' <summary>
    ''' Negative values compress and positive ones expand; -1 and 1 are not defined.
    ''' </summary>
    Public Enum PCLT_WidthType As SByte
        UltraCompressed = -5
        ExtraCompressed = -4
        Compressed = -3
        Condensed = -2
        Normal = 0
        Expanded = 2
        ExtraExpanded = 3
    End Enum

    ''' <summary>
    ''' Values 0 to 3 fit in 2 bits.
    ''' </summary>
    Public Enum PCLT_Style_Posture As Byte
        Regular_Upright = 0
        Italic = 1
        BackSlanted = 2
        Reserved_3 = 3
    End Enum

    ''' <summary>
    ''' Values 0 to 17 need 5 bits.
    ''' </summary>
    Public Enum PCLT_Style_Structure As Byte
        Regular = 0
        Outline = 1
        Inline = 2
        Contour = 3
        RegularWithShadow = 4
        OutlineWithShadow = 5
        InlineWithShadow = 6
        ContourWithShadow = 7
        PatternFilled = 8
        PatternFilled_1 = 9
        PatternFilled_2 = 10
        PatternFilled_3 = 11
        PatternFilled_WithShadow = 12
        PatternFilled_WithShadow_1 = 13
        PatternFilled_WithShadow_2 = 14
        PatternFilled_WithShadow_3 = 15
        Inverse = 16
        InverseWithBorder = 17
    End Enum

    ''' <summary>
    ''' Values 0 to 7 fit in 3 bits.
    ''' </summary>
    Public Enum PCLT_Style_Width As Byte
        Regular = 0
        Condensed = 1
        Compressed = 2
        ExtraCompressed = 3
        UltraCompressed = 4
        Reserver_5 = 5
        Expanded = 6
        ExtraExpanded = 7
    End Enum

    Public Enum PCLT_TypeFamily_VendorCode As Byte
        Reserved0 = 0
        AgfaCorp = 1
        BitstreamInc = 2
        LinoTypeCo = 3
        MonotypeLtd = 4
        AdobeSystems = 5
        FontRepackagers = 6
        UniqueVendors = 7
        Reserved8 = 8
    End Enum

    Public Enum PCLT_SerifStyle_SerifType As Byte
        SansSerif_Square = 0
        SansSerif_Round = 1
        Serif_Line = 2
        Serif_Triangle = 3
        Serif_Swath = 4
        Serif_Block = 5
        Serif_Bracket = 6
        RoundedBracket = 7
        FlairSerif_ModifiedSans = 8
        Script_Nonconnecting = 9
        Script_Joining = 10
        Script_Calligraphic = 11
        Script_BrokenLetter = 12
    End Enum

    Public Enum PCLT_SerifStyle_Characteristics As Byte
        Reserved_0 = 0
        SanSerif_MonoLine = 1
        Serif_Contrasting = 2
        Reserved_3 = 3
    End Enum

End Module
