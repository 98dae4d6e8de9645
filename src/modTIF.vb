Imports System.Drawing
Imports System.Drawing.Imaging
Partial Module modTIF
    Private CCITT_InitComplete As Boolean
    Private Const CCITT_Group4code_V0 As String = "1"
    Private Const CCITT_Group4code_VL1 As String = "010"
    Private Const CCITT_Group4code_VL2 As String = "000010"
    Private Const CCITT_Group4code_VL3 As String = "0000010"
    Private Const CCITT_Group4code_VR1 As String = "011"
    Private Const CCITT_Group4code_VR2 As String = "000011"
    Private Const CCITT_Group4code_VR3 As String = "0000011"
    Private Const CCITT_Group4code_Horz As String = "001"
    Private Const CCITT_Group4code_Pass As String = "0001"
    ''' <summary>
    ''' TIFF tag numbers as they appear in IFD entries. The TIFF format fixes these values.
    ''' </summary>
    Private Const TIF_FieldType_NewSubFileType As Integer = 254
    Private Const TIF_FieldType_SubFileType As Integer = 255
    Private Const TIF_FieldType_ImageWidth As Integer = 256
    Private Const TIF_FieldType_ImageHeight As Integer = 257
    Private Const TIF_FieldType_BitsPerSample As Integer = 258
    Private Const TIF_FieldType_Compression As Integer = 259
    Private Const TIF_FieldType_PhotoInterpret As Integer = 262
    Private Const TIF_FieldType_ThreshHolding As Integer = 263
    Private Const TIF_FieldType_CellWidth As Integer = 264
    Private Const TIF_FieldType_CellHeight As Integer = 265
    Private Const TIF_FieldType_FillOrder As Integer = 266
    Private Const TIF_FieldType_DocumentName As Integer = 269
    Private Const TIF_FieldType_ImageDescription As Integer = 270
    Private Const TIF_FieldType_Make As Integer = 271
    Private Const TIF_FieldType_Model As Integer = 272
    Private Const TIF_FieldType_StripOffsets As Integer = 273
    Private Const TIF_FieldType_Orientation As Integer = 274
    Private Const TIF_FieldType_SamplesPerPixel As Integer = 277
    Private Const TIF_FieldType_RowsPerStrip As Integer = 278
    Private Const TIF_FieldType_StripByteCounts As Integer = 279
    Private Const TIF_FieldType_MinSampleValue As Integer = 280
    Private Const TIF_FieldType_MaxSampleValue As Integer = 281
    Private Const TIF_FieldType_XResolution As Integer = 282
    Private Const TIF_FieldType_YResolution As Integer = 283
    Private Const TIF_FieldType_PlanarConfig As Integer = 284
    Private Const TIF_FieldType_PageName As Integer = 285
    Private Const TIF_FieldType_XPosition As Integer = 286
    Private Const TIF_FieldType_YPosition As Integer = 287
    Private Const TIF_FieldType_FreeOffsets As Integer = 288
    Private Const TIF_FieldType_FreeByteCounts As Integer = 289
    Private Const TIF_FieldType_GrayResponseUnit As Integer = 290
    Private Const TIF_FieldType_GrayResponseCurve As Integer = 291
    Private Const TIF_FieldType_T4Options As Integer = 292
    Private Const TIF_FieldType_T6Options As Integer = 293
    Private Const TIF_FieldType_ResolutionUnit As Integer = 296
    Private Const TIF_FieldType_PageNumber As Integer = 297
    Private Const TIF_FieldType_TransferFunction As Integer = 301
    Private Const TIF_FieldType_Software As Integer = 305
    Private Const TIF_FieldType_DateTime As Integer = 306
    Private Const TIF_FieldType_Artist As Integer = 315
    Private Const TIF_FieldType_HostComputer As Integer = 316
    Private Const TIF_FieldType_Predictor As Integer = 317
    Private Const TIF_FieldType_WhitePoint As Integer = 318
    Private Const TIF_FieldType_PrimaryChroms As Integer = 319
    Private Const TIF_FieldType_ColorMap As Integer = 320
    Private Const TIF_FieldType_HalfToneHints As Integer = 321
    Private Const TIF_FieldType_TileWidth As Integer = 322
    Private Const TIF_FieldType_TileHeight As Integer = 323
    Private Const TIF_FieldType_TileOffsets As Integer = 324
    Private Const TIF_FieldType_TileByteCounts As Integer = 325
    Private Const TIF_FieldType_InkSet As Integer = 332
    Private Const TIF_FieldType_InkNames As Integer = 333
    Private Const TIF_FieldType_NumberOfInks As Integer = 334
    Private Const TIF_FieldType_DotRange As Integer = 336
    Private Const TIF_FieldType_TargetPrinter As Integer = 337
    Private Const TIF_FieldType_ExtraSamples As Integer = 338
    Private Const TIF_FieldType_SampleFormat As Integer = 339
    Private Const TIF_FieldType_SMinSampleValue As Integer = 340
    Private Const TIF_FieldType_SMaxSampleValue As Integer = 341
    Private Const TIF_FieldType_TransferRange As Integer = 342
    Private Const TIF_FieldType_JPGProc As Integer = 512
    Private Const TIF_FieldType_JPGichangeFmt As Integer = 513
    Private Const TIF_FieldType_JPGichangeFmtLen As Integer = 514
    Private Const TIF_FieldType_JPGRestartInterval As Integer = 515
    Private Const TIF_FieldType_JPGLosslessPreds As Integer = 517
    Private Const TIF_FieldType_JPGPointTransforms As Integer = 518
    Private Const TIF_FieldType_JPGQTables As Integer = 519
    Private Const TIF_FieldType_JPGDCTables As Integer = 520
    Private Const TIF_FieldType_JPGACTables As Integer = 521
    Private Const TIF_FieldType_YCbCrCoefficients As Integer = 529
    Private Const TIF_FieldType_YCbCrSubSampling As Integer = 530
    Private Const TIF_FieldType_YCbCrPositioning As Integer = 531
    Private Const TIF_FieldType_RefBlackWhite As Integer = 532
    Private Const TIF_FieldType_StripRowCounts As Integer = 559
    Private Const TIF_FieldType_XMP As Integer = 700
    Private Const TIF_FieldType_Copyright As Integer = 33432
    Private Const TIF_FieldType_ExifIFD As Integer = 34665
    Private Const TIF_FieldType_ICCprofile As Integer = 34675
    Private Const TIF_FieldType_OPIimageID As Integer = 32781
    Private Const TIF_FieldType_MixedRasterImageLayer As Integer = 34732
    ''' <summary>
    ''' TIFF field type codes.
    ''' </summary>
    Private Const TIF_DataType_Byte As Byte = 1
    Private Const TIF_DataType_ASCII As Byte = 2
    Private Const TIF_DataType_Short As Byte = 3
    Private Const TIF_DataType_Long As Byte = 4
    Private Const TIF_DataType_Rational As Byte = 5
    Private Const TIF_DataType_SByte As Byte = 6
    Private Const TIF_DataType_Undefined As Byte = 7
    Private Const TIF_DataType_SShort As Byte = 8
    Private Const TIF_DataType_SLong As Byte = 9
    Private Const TIF_DataType_SRational As Byte = 10
    Private Const TIF_DataType_Float As Byte = 11
    Private Const TIF_DataType_Double As Byte = 12
    ''' <summary>
    ''' Values of the TIFF Compression tag; 4 is the Group 4 data handled below.
    ''' </summary>
    Private Const TIF_Compression_None As Integer = 1
    Private Const TIF_Compression_Huffman As Integer = 2
    Private Const TIF_Compression_Group3 As Integer = 3
    Private Const TIF_Compression_Group4 As Integer = 4
    Private Const TIF_Compression_LZW As Integer = 5
    Private Const TIF_Compression_Jpeg_Old As Integer = 6
    Private Const TIF_Compression_Jpeg As Integer = 7
    Private Const TIF_Compression_NeXT As Integer = 32766
    Private Const TIF_Compression_PackBits As Integer = 32773
    Private Const TIF_Compression_ThunderScan As Integer = 32809
    Private Const TIF_Compression_ZIP As Integer = 32946
    Private Const TIF_Compression_SGILog32 As Integer = 34676
    Private Const TIF_Compression_SGILog24 As Integer = 34677
    ''' <summary>
    ''' Index n holds 2 ^ n. The last entry needs the UI suffix because it exceeds Integer.MaxValue.
    ''' </summary>
    Private CCITT_TwoPowersUINT() As UInteger = {1, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024, 2048, 4096, 8192,
                                                 16384, 32768, 65536, 131072, 262144, 524288, 1048576, 2097152, 4194304, 8388608,
                                                 16777216, 33554432, 67108864, 134217728, 268435456, 536870912, 1073741824, 2147483648UI}
    ''' <summary>
    ''' Index n holds the weight of bit n within a byte.
    ''' </summary>
    Private CCITT_TwoPowersBYTE() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
    ''' <summary>
    ''' Indices 0 to 63 hold terminating codes for runs of that length, and 64 to 103 hold makeup
    ''' codes for (index - 63) * 64, i.e. 64 to 2560.
    ''' </summary>
    Private CCITT_HuffmanCodesW(0 To 103) As String
    Private CCITT_HuffmanCodesB(0 To 103) As String
    ''' <summary>
    ''' These must mirror the string tables entry by entry, because decoding compares these bits but
    ''' advances by the string lengths.
    ''' </summary>
    Private CCITT_Bits_HuffmanCodesW(0 To 103) As System.Collections.BitArray
    Private CCITT_Bits_HuffmanCodesB(0 To 103) As System.Collections.BitArray
    ''' <summary>
    ''' Each array holds the same bits as the string constant of the same name, first bit first, so
    ''' change both together.
    ''' </summary>
    Private CCITT_Group4CodeBits_V0 As New BitArray(New Boolean() {True})
    Private CCITT_Group4CodeBits_VL1 As New BitArray(New Boolean() {False, True, False})
    Private CCITT_Group4CodeBits_VL2 As New BitArray(New Boolean() {False, False, False, False, True, False})
    Private CCITT_Group4CodeBits_VL3 As New BitArray(New Boolean() {False, False, False, False, False, True, False})
    Private CCITT_Group4CodeBits_VR1 As New BitArray(New Boolean() {False, True, True})
    Private CCITT_Group4CodeBits_VR2 As New BitArray(New Boolean() {False, False, False, False, True, True})
    Private CCITT_Group4CodeBits_VR3 As New BitArray(New Boolean() {False, False, False, False, False, True, True})
    Private CCITT_Group4CodeBits_Horz As New BitArray(New Boolean() {False, False, True})
    Private CCITT_Group4CodeBits_Pass As New BitArray(New Boolean() {False, False, False, True})
    '--- Requires bitstring passed with following format:
    '      Black or white (W or B) runlength is assumed unless RunIsBlack is set 
    '      to TRUE.  All leading zeros must be inserted because BitStringIndex
    '      should be proceeding from the leftmost bit

    '    Returns False if error, otherwise sets theRunLength and numBitsRead
    '    Example:  call procedure with bitstring = "000101011" and num bits to read and theRunLength = 0,
    '      procedure would set theRunLength = 13 and numBitsRead = 9, else 
    '      if bitstring = "000000000001011" would set theRunLength = -1 and
    '      numBitsRead = 12.
    Public Function CCITT_Bits_GetHuffmanRunLength(bitString As BitArray, currPos As Integer, RunIsBlack As Boolean, ByRef theRunLength As Integer, ByRef numBitsRead As Integer) As Boolean
        Dim x, intWhatWLen As Integer
        CCITT_InitConstants()
        numBitsRead = 0
        Dim runLengthSum As Integer = 0

        Dim rtnBool As Boolean = True

        ' Same end-of-line rule as in CCITT_GetHuffmanRunLength.
        If BitArray_CompareToString(bitString, currPos, "00000000000") Then
            intWhatWLen = BitArray_Instr(currPos, bitString, True, False)
            numBitsRead = intWhatWLen - currPos + 1
            theRunLength = -1
            Return False
        End If

        Do
            If RunIsBlack Then
                For x = 0 To 103
                    intWhatWLen = Len(CCITT_HuffmanCodesB(x))
                    ' The advance uses the string table's length, so each CCITT_HuffmanCodesB
                    ' entry must hold the same code as the BitArray entry at that index.
                    If BitArray_CompareSection(bitString, currPos, CCITT_Bits_HuffmanCodesB(x), 0, CCITT_Bits_HuffmanCodesB(x).Length) Then
                        If x < 64 Then
                            runLengthSum += x
                            numBitsRead += intWhatWLen
                            Exit Do
                        End If
                        ' Same makeup handling as the string version: index x adds (x - 63) * 64
                        ' and reading continues.
                        runLengthSum += ((x - 63) * 64)
                        currPos += intWhatWLen
                        numBitsRead += intWhatWLen
                        Continue Do
                    End If
                Next
                rtnBool = False
                Exit Do
            Else
                For x = 0 To 103
                    intWhatWLen = Len(CCITT_HuffmanCodesW(x))
                    ' As above, CCITT_HuffmanCodesW and CCITT_Bits_HuffmanCodesW must agree entry
                    ' by entry.
                    If BitArray_CompareSection(bitString, currPos, CCITT_Bits_HuffmanCodesW(x), 0, CCITT_Bits_HuffmanCodesW(x).Length) Then
                        If x < 64 Then
                            runLengthSum += x
                            numBitsRead += intWhatWLen
                            Exit Do
                        End If
                        runLengthSum += ((x - 63) * 64)
                        currPos += intWhatWLen
                        numBitsRead += intWhatWLen
                        Continue Do
                    End If
                Next
                rtnBool = False
                Exit Do
            End If
        Loop
        theRunLength = runLengthSum
        Return rtnBool
    End Function

    '--- Requires bitstring passed with following format:
    '      Black or white (W or B) runlength is assumed unless RunIsBlack is set 
    '      to TRUE.  All leading zeros must be inserted because BitStringIndex
    '      should be proceeding from the leftmost bit

    '    Returns False if error, otherwise sets theRunLength and numBitsRead
    '    Example:  call procedure with bitstring = "000101011" and num bits to read and theRunLength = 0,
    '      procedure would set theRunLength = 13 and numBitsRead = 9, else 
    '      if bitstring = "000000000001011" would set theRunLength = -1 and
    '      numBitsRead = 12.
    Public Function CCITT_GetHuffmanRunLength(ByRef bitString As String, currPos As Integer, RunIsBlack As Boolean, ByRef theRunLength As Integer, ByRef numBitsRead As Integer) As Boolean
        Dim x As Integer
        Dim intWhatWLen As Integer
        ' The code tables below are read only after this call.
        CCITT_InitConstants()
        numBitsRead = 0
        Dim runLengthSum As Integer = 0

        Dim rtnBool As Boolean = True

        ' Eleven zeros at currPos are taken as end of line. The run is set to -1, the result is
        ' False, and numBitsRead counts the zeros up to and including the next 1, e.g. 12 for
        ' "000000000001".
        If Mid(bitString, currPos, 11) = "00000000000" Then
            intWhatWLen = InStr(currPos, bitString, "1")
            numBitsRead = intWhatWLen - currPos + 1
            theRunLength = -1
            Return False
        End If

        Do
            If RunIsBlack Then
                For x = 0 To 103
                    intWhatWLen = Len(CCITT_HuffmanCodesB(x))
                    If Mid(bitString, currPos, intWhatWLen) = CCITT_HuffmanCodesB(x) Then
                        ' Indices below 64 are terminating codes whose index is the run length
                        ' itself.
                        If x < 64 Then
                            runLengthSum += x
                            numBitsRead += intWhatWLen
                            Exit Do
                        End If
                        ' Indices 64 to 103 are makeup codes worth (x - 63) * 64, from 64 at index
                        ' 64 to 2560 at index 103. Reading continues after them, because only a
                        ' code below 64 ends the run.
                        runLengthSum += ((x - 63) * 64)
                        currPos += intWhatWLen
                        numBitsRead += intWhatWLen
                        Continue Do
                    End If
                Next
                ' No code matched, which also happens when Mid returns fewer characters near the
                ' end of the string. Any makeup sum and bits already consumed are still handed
                ' back along with False.
                rtnBool = False
                Exit Do
            Else
                For x = 0 To 103
                    intWhatWLen = Len(CCITT_HuffmanCodesW(x))
                    If Mid(bitString, currPos, intWhatWLen) = CCITT_HuffmanCodesW(x) Then
                        If x < 64 Then
                            runLengthSum += x
                            numBitsRead += intWhatWLen
                            Exit Do
                        End If
                        runLengthSum += ((x - 63) * 64)
                        currPos += intWhatWLen
                        numBitsRead += intWhatWLen
                        Continue Do
                    End If
                Next
                rtnBool = False
                Exit Do
            End If
        Loop
        theRunLength = runLengthSum
        Return rtnBool
    End Function

    '--- Given the runlength and the color, this function will create the
    '      BitString required for the MMR Huffman code for the Black or White
    '      runlength, then return the bitstring.  The bitstring is appended with
    '      BitString until 12 bits before an EOF if runLength = -1 which indicates
    '      that the previous run ended with a 11 zero bits.  This allows for
    '      the last 12 bits to be the EOF and all scanlines are byte aligned by
    '      adding zeros.
    Public Function CCITT_Bits_GetHuffmanRunLengthCode(runLength As Integer, RunIsBlack As Boolean, ByRef bitString As String) As System.Collections.BitArray
        CCITT_InitConstants()
        Dim runLengthRemainder As Integer
        Dim runLengthUsed As Integer
        Dim wString As New BitArray(0)
        Do
            '--- When run length > 63 then the coded bytes = "xxxx 1101 hhhh 11" for white 
            '      and "xxxx 1100 hhhh 11" for black where xxxx is the code for the 
            '      remainder (run length mod 64) hhhh is the part of the code sequence
            '      representing x * 64, the first 4 zeros are added only for white runs
            '      for byte aligning.  If the run length is > 2560, then the largest
            '      value for hhhh is 1001 (x=q0).  Each component has to be byte aligned.
            If runLength <= 63 Then
                Exit Do
            End If
            ' 2560 is the largest makeup value (index 103), so longer runs are split into repeated
            ' 2560 codes.
            If runLength > 2560 Then
                runLengthUsed = 2560
            Else
                ' Same split as the string version: 3000 becomes 2560, then 384, then a
                ' terminating 56.
                runLengthRemainder = runLength Mod 64
                runLengthUsed = runLength - runLengthRemainder
            End If
            If Not RunIsBlack Then
                ' runLengthUsed is a multiple of 64, so the index is exact.
                BitArray_Append(wString, CCITT_Bits_HuffmanCodesW(CInt((runLengthUsed / 64) + 63)))
            Else
                BitArray_Append(wString, CCITT_Bits_HuffmanCodesB(CInt((runLengthUsed / 64) + 63)))
            End If
            runLength = runLength - runLengthUsed
        Loop
        If runLength < 0 Then
            '--- Put EOF code since run length = -1 at current bitpos leaving 12 bits
            '      remaining, adding zeros before EOF code so scan line is byte aligned.
            runLengthUsed = Len(bitString) + 12
            ' Same byte alignment as the string version: the length of bitString plus 12 is
            ' rounded up to a multiple of 8 with zeros.
            runLengthRemainder = runLengthUsed Mod 8
            runLengthUsed = 8 - runLengthRemainder
            If runLengthUsed <> 8 Then BitArray_AppendString(wString, StrDup(runLengthUsed, "0"))
            BitArray_AppendString(wString, "000000000001") '--- EOF == 12 zeros then a 1
        Else
            runLengthUsed = runLength
            If Not RunIsBlack Then
                BitArray_Append(wString, CCITT_Bits_HuffmanCodesW(runLengthUsed))
            Else
                BitArray_Append(wString, CCITT_Bits_HuffmanCodesB(runLengthUsed))
            End If
        End If
        runLength = runLength - runLengthUsed
        Return wString
    End Function

    '--- Given the runlength and the color, this function will create the
    '      BitString required for the MMR Huffman code for the Black or White
    '      runlength, then return the bitstring.  The bitstring is appended with
    '      BitString until 12 bits before an EOF if runLength = -1 which indicates
    '      that the previous run ended with a 11 zero bits.  This allows for
    '      the last 12 bits to be the EOF and all scanlines are byte aligned by
    '      adding zeros.
    Public Function CCITT_GetHuffmanRunLengthCode(runLength As Integer, RunIsBlack As Boolean, ByRef bitString As String) As String
        CCITT_InitConstants()
        Dim runLengthRemainder As Integer
        Dim runLengthUsed As Integer
        Dim wString As String = ""
        Do
            '--- When run length > 63 then the coded bytes = "xxxx 1101 hhhh 11" for white 
            '      and "xxxx 1100 hhhh 11" for black where xxxx is the code for the 
            '      remainder (run length mod 64) hhhh is the part of the code sequence
            '      representing x * 64, the first 4 zeros are added only for white runs
            '      for byte aligning.  If the run length is > 2560, then the largest
            '      value for hhhh is 1001 (x=q0).  Each component has to be byte aligned.
            If runLength <= 63 Then
                Exit Do
            End If
            If runLength > 2560 Then
                runLengthUsed = 2560
            Else
                ' Example: 3000 first takes 2560 (index 103), then 440 gives 440 - 56 = 384 (index
                ' 69), leaving 56 for the terminating code.
                runLengthRemainder = runLength Mod 64
                runLengthUsed = runLength - runLengthRemainder
            End If
            If Not RunIsBlack Then
                ' runLengthUsed is a multiple of 64 here, so the division is exact and CInt does
                ' no rounding.
                wString += CCITT_HuffmanCodesW(CInt((runLengthUsed / 64) + 63))
            Else
                wString += CCITT_HuffmanCodesB(CInt((runLengthUsed / 64) + 63))
            End If
            runLength = runLength - runLengthUsed
        Loop
        ' A negative run leaves the loop at once, so wString is still empty and the padding
        ' depends on bitString alone, which is only measured and never changed.
        If runLength < 0 Then
            '--- Put EOF code since run length = -1 at current bitpos leaving 12 bits
            '      remaining, adding zeros before EOF code so scan line is byte aligned.
            runLengthUsed = Len(bitString) + 12
            ' Pads so that bitString, the zeros and the 12-bit EOF end on a byte boundary.
            ' Example: 21 bits already written gives 33 Mod 8 = 1, so 7 zeros are added, while 20
            ' bits gives 32 Mod 8 = 0 and no padding.
            runLengthRemainder = runLengthUsed Mod 8
            runLengthUsed = 8 - runLengthRemainder
            If runLengthUsed <> 8 Then wString += StrDup(runLengthUsed, "0")
            wString += "000000000001" '--- EOF == 12 zeros then a 1
        Else
            ' A run that is an exact multiple of 64 still ends with terminating code 0; for
            ' example, 128 gives index 65 and then index 0. The decoder keeps reading until it
            ' meets an index below 64.
            runLengthUsed = runLength
            If Not RunIsBlack Then
                wString += CCITT_HuffmanCodesW(runLengthUsed)
            Else
                wString += CCITT_HuffmanCodesB(runLengthUsed)
            End If
        End If
        runLength = runLength - runLengthUsed
        Return wString
    End Function

    '--- This function searches the passed prevLinePositions array and finds
    '      the current X position on the previous scanline.  The value of
    '      currentX should be zero when a new row is being scanned.
    '      a1 MUST be greater than the currentX position.  a0 must be
    '      less than or equal to the currentX position.  If the currentX
    '      value matches the position for prevLinePositions(x), then that
    '      is the B1 value since B1 > X.  B2 just follow B1, if B2 is still
    '      less than B1 then x was the last position on the line, so B1 and
    '      B2 should be one more than the last position on the line.
    Private Sub CCITT_GetGroup4B1andB2(currentX As Integer, ByRef prevLinePositions() As Integer, prevLinePositionCount As Integer, ByRef B1 As Integer, ByRef B2 As Integer, Optional B1indexMustBeODD As Boolean = False)
        Dim x, b1LastIndex, b1StartIndex, b1Pos, foundIndex As Integer
        Dim foundItem As Boolean
        x = currentX
        b1StartIndex = 0
        b1LastIndex = prevLinePositionCount - 1
        ' Requires prevLinePositions sorted ascending and prevLinePositionCount of at least 1. The
        ' start only moves to entries not greater than currentX, so every entry greater than
        ' currentX stays at or after b1StartIndex.
        Do
            b1Pos = (b1StartIndex + b1LastIndex) \ 2  '--- Get middle position
            foundIndex = prevLinePositions(b1Pos)
            If foundIndex > x Then
                b1LastIndex = b1Pos
            ElseIf foundIndex <= x Then
                b1StartIndex = b1Pos
            End If
            ' The window only needs narrowing, not an exact hit, because the linear scan below
            ' finishes the search. While the gap is 2 or more, the middle lies strictly inside it,
            ' so each pass shrinks the window.
            If b1LastIndex - b1StartIndex < 2 Then Exit Do
        Loop
        B1 = 0
        B2 = 0
        foundItem = False
        For x = b1StartIndex To prevLinePositionCount - 1
            foundIndex = prevLinePositions(x)
            ' An entry equal to currentX qualifies only when it is 0 or less, which lets a change
            ' at column 0 serve as B1 at the start of a row.
            If foundIndex > currentX Or (foundIndex = currentX And foundIndex < 1) Then
                If B1 < 1 Then
                    ' Parsed as (x Mod 2 = 1) = B1indexMustBeODD. Only odd indices are accepted
                    ' when the flag is True and only even ones when it is False, and the caller
                    ' passes RunIsBlack as the flag.
                    If x Mod 2 = 1 = B1indexMustBeODD Then
                        B1 = foundIndex
                        ' If B1 is the last entry, B2 stays 0 and is replaced below by the last
                        ' entry, which makes B2 equal to B1.
                        If x < prevLinePositionCount - 1 Then B2 = prevLinePositions(x + 1)
                        foundItem = True
                        Exit For
                    End If
                End If
            End If
        Next
        ' With no qualifying entry, B1 is the last change on the line and B2 is one past it. For
        ' example, a last entry of 1728 gives B1 = 1728 and B2 = 1729.
        If Not foundItem Then
            B1 = prevLinePositions(prevLinePositionCount - 1)
            B2 = B1 + 1
        Else
            If B2 < B1 Then B2 = prevLinePositions(prevLinePositionCount - 1)
        End If
    End Sub

    '--- Reads the next Group 4 (MMR) code at currPos and returns the run length
    '      it describes, relative to the changing elements of the previous line.
    '      Vertical and pass codes use B1 and B2, a horizontal code is followed
    '      by a Huffman run length.  isHCode is set once a horizontal run was read.
    Public Function CCITT_GetGroup4RunLength(ByRef bitString As String, currPos As Integer, RunIsBlack As Boolean, currX As Integer, ByRef prevLineLengths() As Integer, prevLineLengthCount As Integer, ByRef theRunLength As Integer, ByRef numBitsRead As Integer, ByRef isHCode As Boolean) As Boolean
        Dim isHorzCode, isPassCode, isVertCode As Boolean
        Dim VCodeHoffset, huffBitsRead, totalBitsRead, codeBitsRead, runLengthSum As Integer
        Dim B1, B2 As Integer
        Dim rtnBool As Boolean
        Do
            B1 = 0
            B2 = 0
            ' When isHCode comes in True, the mode code for this horizontal pair was already read,
            ' so only the next Huffman run is decoded. This function never clears isHCode, so the
            ' caller must reset it before the next mode code is expected.
            If Not isHCode Then
                rtnBool = CCITT_GetGroup4VCodeInfo(bitString, isPassCode, isHorzCode, isVertCode, VCodeHoffset, codeBitsRead, currPos)
                If Not rtnBool Then
                    theRunLength = 0
                    numBitsRead = 0
                    Return False
                End If
                totalBitsRead += codeBitsRead
                currPos += codeBitsRead
                CCITT_GetGroup4B1andB2(currX, prevLineLengths, prevLineLengthCount, B1, B2, RunIsBlack)
                If isVertCode Then
                    ' Example: currX = 10, B1 = 14 and VR1 (offset +1) give a run of 5, while VL2
                    ' (offset -2) would give 2.
                    runLengthSum += B1 - currX + VCodeHoffset
                    Exit Do
                End If
                ' A pass code adds the distance to B2 and moves the local currX there, then loops
                ' to read another code, so the run keeps growing until a vertical or horizontal
                ' code ends it. currX is passed by value, so the caller's position is unchanged.
                If isPassCode Then
                    runLengthSum += B2 - currX
                    currX = B2
                    Continue Do
                End If
                If Not isHorzCode Then
                    If Mid(bitString, currPos, 11) = "00000000000" Then
                        runLengthSum = -1
                        totalBitsRead = 12
                    End If
                    Exit Do
                End If
            End If
            ' codeBitsRead is reused here to receive the decoded run length, not a bit count. An
            ' end-of-line pattern makes this call return False, so it surfaces here as a failure
            ' with a zero run and zero bits.
            rtnBool = CCITT_GetHuffmanRunLength(bitString, currPos, RunIsBlack, codeBitsRead, huffBitsRead)
            If Not rtnBool Then
                theRunLength = 0
                numBitsRead = 0
                Return False
            End If
            runLengthSum += codeBitsRead
            totalBitsRead += huffBitsRead
            isHCode = True
            Exit Do
        Loop
        numBitsRead = totalBitsRead
        theRunLength = runLengthSum
        Return True
    End Function

    '--- Determines which Group 4 code starts at currPos: vertical (with its
    '      offset from B1), horizontal or pass.  Returns False if the bits
    '      do not form one of these codes.
    Private Function CCITT_GetGroup4VCodeInfo(ByRef bitString As String, ByRef isPassCode As Boolean, ByRef isHorzCode As Boolean, ByRef isVertCode As Boolean, ByRef VCodeHoffset As Integer, ByRef numBitsRead As Integer, Optional currPos As Integer = 1) As Boolean
        VCodeHoffset = 0
        isHorzCode = False
        isVertCode = False
        isPassCode = False
        ' The position of the first 1 after currPos selects the code. A 1 right at currPos is V0
        ' (1 bit), two zeros before it is horizontal "001", and three zeros is pass "0001".
        Dim firstOnePos As Integer = InStr(currPos, bitString, "1")
        If firstOnePos = currPos Then
            numBitsRead = 1
            VCodeHoffset = 0
            isVertCode = True
            Return True
        ElseIf firstOnePos = currPos + 2 Then
            numBitsRead = 3
            VCodeHoffset = 0
            isHorzCode = True
            Return True
        ElseIf firstOnePos = currPos + 3 Then
            numBitsRead = 4
            VCodeHoffset = 0
            isPassCode = True
            Return True
        End If
        ' The remaining vertical codes are told apart by whether the bit after the first 1 is also
        ' 1: "011" is VR1 and "010" is VL1, and likewise at 6 and 7 bits. Example: "0000011" has
        ' its first 1 at relative position 6 and the second at 7, giving VR3 with 7 bits read.
        Dim secondOnePos As Integer = InStr(firstOnePos + 1, bitString, "1")
        If secondOnePos < 1 Then Return False
        ' Converted to 1-based offsets from currPos so they can be compared with the code lengths.
        firstOnePos = firstOnePos - currPos + 1
        secondOnePos = secondOnePos - currPos + 1
        If firstOnePos = 2 Then
            numBitsRead = 3
            If secondOnePos = 3 Then
                VCodeHoffset = 1
                isVertCode = True
            Else
                VCodeHoffset = -1
                isVertCode = True
            End If
            Return True
        ElseIf firstOnePos = 5 Then
            numBitsRead = 6
            If secondOnePos = 6 Then
                VCodeHoffset = 2
                isVertCode = True
            Else
                VCodeHoffset = -2
                isVertCode = True
            End If
            Return True
        ElseIf firstOnePos = 6 Then
            numBitsRead = 7
            If secondOnePos = 7 Then
                VCodeHoffset = 3
                isVertCode = True
            Else
                VCodeHoffset = -3
                isVertCode = True
            End If
            Return True
        Else
            ' Any other count of leading zeros, including 7 or more, is not a mode code.
            Return False
        End If
    End Function
End Module
