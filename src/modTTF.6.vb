Imports System.IO

Partial Module modTTF

    '=============================================================================
    'Glyf Flags
    '=============================================================================

    'names for Table Types

    ''' <summary>
    ''' charValsToKeep is rewritten in place. Windows-1252 codes are remapped for a Unicode cmap, 0
    ''' and 32 are added, unmapped values are removed, values of required component glyphs are
    ''' added, and the list is sorted. The caller sees this final list. Returns False only when the
    ''' table directory cannot be read or fails the checks below.
    ''' </summary>
    Public Function TTFfile_CreateSubsetFont(ByVal ttfFileName As String, _
                                             ByVal newTTFfileName As String, _
                                             ByRef charValsToKeep() As Integer) As Boolean
        'create a subset ttf font and write it to file "newTTFfileName" on disk.  
        'Leave the source file "ttfFileName" untouched, since it is used to create the output file & it must still be intact for that function.

        'Answer in "charValsToKeep" indicates what character (unicode) values to keep;
        'the others are dropped from output.  

        'outputs newly created font to disk.

        'returns False if function failed.

        Dim fTTF As Long 'the file number of the input file: "ttfFileName"
        Dim fNewTTF As Long 'the filenumber of the new font in memory

        'get the Table Directory Information for tables in source font
        Dim tableOffsetVals(0) As Long
        Dim tableLengthVals(0) As Integer
        Dim tableTypes(0) As String
        Dim tableChecksums(0) As UInt32
        Dim sizeTableDirectory As Integer
        Dim EXTentryOK As Boolean
        '
        EXTentryOK = TTFfile_GetTableDirectoryInfo(ttfFileName, tableOffsetVals, tableLengthVals, tableTypes, tableChecksums, sizeTableDirectory)
        If Not EXTentryOK Then Return False

        'every table named in the directory must lie inside the source file
        Dim srcFileLen As Long = FileLen(ttfFileName)
        ' Rejects a directory that cannot fit in the file: 12 bytes of Offset Table plus 16 per
        ' entry, so 10 tables need at least 172 bytes. These early returns happen before either
        ' file is opened.
        If sizeTableDirectory < 0 OrElse 12L + CLng(sizeTableDirectory) * 16L > srcFileLen Then Return False
        If tableOffsetVals.Length < sizeTableDirectory OrElse tableLengthVals.Length < sizeTableDirectory _
           OrElse tableTypes.Length < sizeTableDirectory OrElse tableChecksums.Length < sizeTableDirectory Then Return False
        For iTable = 0 To sizeTableDirectory - 1
            ' A table's last byte is at offset + length - 1 and must not pass the end of the file.
            ' The length is widened to Long so the sum cannot overflow Integer.
            If tableLengthVals(iTable) < 0 OrElse tableOffsetVals(iTable) < 0 _
               OrElse tableOffsetVals(iTable) + CLng(tableLengthVals(iTable)) - 1 > srcFileLen Then
                Return False
            End If
        Next

        ' One slot per source entry is enough, since each source table yields at most one output
        ' table.
        Dim newtableOffsets(sizeTableDirectory - 1) As Long '0-based
        Dim newtableLengths(sizeTableDirectory - 1) As Integer '0-based
        Dim newtableTYPES(sizeTableDirectory - 1) As String '0-based
        Dim newtableChecksum(sizeTableDirectory - 1) As UInt32 '0-based

        'open the source file
        Call FileNum_OpenBINARY_ReadOnly(ttfFileName, fTTF, 100000000)
        'create the file in memory for the subset font
        Dim filePosW As Long = 1
        ' The old output file is deleted first. The new font is built in memory and committed to
        ' disk only after its checksum is written.
        Call File_Delete(newTTFfileName)
        Call FileNum_OpenBINARY_InMemory("mem:\" & newTTFfileName, _
                                         fNewTTF, FileLen(ttfFileName))

        'write the Offset Table (and Table Directory) to the new file
        Dim lenOffsetTable As Integer = 12 + sizeTableDirectory * 16
        Dim byOffsetTable(lenOffsetTable - 1) As Byte '0-based
        ' The source header is copied as a template. numTables and the search fields (bytes 4-11)
        ' and the directory entries are rewritten below; bytes 0-3 keep the source values.
        Call FileNum_Binary_GetBytes(fTTF, 1, lenOffsetTable, byOffsetTable)
        filePosW = filePosW + lenOffsetTable
        ' Reserves room for the header so the first table is written right after it. The header
        ' itself is written last, once offsets and checksums are known.
        Call FileNum_SetFileSize(fNewTTF, filePosW - 1)

        Dim byTable(0) As Byte 'bytes of a table being examined
        Dim NumGlyphs As Integer = 0
        Dim IndexToLocFormat As Integer = 0
        Dim checkSumAdjustment As UInt32 = 0
        'info about each glyph
        Dim Loca_Offset(0) As Integer
        Dim Loca_Length(0) As Integer
        'info about the cmap encodings
        Dim cmapPlatformIDs(0) As Integer
        Dim cmapEncodingIDs(0) As Integer
        Dim cmapSubTableOffsets(0) As Long
        Dim cmapPlatformID As Integer = -1
        Dim cmapEncodingID As Integer = -1
        Dim NumCmapSubTables As Integer
        Dim HMetric_Index(0) As Integer
        Dim NumHMetrics As Integer
        'bytes for each table in the font
        Dim byLOCA(0) As Byte
        Dim byGLYF(0) As Byte
        Dim byHMTX(0) As Byte
        Dim byHHEA(0) As Byte
        Dim byMAXP(0) As Byte
        Dim byHEAD(0) As Byte
        Dim byCMAP(0) As Byte
        Dim byNAME(0) As Byte
        Dim byPOST(0) As Byte
        Dim bOK As Boolean

        ' MAXP and HEAD are read in a separate first pass because the LOCA parse in the second
        ' pass needs NumGlyphs and IndexToLocFormat. A directory sorted by tag lists "loca" before "maxp".
        For iTable = 0 To sizeTableDirectory - 1
            Select Case tableTypes(iTable)

                Case TTF_MAXP
                    'define info for MAXP table
                    ReDim byTable(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byTable)

                    Call TTF_GetMAXPinfo(byTable, _
                                         0, _
                                         NumGlyphs, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, _
                                         0, 0)

                Case TTF_HEAD
                    'define info for HEAD table
                    ReDim byTable(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byTable)
                    ' IndexToLocFormat is needed by the LOCA parse, together with NumGlyphs from MAXP.
                    Call TTF_GetHEADinfo(byTable, _
                                             0, 0, _
                                             Date.MinValue, Date.MinValue, _
                                             0, 0, 0, 0, _
                                             False, False, 0, 0, _
                                             IndexToLocFormat, checkSumAdjustment)

            End Select
        Next

        For iTable = 0 To sizeTableDirectory - 1
            Select Case tableTypes(iTable)

                Case TTF_GLYF
                    '
                    ReDim byGLYF(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byGLYF)

                Case TTF_LOCA
                    'define info for LOCA table
                    ReDim byLOCA(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byLOCA)
                    ' byLOCA keeps the raw table for rebuilding. A separate copy in byTable is
                    ' parsed into Loca_Offset and Loca_Length.
                    ReDim byTable(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byTable)
                    Call TTF_GetLOCAinfo(byTable, IndexToLocFormat, NumGlyphs, Loca_Offset, Loca_Length)

                Case TTF_HMTX
                    '
                    ReDim byHMTX(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byHMTX)

                Case TTF_MAXP
                    'define info for MAXP table
                    ReDim byMAXP(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byMAXP)

                Case TTF_HHEA
                    'define info for HHEA table
                    ReDim byHHEA(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byHHEA)

                Case TTF_HEAD
                    'define info for HEAD table
                    ReDim byHEAD(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byHEAD)

                Case TTF_NAME
                    'define info for NAME table
                    ReDim byNAME(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byNAME)

                Case TTF_POST
                    'define info for POST table
                    ReDim byPOST(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byPOST)

                Case TTF_CMAP
                    'define info for CMAP table: "HMetric_Index()" maps each char value to its glyph

                    'find which subtable to use for char-2-glyph mapping
                    ReDim byTable(tableLengthVals(iTable) - 1)
                    Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                       tableLengthVals(iTable), byTable)
                    Call TTF_GetCMAPinfo(byTable, tableOffsetVals(iTable), _
                                        cmapPlatformIDs, _
                                        cmapEncodingIDs, _
                                        cmapSubTableOffsets, _
                                        NumCmapSubTables) 'fills in an array of info about the cmap encodings available

                    'try to find a Unicode subtable
                    If cmapPlatformID = -1 And cmapEncodingID = -1 Then
                        For i = 0 To NumCmapSubTables - 1 'find the PlatformID=3 & EncodingID=1
                            If cmapPlatformIDs(i) = TTF_PlatformID_Microsoft And cmapEncodingIDs(i) = 1 Then
                                'get the info about this CMAP Subtable
                                Call TTF_GetCMAPsubTableInfo(byTable, _
                                                             tableOffsetVals(iTable), _
                                                             cmapSubTableOffsets(i), 0, _
                                                             HMetric_Index, NumHMetrics)
                                cmapPlatformID = cmapPlatformIDs(i)
                                cmapEncodingID = cmapEncodingIDs(i)
                                Exit For
                            End If
                        Next
                    End If

                    'if no matching Unicode table, try for a Symbol table (platformID=3 & encodingID=0)
                    If cmapPlatformID = -1 And cmapEncodingID = -1 Then
                        For i = 0 To NumCmapSubTables - 1 'now find the PlatformID=3 & EncodingID=0
                            If cmapPlatformIDs(i) = TTF_PlatformID_Microsoft And cmapEncodingIDs(i) = 0 Then
                                'get the info about this CMAP Subtable
                                Call TTF_GetCMAPsubTableInfo(byTable, tableOffsetVals(iTable), _
                                                             cmapSubTableOffsets(i), 0, _
                                                             HMetric_Index, NumHMetrics)
                                cmapPlatformID = cmapPlatformIDs(i)
                                cmapEncodingID = cmapEncodingIDs(i)
                                Exit For
                            End If
                        Next
                    End If

                    'if no matching Symbol table, try for Macintosh-Roman table (platformID=1 & encodingID=0)
                    If cmapPlatformID = -1 And cmapEncodingID = -1 Then
                        For i = 0 To NumCmapSubTables - 1
                            If cmapPlatformIDs(i) = TTF_PlatformID_Macintosh And cmapEncodingIDs(i) = 0 Then
                                'get the info about this CMAP Subtable
                                Call TTF_GetCMAPsubTableInfo(byTable, tableOffsetVals(iTable), _
                                                             cmapSubTableOffsets(i), 0, _
                                                             HMetric_Index, NumHMetrics)
                                cmapPlatformID = cmapPlatformIDs(i)
                                cmapEncodingID = cmapEncodingIDs(i)
                                Exit For
                            End If
                        Next
                    End If

            End Select
        Next iTable

        'if a Unicode Table (encodingID=1)
        If cmapEncodingID = 1 Then 'see: https://developer.apple.com/fonts/TTRefMan/RM06/Chap6cmap.html
            'then adjust the order of the list of characters

            'move any char-vals 128-159 into the order for Unicode char
            For iChar = charValsToKeep.Length - 1 To 0 Step -1
                'see: U+0080 - 009F from here: http://www.unicode.org/Public/MAPPINGS/VENDORS/MICSFT/WINDOWS/CP1252.TXT
                If charValsToKeep(iChar) >= &H80 AndAlso Not charValsToKeep(iChar) > &H9F Then
                    Select Case charValsToKeep(iChar)
                        Case &H80 'Euro sign
                            charValsToKeep(iChar) = &H20AC
                        Case &H81 'high octet preset (not used)
                            'ignore it, unicode does not exist for it
                        Case &H82 'Single low-9 quotation mark
                            charValsToKeep(iChar) = &H201A
                        Case &H83 'Latin Small Letter F With Hook
                            charValsToKeep(iChar) = &H192
                        Case &H84 'Double low-9 quotation mark sign
                            charValsToKeep(iChar) = &H201E
                        Case &H85 'Horizontal ellipsis
                            charValsToKeep(iChar) = &H2026
                        Case &H86 'Dagger
                            charValsToKeep(iChar) = &H2020
                        Case &H87 'Double dagger
                            charValsToKeep(iChar) = &H2021
                        Case &H88 'Modifier letter circumflex accent
                            charValsToKeep(iChar) = &H2C6
                        Case &H89 'Per mille sign
                            charValsToKeep(iChar) = &H2030
                        Case &H8A '[LATIN CAPITAL LETTER S WITH CARON]
                            charValsToKeep(iChar) = &H160
                        Case &H8B 'Single left-pointing angle quotation mark
                            charValsToKeep(iChar) = &H2039
                        Case &H8C '[LATIN CAPITAL LIGATURE OE]
                            charValsToKeep(iChar) = &H152
                        Case &H8D 'high octet preset (not used)
                            'ignore it, unicode does not exist for it
                        Case &H8E '[LATIN CAPITAL LETTER Z WITH CARON]
                            charValsToKeep(iChar) = &H17D
                        Case &H91 '[LEFT SINGLE QUOTATION MARK] 
                            charValsToKeep(iChar) = &H2018
                        Case &H92 'Right single quotation mark
                            charValsToKeep(iChar) = &H2019
                        Case &H93 'Left double quotation mark
                            charValsToKeep(iChar) = &H201C
                        Case &H94 'Right double quotation mark
                            charValsToKeep(iChar) = &H201D
                        Case &H95 'Bullet
                            charValsToKeep(iChar) = &H2022
                        Case &H96 'Dash
                            charValsToKeep(iChar) = &H2013
                        Case &H97 'Emdash
                            charValsToKeep(iChar) = &H2014
                        Case &H98 'Small tilde
                            charValsToKeep(iChar) = &H2DC
                        Case &H99 'Trademark
                            charValsToKeep(iChar) = &H2122
                        Case &H9A 'LATIN SMALL LETTER S WITH CARON
                            charValsToKeep(iChar) = &H161
                        Case &H9B 'single right-pointing angle quotation mark
                            charValsToKeep(iChar) = &H203A
                        Case &H9C 'LATIN SMALL LIGATURE OE 
                            charValsToKeep(iChar) = &H153
                        Case &H9D 'high octet preset (not used)
                            'ignore it, unicode does not exist for it
                        Case &H9E 'LATIN SMALL LETTER Z WITH CARON
                            charValsToKeep(iChar) = &H17E
                        Case &H9F 'LATIN CAPITAL LETTER Y WITH DIAERESIS
                            charValsToKeep(iChar) = &H178
                    End Select
                End If
            Next
        End If

        'order the character list
        Array.Sort(charValsToKeep)

        'add the required Chars (<null> and <space>) for the "char list"
        Dim requirdNull_ADDED As Boolean = False
        Dim requirdSpace_ADDED As Boolean = False
        For iChar = 0 To charValsToKeep.Length - 1
            If charValsToKeep(iChar) = 0 Then requirdNull_ADDED = True
            If charValsToKeep(iChar) = 32 Then requirdSpace_ADDED = True
        Next
        ' Char values 0 and 32 are always requested so the subset keeps the null and space
        ' entries. The second sort puts the appended values in order.
        If requirdNull_ADDED = False Then
            ReDim Preserve charValsToKeep(charValsToKeep.Length + 1 - 1)
            charValsToKeep(charValsToKeep.Length - 1) = 0
        End If
        If requirdSpace_ADDED = False Then
            ReDim Preserve charValsToKeep(charValsToKeep.Length + 1 - 1)
            charValsToKeep(charValsToKeep.Length - 1) = 32
        End If
        Array.Sort(charValsToKeep)

        'eliminate any charvals which are not mapped for glyf character lookup
        Dim numCharsKEPT As Integer = charValsToKeep.Length
        ' Runs from the end so that removing item i does not shift the items still to be checked.
        ' The branch order matters: each test indexes an array with a value that the tests before
        ' it have bounded. The Length checks must therefore stay ahead of the lookups.
        For i = numCharsKEPT - 1 To 0 Step -1
            If charValsToKeep(i) > HMetric_Index.Length - 1 Then
                Call ArrayINT_RemoveItem(charValsToKeep, i)
            ElseIf HMetric_Index(charValsToKeep(i)) > Loca_Offset.Length - 1 Then
                'Remove charvalues for HMetric_Index() > Loca_Offset.Length 
                Call ArrayINT_RemoveItem(charValsToKeep, i)
            ElseIf Loca_Length(HMetric_Index(charValsToKeep(i))) < 1 Then
                'Remove charvalues whose glyph has no data in the LOCA table
                Call ArrayINT_RemoveItem(charValsToKeep, i)
            ElseIf HMetric_Index(charValsToKeep(i)) = 0 Then
                'Remove charvalues for HMetric_Index() = 0, other than char 0
                If charValsToKeep(i) <> 0 Then
                    Call ArrayINT_RemoveItem(charValsToKeep, i) 'remove any character with no char in the font
                End If
            ElseIf charValsToKeep(i) = 32 Then
                'do not remove the space character
            ElseIf HMetric_Index(charValsToKeep(i)) < 0 Then
                Call ArrayINT_RemoveItem(charValsToKeep, i) 'remove any character with no char in the font
                i = i
            End If
        Next

        'get the indexes of the needed subchars
        numCharsKEPT = charValsToKeep.Length
        Dim indexes_req_SUB_chars As List(Of Integer) = Nothing
        TTFfile_GLYF_Chars_GetReqdSubChars(byGLYF, Loca_Offset, _
                                            Loca_Length, _
                                            HMetric_Index, _
                                            charValsToKeep, _
                                            indexes_req_SUB_chars)

        'add any needed subchars
        For i = 0 To HMetric_Index.Length - 1
            If indexes_req_SUB_chars.Contains(HMetric_Index(i)) Then
                ReDim Preserve charValsToKeep(numCharsKEPT + 1 - 1)
                charValsToKeep(numCharsKEPT) = i
                numCharsKEPT = numCharsKEPT + 1
            End If
        Next
        Array.Sort(charValsToKeep)

        'create the new tables for the subset font
        Call TTFfile_CreateSubsetFont_BuildNewTables(fTTF, _
                                                    charValsToKeep, byHMTX, byGLYF, _
                                                    byLOCA, byMAXP, byHHEA, byHEAD, _
                                                    byCMAP, byNAME, byPOST, _
                                                    HMetric_Index)

        'calculate the checksums for each table-byte array
        Array.Clear(byHEAD, 8, 4) 'checkSumAdjustment (offset 8 of the HEAD table) is zero while checksums are taken
        Dim tableLOCAchecksum As UInt32 = TTF_CalculateTableChecksum(byLOCA, byLOCA.Length)
        Dim tableGLYFchecksum As UInt32 = TTF_CalculateTableChecksum(byGLYF, byGLYF.Length)
        Dim tableHMTXchecksum As UInt32 = TTF_CalculateTableChecksum(byHMTX, byHMTX.Length)
        Dim tableMAXPchecksum As UInt32 = TTF_CalculateTableChecksum(byMAXP, byMAXP.Length)
        Dim tableHHEAchecksum As UInt32 = TTF_CalculateTableChecksum(byHHEA, byHHEA.Length)
        Dim tableHEADchecksum As UInt32 = TTF_CalculateTableChecksum(byHEAD, byHEAD.Length)
        Dim tableCMAPchecksum As UInt32 = TTF_CalculateTableChecksum(byCMAP, byCMAP.Length)
        Dim tableNAMEchecksum As UInt32 = TTF_CalculateTableChecksum(byNAME, byNAME.Length)
        Dim tablePOSTchecksum As UInt32 = TTF_CalculateTableChecksum(byPOST, byPOST.Length)

        'write the table bytes to "fNewTTF" file in memory & save the needed table headers
        Dim headPosition As Long = 0
        Dim numTables As Integer = 0
        ' Output tables follow the source directory order. A table with no case of its own is
        ' dropped if TTFfile_IsTableOptional says so. Otherwise it is copied unchanged, with its
        ' source checksum.
        For iTable = 0 To sizeTableDirectory - 1
            Select Case tableTypes(iTable)

                Case TTF_GLYF
                    'write GLYF table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byGLYF)
                    newtableTYPES(numTables) = TTF_GLYF
                    newtableChecksum(numTables) = tableGLYFchecksum
                    newtableLengths(numTables) = byGLYF.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    ' Tables are placed in order: each one starts at the first 4-byte boundary
                    ' after the previous one ended, with zero padding between them.
                    filePosW = filePosW + byGLYF.Length

                Case TTF_LOCA
                    'write LOCA table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byLOCA)
                    newtableTYPES(numTables) = TTF_LOCA
                    newtableChecksum(numTables) = tableLOCAchecksum
                    newtableLengths(numTables) = byLOCA.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byLOCA.Length

                Case TTF_HMTX
                    'write HMTX table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byHMTX)
                    newtableTYPES(numTables) = TTF_HMTX
                    newtableChecksum(numTables) = tableHMTXchecksum
                    newtableLengths(numTables) = byHMTX.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byHMTX.Length

                Case TTF_MAXP
                    'write MAXP table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byMAXP)
                    newtableTYPES(numTables) = TTF_MAXP
                    newtableChecksum(numTables) = tableMAXPchecksum
                    newtableLengths(numTables) = byMAXP.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byMAXP.Length

                Case TTF_HHEA
                    'write HHEA table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byHHEA)
                    newtableTYPES(numTables) = TTF_HHEA
                    newtableChecksum(numTables) = tableHHEAchecksum
                    newtableLengths(numTables) = byHHEA.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byHHEA.Length

                Case TTF_HEAD
                    'write HEAD table
                    headPosition = filePosW 'save position for this table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byHEAD)
                    newtableTYPES(numTables) = TTF_HEAD
                    newtableChecksum(numTables) = tableHEADchecksum
                    newtableLengths(numTables) = byHEAD.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byHEAD.Length

                Case TTF_NAME
                    'write NAME table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byNAME)
                    newtableTYPES(numTables) = TTF_NAME
                    newtableChecksum(numTables) = tableNAMEchecksum
                    newtableLengths(numTables) = byNAME.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byNAME.Length

                Case TTF_POST
                    'write POST table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byPOST)
                    newtableTYPES(numTables) = TTF_POST
                    newtableChecksum(numTables) = tablePOSTchecksum
                    newtableLengths(numTables) = byPOST.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byPOST.Length

                Case TTF_CMAP
                    'write CMAP table
                    Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byCMAP)
                    newtableTYPES(numTables) = TTF_CMAP
                    newtableChecksum(numTables) = tableCMAPchecksum
                    newtableLengths(numTables) = byCMAP.Length
                    newtableOffsets(numTables) = filePosW
                    numTables = numTables + 1
                    filePosW = filePosW + byCMAP.Length

                Case Else
                    bOK = TTFfile_IsTableOptional(tableTypes(iTable))
                    If bOK = False Then 'copy a required table unchanged
                        Dim byOtherTable(tableLengthVals(iTable) - 1) As Byte
                        Call FileNum_Binary_GetBytes(fTTF, tableOffsetVals(iTable), _
                                                           tableLengthVals(iTable), byOtherTable)
                        Call FileNum_Binary_PutBytes(fNewTTF, filePosW, byOtherTable)
                        newtableTYPES(numTables) = tableTypes(iTable)
                        newtableChecksum(numTables) = tableChecksums(iTable)
                        newtableLengths(numTables) = tableLengthVals(iTable)
                        newtableOffsets(numTables) = filePosW
                        numTables = numTables + 1
                        filePosW = filePosW + tableLengthVals(iTable)
                    End If

            End Select
            Call TTF_PadTo4ByteBoundary(fNewTTF, filePosW)
        Next iTable

        'recalc the Directory offsets (and lengths?) for new file
        Dim highIndexUsed As Integer = 12   'used to find where to stop reading bytes for the file checksum

        Dim offsetTableBytes(3) As Byte
        ' numTables can be lower than the source count because optional tables are dropped.
        Call TTF_SetOffsetTableCounts(byOffsetTable, numTables)
        highIndexUsed = 12
        ' Each 16-byte entry holds tag, checksum, offset and length, each 4 bytes big-endian.
        ' Entry n starts at 12 + 16 * n, so entry 1 starts at 28.
        For iTable = 0 To numTables - 1
            'write <tag> field, which is the Table Type string (CMAP/HEAD/etc)
            For iChar = 0 To 3
                ' Each tag must be a 4-character ASCII string; each character is stored as a
                ' single byte.
                byOffsetTable(highIndexUsed + iChar) = CByte(Asc(Mid(newtableTYPES(iTable), iChar + 1, 1)))
            Next

            highIndexUsed = highIndexUsed + 4
            offsetTableBytes = BitConverter.GetBytes(newtableChecksum(iTable))
            Array.Reverse(offsetTableBytes) 'turn into Big-Endian order
            Array.Copy(offsetTableBytes, 0, byOffsetTable, highIndexUsed, offsetTableBytes.Length)
            highIndexUsed = highIndexUsed + 4
            ' Write positions are 1-based because the header was written at position 1, but a
            ' table directory holds 0-based offsets, so 1 is subtracted. With 9 tables the header
            ' is 12 + 9 * 16 = 156 bytes. The first table is written at position 157 and recorded
            ' as offset 156.
            offsetTableBytes = BitConverter.GetBytes(CInt(newtableOffsets(iTable) - 1))
            Array.Reverse(offsetTableBytes) 'turn into Big-Endian order
            Array.Copy(offsetTableBytes, 0, byOffsetTable, highIndexUsed, offsetTableBytes.Length)
            '
            highIndexUsed = highIndexUsed + 4
            offsetTableBytes = BitConverter.GetBytes(newtableLengths(iTable))
            Array.Reverse(offsetTableBytes) 'turn into Big-Endian order
            Array.Copy(offsetTableBytes, 0, byOffsetTable, highIndexUsed, offsetTableBytes.Length)
            'increment for next table
            highIndexUsed = highIndexUsed + 4
        Next

        'write the offset table
        Call FileNum_Binary_PutBytes(fNewTTF, 1, byOffsetTable)

        'calculate/write the file-checksum to the file
        'remove current file checksum from byte array
        Dim bySetNullChkSum(3) As Byte
        ' checkSumAdjustment must be zero while the file checksum is summed, or the old value
        ' would be counted in the new one.
        Call FileNum_Binary_PutBytes(fNewTTF, headPosition + 8, bySetNullChkSum) 'zero out the checkSumAdjustment (offset 8 of the HEAD table)

        'get the file checksum as UINT32 
        Dim lenFILEnew As Long = FileNum_GetFileSize(fNewTTF)
        Dim bySubsetFont(lenFILEnew - 1) As Byte '0-based
        Call FileNum_Binary_GetBytes(fNewTTF, 1, lenFILEnew, bySubsetFont)

        Dim fileCHECKsum As UInt32 = TTF_CalculateFileChecksum(bySubsetFont, bySubsetFont.Length)

        'FileChecksum must be written in big Endian order to the checkSumAdjustment of the HEAD table
        Dim checkSumBytes(3) As Byte
        checkSumBytes = BitConverter.GetBytes(fileCHECKsum) 'get the file-checksum
        Array.Reverse(checkSumBytes) 'turn into Big-Endian order
        ' bySubsetFont is 0-based while headPosition is a 1-based file position, so byte 8 of the
        ' HEAD table sits at index headPosition + 7.
        Array.Copy(checkSumBytes, 0, bySubsetFont, headPosition + 8 - 1, checkSumBytes.Length) 'write the file-checksum

        'write the file
        Call FileNum_Binary_PutBytes(fNewTTF, 1, bySubsetFont)

        'close the font file on disk
        Call FileNum_Close(fTTF)
        '
        Call File_Delete(newTTFfileName)
        'write the subset font to disk
        Call FileMem_CommitToDisk(fNewTTF, newTTFfileName)
        'close the new font file in memory
        Call FileNum_Close(fNewTTF)

        Return True
    End Function

    ''' <summary>
    ''' inpTables and inpTableTypes are parallel arrays of equal length. Unlike the subset writer,
    ''' this one uses 0-based array indexes as offsets, so they go into the directory as they are.
    ''' Returns True whenever it does not throw.
    ''' </summary>
    Public Function TTF_WriteTablesToStream(ByRef inpTables() As TTF_TableBytes, _
                                            ByRef inpTableTypes() As String, _
                                            ByVal inpStreamToWriteTo As Stream) As Boolean
        Dim numTables As Integer = inpTables.Length
        Dim newFILE(0) As Byte  '0-based

        ' Example: 9 tables give a 12 + 9 * 16 = 156-byte header, so the first table starts at
        ' index 156.
        Dim FileHeaderSize As Integer = 12 + (numTables * 16) 'byte-length of file directory-entry
        Dim totalFileSize As Integer = FileHeaderSize
        'find the total size of the font-file so room can be made for it
        For iTable = 0 To numTables - 1
            totalFileSize = totalFileSize + ((inpTables(iTable).ByteArray.Length + 3) And Not 3)
        Next iTable

        'allocate room for table-bytes
        ReDim newFILE(totalFileSize - 1)

        'create arrays to hold each table-info
        Dim tableOffsets(numTables - 1) As Integer '0-based
        Dim tableChecksums(numTables - 1) As UInt32 '0-based
        Dim tableLength(numTables - 1) As Integer '0-based

        'build directory-info for each table
        Dim fileIndex As Integer = FileHeaderSize
        Dim positionHead As Integer = 0
        For iTable = 0 To numTables - 1
            If inpTableTypes(iTable) = TTF_HEAD Then positionHead = fileIndex
            'save table info
            tableOffsets(iTable) = fileIndex
            tableLength(iTable) = inpTables(iTable).ByteArray.Length
            ' Table checksums are taken from the input arrays; for HEAD a copy with the
            ' checkSumAdjustment zeroed is used.
            Dim bySumTable() As Byte = inpTables(iTable).ByteArray
            If inpTableTypes(iTable) = TTF_HEAD Then
                bySumTable = CType(bySumTable.Clone(), Byte())
                Array.Clear(bySumTable, 8, 4)
            End If
            tableChecksums(iTable) = TTF_CalculateTableChecksum(bySumTable, bySumTable.Length)
            'copy the full table to the new file
            Array.Copy(inpTables(iTable).ByteArray, 0, _
                       newFILE, fileIndex, inpTables(iTable).ByteArray.Length)
            fileIndex = fileIndex + ((inpTables(iTable).ByteArray.Length + 3) And Not 3)
        Next iTable

        'set the font-file header
        If Not newFILE.Length = fileIndex - 1 Then ReDim Preserve newFILE(fileIndex - 1)
        Dim fontDirectoryBytes(0) As Byte
        ' The header is built after the tables are placed because it needs their offsets, lengths
        ' and checksums.
        TTF_BuildFileHeader(fontDirectoryBytes, inpTableTypes, tableChecksums, tableOffsets, tableLength)
        Array.Copy(fontDirectoryBytes, 0, newFILE, 0, fontDirectoryBytes.Length)

        'zero the checksum in the HEAD table (offset 8 of the table)
        Dim checkSumBytes(3) As Byte
        ' Zeroed before summing so the old adjustment is not counted in the new file checksum.
        Array.Copy(checkSumBytes, 0, newFILE, positionHead + 8, checkSumBytes.Length)

        'calc the file checksum and write it to the proper location
        Dim newFontFileCheckSum As UInt32 = TTF_CalculateFileChecksum(newFILE, newFILE.Length)
        Dim byteChkSum(3) As Byte
        byteChkSum = BitConverter.GetBytes(newFontFileCheckSum)
        Array.Reverse(byteChkSum) 'turn into Big-Endian order
        Array.Copy(byteChkSum, 0, newFILE, positionHead + 8, byteChkSum.Length)

        'write the new font into the stream
        inpStreamToWriteTo.Position = 0
        inpStreamToWriteTo.Write(newFILE, 0, newFILE.Length)

        Return True
    End Function

    ''' <summary>
    ''' Writes numTables and the search fields after it (searchRange, entrySelector, rangeShift)
    ''' into bytes 4-11 of a font's Offset Table.
    ''' </summary>
    Private Sub TTF_SetOffsetTableCounts(ByRef fileHeaderBytes() As Byte, ByVal numTables As Integer)
        ' Example: if TTF_GetLargestPowerOf2 returns 8 for 9 tables, then searchRange = 128,
        ' entrySelector = 3 and rangeShift = 144 - 128 = 16.
        Dim largestPowerOf2 As Integer = CInt(TTF_GetLargestPowerOf2(numTables))
        Dim searchRange As Integer = 16 * largestPowerOf2
        ' Math.Log works in Double and CInt rounds to the nearest integer, so a result such as
        ' 2.9999 still becomes 3.
        Dim entrySelector As Integer = CInt(Math.Log(largestPowerOf2, 2))
        Dim rangeShift As Integer = 16 * numTables - searchRange
        ' These 16-bit fields pass throwaway zeros for the first two output bytes, so only the low
        ' two bytes of each value land in the header, high byte first.
        Call TTF_4BytesFromLONG(numTables, 0, 0, fileHeaderBytes(4), fileHeaderBytes(5))
        Call TTF_4BytesFromLONG(searchRange, 0, 0, fileHeaderBytes(6), fileHeaderBytes(7))
        Call TTF_4BytesFromLONG(entrySelector, 0, 0, fileHeaderBytes(8), fileHeaderBytes(9))
        Call TTF_4BytesFromLONG(rangeShift, 0, 0, fileHeaderBytes(10), fileHeaderBytes(11))
    End Sub

    ''' <summary>
    ''' Writes zeros at the 1-based fileOffset up to the next 4-byte boundary and moves fileOffset
    ''' there, so the next table starts aligned.
    ''' </summary>
    Private Sub TTF_PadTo4ByteBoundary(ByVal fileNum As Long, ByRef fileOffset As Long)
        If (fileOffset - 1) Mod 4 = 0 Then Exit Sub
        Dim padBytes(CInt(3 - (fileOffset - 1) Mod 4)) As Byte
        FileNum_Binary_PutBytes(fileNum, fileOffset, padBytes)
        fileOffset += padBytes.Length
    End Sub

    Private Sub TTF_BuildFileHeader(ByRef fileHeaderBytes() As Byte, _
                                    ByRef inpTableTypes() As String, _
                                    ByRef inpTableChecksums() As UInt32, _
                                    ByRef inpTableOffsets() As Integer, _
                                    ByRef inpTableLengths() As Integer)
        'builds the Offset Table and Table Directory of a font file
        Dim numTables As Integer = inpTableTypes.Length
        Dim headerSize As Integer = 12 + numTables * 16

        ReDim fileHeaderBytes(headerSize - 1)

        'version 1.0
        fileHeaderBytes(0) = 0
        fileHeaderBytes(1) = 1
        fileHeaderBytes(2) = 0
        fileHeaderBytes(3) = 0

        Dim iPos As Integer
        Dim iTable As Integer
        Call TTF_SetOffsetTableCounts(fileHeaderBytes, numTables)

        'write the Table Directory entries
        iPos = 12
        For iTable = 0 To numTables - 1
            ' Each table type must have at least four characters; only the first four are written.
            fileHeaderBytes(iPos + 0) = CByte(Asc(inpTableTypes(iTable)(0)))
            fileHeaderBytes(iPos + 1) = CByte(Asc(inpTableTypes(iTable)(1)))
            fileHeaderBytes(iPos + 2) = CByte(Asc(inpTableTypes(iTable)(2)))
            fileHeaderBytes(iPos + 3) = CByte(Asc(inpTableTypes(iTable)(3)))
            iPos = iPos + 4
            Call TTF_4BytesFromLONG(inpTableChecksums(iTable), fileHeaderBytes(iPos + 0), fileHeaderBytes(iPos + 1), fileHeaderBytes(iPos + 2), fileHeaderBytes(iPos + 3))
            iPos = iPos + 4
            Call TTF_4BytesFromLONG(inpTableOffsets(iTable), fileHeaderBytes(iPos + 0), fileHeaderBytes(iPos + 1), fileHeaderBytes(iPos + 2), fileHeaderBytes(iPos + 3))
            iPos = iPos + 4
            Call TTF_4BytesFromLONG(inpTableLengths(iTable), fileHeaderBytes(iPos + 0), fileHeaderBytes(iPos + 1), fileHeaderBytes(iPos + 2), fileHeaderBytes(iPos + 3))
            iPos = iPos + 4
        Next
    End Sub

End Module
