Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Partial Module modFileAPI

#Region " Stream Filter Methods "

    ''' <summary>
    ''' Whitespace, then the closing '&gt;' and opening '&lt;', are removed. An odd digit count is
    ''' padded with "0". Example "&lt;48 6 &gt;" becomes "4860", giving 0x48 and 0x60. Empty input
    ''' gives a zero-length array and a count of 0.
    ''' </summary>
    Public Function StreamFilter_AsciiHex_DecodeBytes(ByRef encodedBytes() As Byte, encodedByteCount As Integer, ByRef decodedBytes() As Byte, ByRef decodedByteCount As Integer) As Boolean

        'Remove whitespace
        Dim encBytesTemp(0) As Byte
        ' The delimiter checks below look at the first and last characters, so whitespace must be
        ' gone first.
        ArrayB_RemovePDFwhiteSpaceBytes(encodedBytes, encBytesTemp)

        'Convert bytes to string
        Dim encString As String = ArrayB_GetString(encBytesTemp, 0, encBytesTemp.Length)

        'Delete end of data char '>' and start of data char '<'
        If Right(encString, 1) = ">" Then encString = Left(encString, Len(encString) - 1)
        If Left(encString, 1) = "<" Then encString = Mid(encString, 2)

        'Ensure there is a multiple of 2 hex digits (even number), else append "0"
        If Len(encString) Mod 2 = 1 Then encString &= "0"

        'Convert each pair of hex digits to a byte
        Dim encStringByteCount As Integer = Len(encString)
        decodedByteCount = encStringByteCount \ 2
        ReDim decodedBytes(decodedByteCount - 1)

        Dim idx As Integer = 0
        For ii = 1 To encStringByteCount Step 2
            ' Mid is 1-based, so ii steps 1, 3, 5 and so on. A pair is at most "FF" = 255 and fits
            ' a Byte.
            decodedBytes(idx) = Val("&h" & Mid(encString, ii, 2))
            idx += 1
        Next

        Return (True)

    End Function

    ''' <summary>
    ''' The first 2 bytes are skipped as a zlib header: DeflateStream reads raw deflate only. The
    ''' trailing checksum is not checked here. A corrupt stream makes CopyTo throw
    ''' InvalidDataException, so True is returned only on success.
    ''' </summary>
    Public Function StreamFilter_Deflate_DecompressBytes(ByRef compressedBytes() As Byte, compressedByteCount As Integer, ByRef decompressedBytes() As Byte, ByRef decompressedByteCount As Integer) As Boolean

        decompressedByteCount = 0
        ' compressedByteCount must be at least 2. A smaller value gives a negative capacity, and
        ' MemoryStream throws ArgumentOutOfRangeException.
        Dim ms As New MemoryStream(compressedByteCount - 2)
        ms.Position = 0
        ms.Write(compressedBytes, 2, compressedByteCount - 2) '<- strips 2 bytes to allow DeflateStream to work
        ms.Flush()
        ms.Position = 0
        ' leaveOpen False: disposing ds also disposes ms.
        Dim ds As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Decompress, False)
        ds.Flush()
        Dim dsMemory As New MemoryStream
        ds.CopyTo(dsMemory)
        ms.Close()
        ms.Dispose()
        ds.Close()
        ds.Dispose()
        ' An empty result gives ReDim (-1), a zero-length array, and a count of 0.
        ReDim decompressedBytes(dsMemory.Length - 1)
        dsMemory.Position = 0
        dsMemory.Read(decompressedBytes, 0, decompressedBytes.Length)
        dsMemory.Close()
        dsMemory.Dispose()
        decompressedByteCount = decompressedBytes.Length
        Return (True)

    End Function

#Region " LZW Methods "

    ''' <summary>
    ''' The code given is the count before the add, so codes stay dense: 258, 259, and so on. Adding
    ''' a string already present makes Hashtable.Add throw ArgumentException.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_AddTableEntry(ByRef theDict As Hashtable, entryString As String)
        '===================================================================
        ' Desc:  Adds the string to the end of the Dictionary.
        '
        ' Parm(s): 
        '   entryString As String - The string to be added to the Dictionary.
        '
        ' Return:  None 
        '-------------------------------------------------------------------
        Dim keygen As Integer = theDict.Count
        theDict.Add(entryString, theDict.Count)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Codes 0-255 are the single bytes; the two Object keys below take codes 256 and 257, so the
    ''' first added string gets 258. An Object key never equals a String, so no lookup can return
    ''' 256 or 257.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_ClearDict(ByRef theDict As Hashtable)
        '===================================================================
        ' Desc:  Clears the Dictionary and sets it back to the original
        '        256 values representing the extended ASCII character set.
        '
        ' Parm(s):  None 
        '
        ' Return:  None 
        '-------------------------------------------------------------------
        theDict.Clear()

        ' So, we have to clear out and then refill Dictionary...
        ' fill Dictionary with 256 values representing the
        ' extended ASCII character set. 
        For ii As Integer = 0 To 255
            ' Lookups of one-char strings never read these entries, because FindMatchInDict
            ' returns Asc directly. They are here so the count, and so the next code, starts at
            ' 258.
            theDict.Add(CStr(Chr(ii)), theDict.Count)
        Next

        ' Dictionary entry for 256 and 257 represent
        ' a ClearTable and a StopCode...
        theDict.Add(New Object, theDict.Count)
        theDict.Add(New Object, theDict.Count)

        Exit Sub
    End Sub

    ''' <summary>
    ''' One-char strings map through Asc, which reverses Chr under the same code page. Longer
    ''' strings give their stored code or -1. Any exception in the lookup also gives -1. A Nothing
    ''' argument fails at inpChars.Length before the Try.
    ''' </summary>
    Public Function StreamFilter_LZW_CompressBytes_FindMatchInDict(ByRef theDict As Hashtable, inpChars As String) As Integer
        '===================================================================
        ' Desc:  Checks the string parameter against the Dictionary.
        '
        ' Parm(s):
        '   inpChars As String - String to be checked against the Dictionary.
        '
        ' Return:  
        '   RetVal As Integer - Returns the position of the match in the 
        '                       Dictionary or -1 if no match was found.
        '-------------------------------------------------------------------  
        Dim retVal As Integer
        If inpChars.Length = 1 Then
            retVal = Asc(inpChars)
        Else
            Dim tV As Object = Nothing
            Dim tVInt As Integer
            Try
                If theDict.ContainsKey(inpChars) = False Then
                    retVal = -1
                    Return (retVal)
                End If
                tV = theDict.Item(inpChars)
                If IsNothing(tV) Then
                    retVal = -1
                    Return (retVal)
                End If
            Catch ex As Exception
                retVal = -1
                Return (retVal)
            End Try
            tVInt = tV
            retVal = tVInt
        End If
        Return (retVal)
    End Function

    ''' <summary>
    ''' Output is ClearTable 256, the codes, then StopCode 257. inpBytes must hold at least one
    ''' byte: P starts from inpBytes(0). Example "ABABA" at 9 bits: 256, 65, 66, 258, 65, 257.
    ''' Entries added: "AB"=258, "BA"=259, "ABA"=260.
    ''' </summary>
    Public Function StreamFilter_LZW_CompressBytes(ByRef inpBytes() As Byte, inpNumBytes As Integer, ByRef retBytes() As Byte, ByRef retNumBytes As Integer, Optional maxBits As Integer = 12, Optional flagEarlyChange As Boolean = True) As Boolean
        '===================================================================
        ' Desc:  Compresses the bytes with LZW and returns the CodeWords
        '        packed into bytes.
        '
        ' Parm(s):
        '   inpBytes() As Byte - The bytes to be compressed.
        '
        ' Return:
        '   True; the compressed bytes are returned in retBytes.
        '-------------------------------------------------------------------    
        Dim inpChars As String
        '-------------------------------------------------------------------
        ' LZW Compression variables
        Dim hashtb As New Hashtable
        StreamFilter_LZW_CompressBytes_ClearDict(hashtb)

        ' bit numbers
        Dim nbits_codeword As Integer = 9 '   Dimension of CodeWords is 9 bits at start
        ' Starts at 6 bits per input byte as a guess. The output helpers grow it when a code would
        ' not fit.
        Dim bitArr As New BitArray(inpBytes.Length * 6)
        Dim bitArrIdx As Integer = 0

        ' set the first CodeWord to be a ClearTable SpecialCode
        StreamFilter_LZW_CompressBytes_OutputSpecialCode(256, nbits_codeword, bitArr, bitArrIdx)

        ' Start P with the first input byte
        Dim inpBytesIdx As Integer = 0
        ' P is the longest prefix so far that matches a table entry. It is never empty inside the
        ' loop.
        Dim P As New StringBuilder(Chr(inpBytes(inpBytesIdx)))
        inpBytesIdx += 1
        inpChars = ""


        '-------------------------------------------------------------------
        ' LZW Decompressor tracking variables
        Dim numbitsMax As Integer = 8
        Dim numbitsFound As Integer = 0
        Dim PavgNumBits As Double = 1

        If numbitsFound > 0 Then
            If nbits_codeword > 11 Then
                PavgNumBits = numbitsMax / numbitsFound
            End If
        End If

        ' Begin loop here...
        Dim inpChar As Char
        Dim P_Sym As Integer = -1
        While (inpBytesIdx < inpBytes.Length)
            inpChar = Chr(inpBytes(inpBytesIdx))

            ' store P+C in an inpChars variable
            inpChars = P.ToString & inpChar 'string not byte

            ' Checks the Dictionary for a match
            P_Sym = StreamFilter_LZW_CompressBytes_FindMatchInDict(hashtb, inpChars)

            ' P+C is unknown: write P's code, add P+C, and start a new P from C alone.
            If P_Sym = -1 Then '  ' if not, add it
                ' The CodeWord/SpecialCode field represents the
                ' Dictionary entry that was matched...
                StreamFilter_LZW_CompressBytes_OutputCodeWord(P.ToString, hashtb, nbits_codeword, bitArr, bitArrIdx)

                '--------------------------------------------------------
                ' LZW Decompressor tracking
                numbitsFound += nbits_codeword

                ' Add P+C to the dictionary
                StreamFilter_LZW_CompressBytes_AddTableEntry(hashtb, inpChars)

                ' P = C
                P(0) = inpChar
                ' Overwrite then truncate, so the StringBuilder is reused rather than rebuilt for
                ' each code.
                P.Length = 1
            Else
                ' add C to the sequence
                P.Append(inpChar)
            End If

            ' increment input pointer
            inpBytesIdx += 1


            ' The table-full and width checks run before the last byte leaves, so the pending
            ' codes below use the width the reader expects. With maxBits 12 the table resets at 4094
            ' entries. The ClearTable is written at the current width before nbits_codeword drops
            ' back to 9, so the reader still gets it at the width it is reading.

            '<---start codespace for compress dictionary full -->
            If hashtb.Count >= (2 ^ maxBits) - 2 Then '     ' If the dictionary fills up...                
                ' Problem is, dictionary is 0 based. But, considering that,
                ' when it does fill the table up it gets a
                ' ClearTable SpecialCode set to 256 as P and
                ' outputs it...                
                StreamFilter_LZW_CompressBytes_OutputSpecialCode(256, nbits_codeword, bitArr, bitArrIdx)

                ' Reset the Dictionary
                StreamFilter_LZW_CompressBytes_ClearDict(hashtb)

                ' and the numbits counter too
                ' since the table has been reset...
                nbits_codeword = 9
                '--------------------------------------------------------
                ' LZW Decompressor tracking 
                numbitsFound = 0
                numbitsMax = 8
            End If

            ' Width grows once the table count reaches 2^nbits: early change goes to 10 bits at
            ' 512 entries, late change at 513. The decompressor must be called with the same
            ' flagEarlyChange, or the two disagree on code widths.
            If flagEarlyChange Then
                ' Adjust number of bits - this adjustment occurs one
                ' LetterCode early.
                If hashtb.Count >= (2 ^ nbits_codeword) - 0 Then
                    nbits_codeword += 1
                End If
            Else
                ' Adjust number of bits - this adjustment occurs one
                ' LetterCode late.
                If hashtb.Count > (2 ^ nbits_codeword) - 0 Then
                    nbits_codeword += 1
                End If
            End If
            '<-- end codespace for compress dictionary full -->

            If inpBytesIdx >= inpBytes.Length Then
                Exit While
            End If
        End While

        '@@@@@@@@@@ Output pending sequence if any @@@@@@@@@@

        ' If a P remains, then IF THE P is PRESENT IN the 
        ' Dictionary, output the CodeWord for its entry, 
        ' ELSE Insert P+C into Dictionary and output the CodeWord 
        ' for its entry. Then output the CodeWord for the P.
        If P.Length > 0 Then
            '@@@@@@@@@@
            P_Sym = StreamFilter_LZW_CompressBytes_FindMatchInDict(hashtb, P.ToString)

            If P_Sym = -1 Then
                'Insert P+C into Dictionary and output the CodeWord
                StreamFilter_LZW_CompressBytes_AddTableEntry(hashtb, P.ToString)
                P.Length -= 1
                'output 2nd last char in P
                StreamFilter_LZW_CompressBytes_OutputCodeWord(P.ToString, hashtb, nbits_codeword, bitArr, bitArrIdx)
                '--------------------------------------------------------
                ' LZW Decompressor tracking
                numbitsFound += nbits_codeword
            Else
                ' output P's CodeWord/Special Code field
                StreamFilter_LZW_CompressBytes_OutputCodeWord(P.ToString, hashtb, nbits_codeword, bitArr, bitArrIdx)
                '--------------------------------------------------------
                ' LZW Decompressor tracking
                numbitsFound += nbits_codeword
            End If
            '@@@@@@@@@@
        End If

        ' The reader adds a table entry for that last code too, so the StopCode takes the width
        ' that entry gives.
        If hashtb.Count + If(flagEarlyChange, 1, 0) >= (2 ^ nbits_codeword) Then nbits_codeword += 1

        ' End of the loop... you're done! Output a StopCode...
        StreamFilter_LZW_CompressBytes_OutputSpecialCode(257, nbits_codeword, bitArr, bitArrIdx)

        ' Trims the growth slack so only the bits written go to the byte conversion.
        bitArr.Length = bitArrIdx
        BitArray_ConvertToByteArray(bitArr, 0, retBytes)
        retNumBytes = retBytes.Length
        Return True

    End Function

    Private Sub StreamFilter_LZW_CompressBytes_OutputCodeWord(codewordInpChars As String, ByRef theDict As Hashtable, numBits As Integer, ByRef outBitArray As BitArray, ByRef outBitIdx As Integer)
        '===================================================================
        ' Desc:  Writes the CodeWord of the text into the output bits
        ' 
        ' Parm(s):
        '   codewordInpChars As String - The text whose Dictionary position
        '                                (the CodeWord) is written. During
        '                                the decompression process, this
        '                                will be the value translated back
        '                                to text.
        '   numBits As Integer - An integer representing the number of bits
        '                        being used to contain each CodeWord...
        '
        ' Return:
        '   None
        '-------------------------------------------------------------------    
        Dim codeVal As Integer = StreamFilter_LZW_CompressBytes_FindMatchInDict(theDict, codewordInpChars)
        If codeVal = 256 Or codeVal = 257 Then Debug.Print("ARGH")

        Dim cwBitArray As BitArray = BitArray_GetBitsFromLong(codeVal, numBits)
        If (outBitArray.Length < (outBitIdx + numBits)) Then outBitArray.Length += 10000
        BitArray_SetBits(outBitArray, cwBitArray, outBitIdx, numBits)
        outBitIdx += numBits
        Exit Sub

    End Sub

    Private Sub StreamFilter_LZW_CompressBytes_OutputSpecialCode(codeVal As Integer, numBits As Integer, ByRef outBitArray As BitArray, ByRef outBitIdx As Integer)
        '===================================================================
        ' Desc:  Writes a SpecialCode into the output bits
        ' 
        ' Parm(s):
        '   codeVal As Integer - The SpecialCode (256 = ClearTable,
        '                        257 = StopCode).
        '   numBits As Integer - An integer representing the number of bits
        '                        being used to contain each CodeWord...
        '
        ' Return:
        '   None
        '-------------------------------------------------------------------    
        Dim cwBitArray As BitArray = BitArray_GetBitsFromLong(codeVal, numBits)
        If (outBitArray.Length < (outBitIdx + numBits)) Then outBitArray.Length += 1000
        BitArray_SetBits(outBitArray, cwBitArray, outBitIdx, numBits)
        outBitIdx += numBits
    End Sub

    ''' <summary>
    ''' Entries 0-255 are filled only on the first call, since they never change after. Entries from
    ''' 258 up are not erased; resetting the count makes new entries overwrite them.
    ''' </summary>
    Private Sub StreamFilter_LZW_DecompressBytes_ClearTable(ByRef dictTable() As String, ByRef dictTableEntryCount As Integer)
        '=================================================================
        ' Desc:  Refills the Dictionary and resets its entry count...
        ' 
        ' Parm(s):
        '   dictTable() As String - The Dictionary.
        '   dictTableEntryCount As Integer - The number of entries in use.
        '
        ' Return:
        '   None
        '
        ' Note:  When the Dictionary fills up, it's cleared and the 
        '        first 256 entries (entries 0 thru 255) are reassigned to
        '        the extended ASCII set. The entries from 258 on are
        '        overwritten.
        '-------------------------------------------------------------------
        If dictTable(1) <> Chr(1) Then
            ' Fill the Dictionary with the extended ASCII set...
            For ii As Integer = 0 To 255
                ' Chr and Asc use the same code page, so the Asc at output turns these back into
                ' the original byte values.
                dictTable(ii) = Chr(ii)
            Next
        End If

        ' Entries 256 and 257 are the SpecialCodes...
        dictTableEntryCount = 258
    End Sub

    Private Sub StreamFilter_LZW_DecompressBytes_AddTableEntry(ByRef dictTable() As String, ByRef dictTableEntryCount As Integer, entryString As String)
        '===================================================================
        ' Desc:  Adds the entry to the end of the Dictionary as long as 
        '        the Dictionary still has room
        '        
        ' Parm(s):  
        '   entryString As String - The String entering the dictionary.
        '
        ' Return: None
        '
        ' Note:  When the Dictionary is full and needs to be cleared, it
        '        is reseeded with the extended 255 character ASCII 
        '        character set, which represent Dictionary entries 0 thru
        '        255.
        '-------------------------------------------------------------------
        If dictTableEntryCount = dictTable.Length Then Exit Sub 'safety
        ' When the table is full the check above drops the entry rather than throwing.
        dictTable(dictTableEntryCount) = entryString
        dictTableEntryCount += 1
    End Sub

    ''' <summary>
    ''' The table holds 2^maxBits entries, 4096 for 12 bits. maxBits and flagEarlyChange must match
    ''' the values used to compress.
    ''' </summary>
    Public Function StreamFilter_LZW_DecompressBytes(ByRef inpBytes() As Byte, inpNumBytes As Integer, ByRef retBytes() As Byte, ByRef retNumBytes As Integer, Optional maxBits As Integer = 12, Optional flagEarlyChange As Boolean = True) As Boolean

        '===================================================================
        ' Desc:  Controls the elements required to decompress the CodeWord.
        ' 
        ' Parm(s):
        '   inpBytes() As Byte - The bytes to be decompressed.
        '
        ' Return:
        '   True; the decompressed bytes are returned in retBytes.
        '
        ' Note:
        '       1. When the Dictionary is full, it is seeded back to the 
        '          original 256 characters of the extended ASCII character
        '          set.
        '   
        '       2. If a SpecialCode value of 256 is encountered, this is
        '          also an indicator that the Dictionary is to be emptied
        '          and reseeded with the original 256 extended ASCII
        '          representing values 0 thru 255.
        '-------------------------------------------------------------------    
        Dim dictTable(CInt(2 ^ maxBits) - 1) As String
        ' All aboard! Along the trail to the Promised Land, where CodeWords
        ' give way to the full uncompressed text again! 
        Dim dictIdx As Integer = 0
        StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictIdx) ' <--- loads default symbols 256-0

        ' Unpack the input bytes into bits
        Dim inpIdx As Integer
        Dim inpBitArr As New BitArray(inpBytes.Length * 8)
        Dim inpBitArrIdx As Integer = 0
        For inpIdx = 0 To inpBytes.Length - 1
            Dim byteBitArray As BitArray = BitArray_GetBitsFromLong(inpBytes(inpIdx), 8)
            For ii = 0 To 7
                inpBitArr(inpIdx * 8 + ii) = byteBitArray(ii)
            Next
        Next


        Dim outSB As New StringBuilder
        Dim bitsToRead As Integer = 9
        Dim lastSymValue As Integer = BitArray_GetLongFromBits(inpBitArr, inpBitArrIdx, bitsToRead)
        Dim lastSym As String = dictTable(lastSymValue)
        ' A stream may or may not start with ClearTable 256. If it does, skip it. If not, the
        ' index has not moved, so the next read takes the same first code again.
        If lastSymValue = 256 Then inpBitArrIdx += bitsToRead
        lastSymValue = BitArray_GetLongFromBits(inpBitArr, inpBitArrIdx, bitsToRead)
        lastSym = dictTable(lastSymValue)
        ' The first code has no earlier string to extend, so it is written with no new table
        ' entry.
        outSB.Append(lastSym)
        inpBitArrIdx += bitsToRead

        Dim flagPrevRead_was_SpecialCode As Boolean = False
        Dim newSymValue As Integer = 0
        Dim newSym As String = ""
        Dim outString As String
        ' Stops at StopCode 257, or when no more than bitsToRead bits remain. The padding at the
        ' end of the last byte is thus never read as a code.
        While inpBitArrIdx + bitsToRead < inpBitArr.Length

            newSymValue = BitArray_GetLongFromBits(inpBitArr, inpBitArrIdx, bitsToRead)
            ' For a code equal to dictIdx this slot is still empty or left over from before a
            ' clear; the branch below replaces newSym in that case.
            newSym = dictTable(newSymValue)

            inpBitArrIdx += bitsToRead

            ' Checks to see if a SpecialCode was
            ' registered. The only two SpecialCodes currently 
            ' being used are 256 and 257. One represents a
            ' ClearTable command, the other a StopCode.
            flagPrevRead_was_SpecialCode = False
            If newSymValue = 256 Then
                '   check for clearTable

                ' Reinitialize - Dictionary's full...
                ' Need to reset the Dictionary and reset nbits to 9 bits...
                StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictIdx)
                bitsToRead = 9


            ElseIf newSymValue = 257 Then
                Exit While 'End Of File (EOF)

            Else


                If newSymValue > dictIdx Then
                End If

                ' A code equal to the next free slot names the entry being built now; its string
                ' is lastSym plus its own first char. Example "AAA": the codes 65 then 258 give
                ' "A", then entry 258 = "AA", and "AA" is written.
                If newSymValue = dictIdx Then
                    'KWKWK: 
                    'Write your current string, then write the first symbol of your current string.

                    ' Note: p WILL have a value found on the previous
                    'read pass...
                    StreamFilter_LZW_DecompressBytes_AddTableEntry(dictTable, dictIdx, lastSym & Left(lastSym, 1))
                    outSB.Append(lastSym & Left(lastSym, 1))

                    ' There's one scenario that occurs
                    ' in reading the dictionary that presents some
                    ' difficulty. Once in a while we read the next
                    ' incremental entry into the dictionary that
                    ' we are in the process of generating at the same
                    ' time that it is being consumed...
                    newSym = dictTable(newSymValue)
                Else
                    'KWIK: 
                    'Write your current string, then add the previous string + the first symbol of your current string to your symbol table.

                    ' Note: p WILL have a value found on the previous
                    'read pass...
                    StreamFilter_LZW_DecompressBytes_AddTableEntry(dictTable, dictIdx, lastSym & Left(newSym, 1))
                    ' New entry is the previous string plus the first char of the current one,
                    ' added before the current string is written.
                    outSB.Append(newSym) 'KWIK: write your current string
                End If

                ' From here on this table holds one entry fewer than the compressor's at the same
                ' point, because the first code added nothing. So the width tests below grow to 10
                ' bits at 511 entries (early) or 512 (late), matching the compressor's 512 and
                ' 513.
                lastSymValue = newSymValue
                lastSym = newSym

                ' Increase the CodeWord size when the Dictionary reaches
                ' the next power of 2.
                If flagEarlyChange Then
                    ' Adjust number of bits - this adjustment occurs one
                    ' LetterCode early (i.e., if there are 511 Dictionary 
                    ' entries and nbits is currently set to 9, this block
                    ' expands nbits to 10 on the next read). 
                    If dictIdx >= ((1 << bitsToRead) - 1) Then bitsToRead += 1

                Else
                    ' Adjust number of bits - this adjustment occurs one
                    ' LetterCode late (i.e., if there are 512 Dictionary 
                    ' entries and nbits is currently set to 9, this block
                    ' expands nbits to 10 on the next read). 
                    If dictIdx >= ((1 << bitsToRead) - 0) Then
                        'A table reset gets the decompressor dictionary to 258 while the
                        'compressor dictionary can go to 260 - meaning the compressor increments
                        'a bit before the decompressor and as such the decompressor MUST FOLLOW THE COMP
                        bitsToRead += 1
                    End If
                End If

                ' Reached only when the width passes maxBits with no ClearTable in the input. The
                ' table is then reset here and reading goes back to 9 bits.
                If bitsToRead > maxBits Then
                    ' Reinitialize - Dictionary's full...
                    ' Need to reset the Dictionary and reset nbits to 9 bits...
                    StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictIdx)
                    bitsToRead = 9
                End If
            End If


        End While

        outString = outSB.ToString()


        ' An empty result gives a zero-length array. Each char goes back to its byte through Asc.
        ReDim retBytes(outSB.Length - 1)
        For ii = 0 To outSB.Length - 1
            retBytes(ii) = Asc(outSB(ii))
        Next
        retNumBytes = retBytes.Length

        Return (True)
    End Function

#End Region

    ''' <summary>
    ''' PNG filter type None. The input row carries no filter-type byte; the output is a plain copy
    ''' of it.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG0_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim numBytesOneRowNoFilter As Integer = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length - 1)
        System.Array.Copy(currRowBytes, 0, outRowBytes, 0, outRowBytes.Length)
    End Sub

    Public Sub ArrayB_DeDifference_PNG1_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        '''algorithm pseudocode:
        ''Create new array prevRowByte
        ''prevRowByte = whitespace/0
        ''for ea of the n bytes in currRowBytes
        ''    if pixelbitdepth = 8,16,24,32
        ''    currRowByte += prevRowByte
        ''    set prevRowByte = currRowByte  

        Dim numBytesOneRowNoFilter As Integer = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length - 1)
        ' The Sub reversal runs in ArrayB_DeDifference_Horz. The output array is sized to the row
        ' first.
        ArrayB_DeDifference_Horz(currRowBytes, outRowBytes, numColumns, bitsPerPixel)

    End Sub

    ''' <summary>
    ''' PNG filter type Up: each byte plus the byte above, mod 256. Example 200 + 100 = 300 becomes
    ''' 44. prevRowBytes must be at least as long as the row; for the top row PNG treats the row
    ''' above as zeros. The row length must be a whole number of pixels. For any other bitsPerPixel
    ''' the loop does nothing and the output stays all zero.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG2_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim valpX As Byte = Nothing '<- bytes from the row above 1. 3. 5 
        Dim valpY As Byte = Nothing ' <- byte above current byte  2. 4. 6
        Dim valpZ As Byte = Nothing
        Dim valpW As Byte = Nothing
        Dim val As Integer

        ReDim outRowBytes(currRowBytes.Length - 1)
        For rowIdx As Integer = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    valpX = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpX
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val

                Case 16
                    valpX = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpX
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    ' Each case moves rowIdx through the rest of the pixel; the For then steps to
                    ' the next pixel.
                    rowIdx += 1
                    valpY = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpY
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val

                Case 24
                    valpX = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpX
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    rowIdx += 1
                    valpY = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpY
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    rowIdx += 1
                    valpZ = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpZ
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val

                Case 32
                    valpX = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpX
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    rowIdx += 1
                    valpY = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpY
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    rowIdx += 1
                    valpZ = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpZ
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val
                    rowIdx += 1
                    valpW = prevRowBytes(rowIdx)
                    val = CInt(currRowBytes(rowIdx)) + valpW
                    If val > 255 Then val -= 256
                    outRowBytes(rowIdx) = val

            End Select
        Next
    End Sub

    ''' <summary>
    ''' PNG filter type Average. Each channel keeps its own left value, X/Y/Z/W, because the bytes
    ''' of a pixel interleave. Left is 0 for the first pixel.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG3_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim valpX As Byte = Nothing '<-bytes from left pixel 1. 3. 5 
        Dim valpY As Byte = Nothing ' <- 2. 4. 6
        Dim valpZ As Byte = Nothing
        Dim valpW As Byte = Nothing
        Dim valpU As Byte = Nothing ' <- byte above current byte

        ReDim outRowBytes(currRowBytes.Length - 1)
        For rowIdx As Integer = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpX, valpU)
                    ' Left must be the rebuilt value, not the filtered input byte, since the
                    ' filter was applied to original values.
                    valpX = outRowBytes(rowIdx)

                Case 16
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpX, valpU)
                    valpX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpY, valpU)
                    valpY = outRowBytes(rowIdx)

                Case 24
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpX, valpU)
                    valpX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpY, valpU)
                    valpY = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpZ, valpU)
                    valpZ = outRowBytes(rowIdx)

                Case 32
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpX, valpU)
                    valpX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpY, valpU)
                    valpY = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpZ, valpU)
                    valpZ = outRowBytes(rowIdx)
                    rowIdx += 1
                    valpU = prevRowBytes(rowIdx)
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(rowIdx), valpW, valpU)
                    valpW = outRowBytes(rowIdx)

            End Select
        Next rowIdx

    End Sub

    ''' <summary>
    ''' PNG filter type Paeth. Upper-left is the byte one pixel back in the row above, and 0 for the
    ''' first pixel. Left is the rebuilt value of the same channel, also 0 for the first pixel.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG4_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim valspX As Byte = Nothing '<-bytes from left pixel 1. 3. 5 
        Dim valspY As Byte = Nothing ' <- 2. 4. 6
        Dim valspZ As Byte = Nothing
        Dim valspW As Byte = Nothing
        Dim valspU As Byte = Nothing ' <- byte above current byte
        Dim valspV As Byte = Nothing ' <- byte above the left pixel
        Dim numBytesPerPixel As Integer = bitsPerPixel \ 8
        ReDim outRowBytes(currRowBytes.Length - 1)
        For rowIdx As Integer = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspX, valspU, valspV)
                    valspX = outRowBytes(rowIdx)


                Case 16
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspX, valspU, valspV)
                    valspX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspY, valspU, valspV)
                    valspY = outRowBytes(rowIdx)


                Case 24
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspX, valspU, valspV)
                    valspX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspY, valspU, valspV)
                    valspY = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspZ, valspU, valspV)
                    valspZ = outRowBytes(rowIdx)

                Case 32
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspX, valspU, valspV)
                    valspX = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspY, valspU, valspV)
                    valspY = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspZ, valspU, valspV)
                    valspZ = outRowBytes(rowIdx)
                    rowIdx += 1
                    valspU = prevRowBytes(rowIdx)
                    If rowIdx < numBytesPerPixel Then
                        valspV = 0
                    Else
                        valspV = prevRowBytes(rowIdx - numBytesPerPixel)
                    End If
                    outRowBytes(rowIdx) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(rowIdx), valspW, valspU, valspV)
                    valspW = outRowBytes(rowIdx)

            End Select

        Next rowIdx
    End Sub

    ''' <summary>
    ''' Adds floor((left + above) / 2) mod 256. Example: left 3, above 4 gives 7 \ 2 = 3, and 254 +
    ''' 3 = 257 becomes 1. The sum is at most 510, so one subtraction of 256 is enough.
    ''' </summary>
    Public Function ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer, prevVbyte As Integer) As Byte
        Dim prevAvg As Integer = (prevHbyte + prevVbyte)
        Dim prevAvgEven As Double = ((prevAvg) / 2)
        Dim tvInt As Integer = prevAvg \ 2
        If tvInt > prevAvgEven Then tvInt = tvInt - 1
        tvInt = (tvInt) Mod 256
        currByte = (currByte + tvInt) '(Mod 256)
        If currByte > 255 Then currByte -= 256 '  Mod 256
        Return currByte '   result (0.255) = (Current (0..255) + Average (0..255)) Mod 256
    End Function

    ''' <summary>
    ''' On ties left wins over above, and above over upper-left; changing that order changes the
    ''' decoded pixels. Example: left 10, above 20, upper-left 15 gives p = 15 and distances 5, 5,
    ''' 0, so 15 is picked. 250 + 15 = 265 becomes 9.
    ''' </summary>
    Public Function ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer, prevVbyte As Integer, prevVbyteLeft As Integer) As Byte
        '''algorithm pseudocode (Paeth predictor):
        ''p = left + above - upperleft
        ''pick the one of left, above, upperleft nearest to p
        ''result = (currByte + nearest) Mod 256


        Dim paethEstimate As Integer = prevHbyte + prevVbyte - prevVbyteLeft
        Dim prevAvgdMinusleft As Integer = Math.Abs(paethEstimate - prevHbyte)
        Dim prevAvgdMinusAbove As Integer = Math.Abs(paethEstimate - prevVbyte)
        Dim prevAvgdMinusUpperLeft As Integer = Math.Abs(paethEstimate - prevVbyteLeft)

        Dim tvInt As Integer = 0
        If prevAvgdMinusleft <= prevAvgdMinusAbove And prevAvgdMinusleft <= prevAvgdMinusUpperLeft Then
            tvInt = prevHbyte
        ElseIf prevAvgdMinusAbove <= prevAvgdMinusUpperLeft Then
            tvInt = prevVbyte
        Else
            tvInt = prevVbyteLeft
        End If
        Dim val As Integer = currByte + tvInt
        If val > 255 Then val -= 256
        Return val
    End Function

    ''' <summary>
    ''' Output is one byte longer: filter-type byte 0 first, then the row unchanged.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG0_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim numBytesOneRowNoFilter As Integer = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length - 1 + 1)
        outRowBytes(0) = 0
        System.Array.Copy(currRowBytes, 0, outRowBytes, 1, currRowBytes.Length)
    End Sub

    ''' <summary>
    ''' PNG filter type Sub. It writes filter-type byte 1, then each byte minus the same channel of
    ''' the pixel to its left, wrapped to 0-255. Example 5 - 10 = -5 becomes 251; decoding gives 251
    ''' + 10 = 261, which becomes 5.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG1_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        '''algorithm pseudocode:
        ''Create new array prevRowByte
        ''prevRowByte = whitespace/0
        ''for ea of the n bytes in currRowBytes
        ''    if pixelbitdepth = 8,16,24,32
        ''    outRowByte = currRowByte - prevRowByte
        ''    set prevRowByte = currRowByte  

        Dim valpX As Byte = Nothing '<-bytes from left pixel 1. 3. 5 
        Dim valpY As Byte = Nothing ' <- 2. 4. 6
        Dim valpZ As Byte = Nothing
        Dim valpW As Byte = Nothing
        Dim val As Integer


        ReDim outRowBytes(currRowBytes.Length - 1 + 1)
        outRowBytes(0) = 1

        For rowIdx As Integer = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    val = (CInt(currRowBytes(rowIdx)) - valpX)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    ' Left is taken from the original row, not from the differences, so the
                    ' decoder can rebuild it from its own output.
                    valpX = currRowBytes(rowIdx)

                Case 16
                    val = (CInt(currRowBytes(rowIdx)) - valpX)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpX = currRowBytes(rowIdx)
                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpY)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpY = currRowBytes(rowIdx)

                Case 24
                    val = (CInt(currRowBytes(rowIdx)) - valpX)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpX = currRowBytes(rowIdx)
                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpY)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpY = currRowBytes(rowIdx)
                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpZ)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpZ = currRowBytes(rowIdx)

                Case 32
                    val = (CInt(currRowBytes(rowIdx)) - valpX)
                    If val < 0 Then val = 256 + val
                    outRowBytes(rowIdx + 1) = val
                    valpX = currRowBytes(rowIdx)

                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpY)
                    If val < 0 Then val = 256 + val

                    outRowBytes(rowIdx + 1) = val
                    valpY = currRowBytes(rowIdx)
                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpZ)
                    If val < 0 Then val = 256 + val

                    outRowBytes(rowIdx + 1) = val
                    valpZ = currRowBytes(rowIdx)

                    rowIdx += 1
                    val = (CInt(currRowBytes(rowIdx)) - valpW)
                    If val < 0 Then val = 256 + val

                    outRowBytes(rowIdx + 1) = val
                    valpW = currRowBytes(rowIdx)
            End Select
        Next
    End Sub

#End Region

End Module
