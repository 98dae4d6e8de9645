Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Partial Module modFileAPI

    Private LogFile_SyncObject As Object

#Region "Stream Compress/Decompress Functions"

    ''' <summary>
    ''' Undoes horizontal differencing: each byte is added, modulo 256, to the previous decoded
    ''' byte of the same channel. Example: 8 bits per pixel, numColumns 3, input 10,5,250,20
    ''' gives 10,15,9,20. 15+250 = 265 wraps to 9, and the fourth byte starts a new row.
    ''' </summary>
    Public Sub ArrayB_DeDifference_Horz(ByRef inpBytes() As Byte,
                                        ByRef outBytes() As Byte, ByVal numColumns As Integer,
                                        ByVal bitsPerPixel As Int32)

        'TIFF HORZ PREDICTOR compression:
        'Sorry, no idea how this PDF data differencing is done as decoding at high level basically does everything
        ' - just assuming the differencing would be within the row?!

        Dim sglByteRed As Byte = CByte(0) 'red or black
        Dim sglByteGrn As Byte = CByte(0) 'green
        Dim sglByteBlu As Byte = CByte(0) ' blue
        Dim sglByteAlp As Byte = CByte(0) 'alpha

        ReDim outBytes(CInt((inpBytes.Length - 1)))
        Dim byteVal As Integer
        Dim colCnt As Integer = 0

        For i As Integer = 0 To ((inpBytes.Length) - 1)

            Select Case bitsPerPixel

                Case 8 '1 byte/val per pixel
                    'first bytes always added up without condition
                    byteVal = CInt(inpBytes(i)) + sglByteRed
                    ' Wraps modulo 256: 200 + 100 = 300 becomes 44.
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    ' The running value is the reconstructed byte, not the input byte. Each
                    ' pixel adds onto the decoded value of the pixel to its left in the same
                    ' channel.
                    sglByteRed = outBytes(i)

                Case 16 'RED and GREEN
                    'first bytes always added up without condition
                    byteVal = CInt(inpBytes(i)) + sglByteRed
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = outBytes(i)

                    ' Advancing i inside the For moves to the next channel. Each loop pass
                    ' consumes one whole pixel, so the input length must be a multiple of the
                    ' bytes per pixel.
                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteGrn
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = outBytes(i)

                Case 24 'RED and GREEN and BLUE
                    'first bytes always added up without condition
                    byteVal = CInt(inpBytes(i)) + sglByteRed
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = outBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteGrn
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = outBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteBlu
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteBlu = outBytes(i)

                Case 32 'RED and GREEN and BLUE and ALPHA
                    'first bytes always added up without condition
                    byteVal = CInt(inpBytes(i)) + sglByteRed
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = outBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteGrn
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = outBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteBlu
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteBlu = outBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) + sglByteAlp
                    If byteVal > 255 Then byteVal = byteVal - 256
                    outBytes(i) = CByte(byteVal)
                    sglByteAlp = outBytes(i)

            End Select

            'reset the column fill?
            colCnt += 1
            ' colCnt counts pixels, not bytes, since one pass handles a whole pixel. So
            ' numColumns is the row width in pixels. Clearing the channels makes the first
            ' pixel of every row stand alone.
            If colCnt = numColumns Then
                colCnt = 0

                sglByteRed = CByte(0)
                sglByteGrn = CByte(0)
                sglByteBlu = CByte(0)
                sglByteAlp = CByte(0)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Inverse of ArrayB_DeDifference_Horz. Example: 8 bits per pixel, input 10,15,9 gives
    ''' 10,5,250, because 9-15 = -6 wraps to 250.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_Horz(ByRef inpBytes() As Byte,
                                               ByRef outBytes() As Byte, ByVal numColumns As Integer,
                                               ByVal bitsPerPixel As Int32)

        ' it seems: data differencing as per PDF specs is just sequentially left to right for all X-rows

        Dim sglByteRed As Byte = CByte(0) 'red or black
        Dim sglByteGrn As Byte = CByte(0) 'green
        Dim sglByteBlu As Byte = CByte(0) ' blue
        Dim sglByteAlp As Byte = CByte(0) 'alpha

        ReDim outBytes(CInt((inpBytes.Length - 1)))
        Dim byteVal As Integer
        Dim colCnt As Integer = 0

        For i As Integer = 0 To ((inpBytes.Length) - 1)

            Select Case bitsPerPixel

                Case 8 '1 byte/val per pixel
                    byteVal = CInt(inpBytes(i)) - sglByteRed
                    ' Wraps modulo 256: 9 - 15 = -6 becomes 250.
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    ' The running value is the original input byte. Differences are then taken
                    ' between source pixels, which is what ArrayB_DeDifference_Horz undoes.
                    sglByteRed = inpBytes(i)

                Case 16 'RED and GREEN
                    byteVal = CInt(inpBytes(i)) - sglByteRed
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteGrn
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = inpBytes(i)

                Case 24 'RED and GREEN and BLUE
                    byteVal = CInt(inpBytes(i)) - sglByteRed
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteGrn
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteBlu
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteBlu = inpBytes(i)

                Case 32 'RED and GREEN and BLUE and ALPHA
                    byteVal = CInt(inpBytes(i)) - sglByteRed
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteRed = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteGrn
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteGrn = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteBlu
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteBlu = inpBytes(i)

                    i += 1
                    byteVal = CInt(inpBytes(i)) - sglByteAlp
                    If byteVal < 0 Then byteVal = 256 + byteVal
                    outBytes(i) = CByte(byteVal)
                    sglByteAlp = inpBytes(i)

            End Select

            'reset the column fill?
            colCnt += 1
            If colCnt = numColumns Then
                colCnt = 0

                sglByteRed = CByte(0)
                sglByteGrn = CByte(0)
                sglByteBlu = CByte(0)
                sglByteAlp = CByte(0)
            End If

        Next

    End Sub

#Region "COMPRESSION FUNCTIONS"

    Public Function StreamFilter_Deflate_CompressString(ByVal decompressedStr As String,
                                                        ByRef retCompressedStr As String) As Boolean

        Dim decompressedBytes(0) As Byte
        Dim decompressedByteCount As Integer = CInt(decompressedStr.Length)
        Dim resultOK As Boolean = False

        ' Overwrites decompressedByteCount with the byte count. Code page 1252 has one byte
        ' per char, so it equals the string length.
        ArrayB_FromString(decompressedStr, decompressedBytes, decompressedByteCount)

        Dim compressedBytes(0) As Byte
        Dim compressedByteCount As Integer = 0

        resultOK = StreamFilter_Deflate_CompressBytes(decompressedBytes, decompressedByteCount,
                                                      compressedBytes, compressedByteCount)

        ' The compressed bytes become text through code page 1252, the same code page the
        ' input bytes came from, so each byte maps to one char.
        retCompressedStr = Encoding.GetEncoding(1252).GetString(compressedBytes, 0, compressedByteCount)

        Return resultOK
    End Function

    ''' <summary>
    ''' Thread count is cores * pct/100, then capped by free RAM * pct/100 divided by per-thread
    ''' MB. Example: 8 cores at 50 gives 4. With 1000 MB free and 300 MB per thread, 4*300 =
    ''' 1200 exceeds 500, so 500/300 = 1.67 rounds to 2. maxThreads of 0 or less means no cap,
    ''' and the result is never below 1.
    ''' </summary>
    Public Function Threading_GetIdealNumThreads(ByVal maxThreads As Integer,
                                                 ByVal threadAvgRAMinMegabytes As Integer,
                                                 ByVal maxSystemUsagePct As Double) As Integer

        Dim freeRAMinMB As Double
        Dim numCpuCores As Integer
        Dim idealNumThreads As Integer = 1

        numCpuCores = System.Environment.ProcessorCount
        If numCpuCores < 2 Then
            Return 1
        End If

        ' Converts bytes to megabytes.
        freeRAMinMB = CType((My.Computer.Info.AvailablePhysicalMemory / 1024.0# / 1024.0#), Double)

        If threadAvgRAMinMegabytes < 1 Then threadAvgRAMinMegabytes = 1

        ' maxSystemUsagePct is a percentage: 50 means half.
        maxSystemUsagePct = maxSystemUsagePct / 100.0#

        ' CType from Double rounds to nearest with halves going to even, not truncating. For
        ' example, 6 cores at 75% gives 4.5, which becomes 4, and 5 cores at 50% gives 2.5,
        ' which becomes 2.
        idealNumThreads = CType((numCpuCores * maxSystemUsagePct), Integer)
        If ((idealNumThreads * threadAvgRAMinMegabytes) > (freeRAMinMB * maxSystemUsagePct)) Then
            idealNumThreads = CType(((freeRAMinMB * maxSystemUsagePct) / threadAvgRAMinMegabytes), Integer)
        End If

        If maxThreads > 0 Then
            If idealNumThreads > maxThreads Then
                idealNumThreads = maxThreads
            End If
        End If
        If idealNumThreads < 1 Then idealNumThreads = 1

        Threading_GetIdealNumThreads = idealNumThreads

    End Function

    ''' <summary>
    ''' Decodes a stream with the Stream Filter "Run-Length", as per ISO 32000 Section 7.4.5
    ''' </summary>
    ''' <param name="compressedBytes">Array of compressed bytes</param>
    ''' <param name="compressedByteCount">Number of bytes in the compressed byte array</param>
    ''' <param name="decompressedBytes">Array of uncompressed data as bytes</param>
    ''' <param name="decompressedByteCount">Number of uncompressed bytes</param>
    ''' <returns>Returns TRUE if successful, FALSE otherwise</returns>
    ''' <remarks></remarks>
    Public Function StreamFilter_RunLength_DecompressBytes(ByRef compressedBytes() As Byte,
                                                           ByRef compressedByteCount As Integer,
                                                           ByRef decompressedBytes() As Byte,
                                                           ByRef decompressedByteCount As Integer) _
                                                           As Boolean

        Dim iCompressed As Integer = 0
        Dim i As Integer
        Dim iDecompressed As Integer
        Dim length As Integer

        ' Decoding stops at a length byte of 128 or at the end of the compressed bytes.
        Do While iCompressed < compressedByteCount
            length = compressedBytes(iCompressed)

            If (length < 128) Then

                length = length + 1
                ' Grows the output by exactly one group. A length byte of 2 yields 3 literal
                ' bytes.
                ReDim Preserve decompressedBytes(iDecompressed - 1 + length)
                iCompressed = iCompressed + 1
                For i = 0 To length - 1
                    decompressedBytes(iDecompressed) = compressedBytes(iCompressed)
                    iCompressed = iCompressed + 1
                    iDecompressed = iDecompressed + 1
                Next

            ElseIf length = 128 Then ' length = 128 means end of data
                Exit Do

            Else ' greater than 128: repeated byte 257-length times

                ' 257 minus the code gives the copy count: 254 gives 3 copies, 129 gives 128.
                length = 257 - length
                ReDim Preserve decompressedBytes(iDecompressed - 1 + length)
                iCompressed = iCompressed + 1
                For i = 0 To length - 1
                    decompressedBytes(iDecompressed) = compressedBytes(iCompressed)
                    iDecompressed = iDecompressed + 1
                Next
                ' Steps past the single repeated byte, which was read once for all copies.
                iCompressed = iCompressed + 1
            End If
        Loop ' repeat for all groups of encoded data

        decompressedByteCount = iDecompressed
        Return True
    End Function

    ''' <summary>
    ''' Encodes bytes with the Stream Filter "Run-Length", as per ISO 32000 Section 7.4.5
    ''' </summary>
    Public Function StreamFilter_RunLength_CompressBytes(ByRef decompressedBytes() As Byte,
                                                         decompressedByteCount As Integer,
                                                         ByRef compressedBytes() As Byte,
                                                         ByRef compressedByteCount As Integer) _
                                                         As Boolean

        Dim j As Integer
        Dim prevByte As Byte
        Dim byteCount As Integer
        Dim byteRepeatCount As Integer
        Dim run As Integer
        Dim iCompressed As Integer
        Dim iDecompressed As Integer

        ' Worst case is literal groups plus one end byte. 2n+1 elements always covers that,
        ' and the array is trimmed to the real size at the end.
        ReDim compressedBytes(CInt(CInt(decompressedByteCount) * 2))
        iCompressed = 0

        ' Example: 1,2,7,7,7,7,7 encodes as 1,1,2 (a literal group of two) then 252,7 (five
        ' sevens), then the 128 end marker.
        For iDecompressed = 0 To decompressedByteCount - 1

            prevByte = decompressedBytes(iDecompressed)
            ' Counts the following equal bytes, capped at 127. With the first byte added, a
            ' repeat group holds at most 128 bytes, which is length byte 129, the smallest
            ' repeat code.
            run = ArrayB_GetByteRepeatCount(decompressedBytes, decompressedByteCount,
                                            iDecompressed, 127)

            run = run + 1 'add the original byte

            If run < 3 Then
                ' Accumulate until the repeated consecutive byte count is more than 2-3
                byteCount = 1
                byteRepeatCount = 0
                For j = iDecompressed + 1 To decompressedByteCount - 1
                    byteRepeatCount = ArrayB_GetByteRepeatCount(decompressedBytes,
                                                                decompressedByteCount, j, 126)
                    byteRepeatCount = byteRepeatCount + 1
                    ' A literal group only ends where a run of 4 or more starts. Shorter runs,
                    ' including runs of 3, are copied as literals.
                    If byteRepeatCount > 3 Then Exit For ' this one counts into new (repeated) group of bytes

                    byteCount = byteCount + 1
                    ' byteCount can reach 128 here, which is written as length byte 127, the
                    ' largest literal code.
                    If byteCount > 127 Then Exit For ' exceeded maximum size of a data run

                Next j
                'Decreased by 1, as per ISO 32000 Section 7.4.5:>>>
                'This byte is a length byte in the range 0 to 128. If 0 <= length < 128, then length+1
                'literal byte values follow the length byte, and are to be output directly.
                'If length = 128, then it indicates end-of-data
                compressedBytes(iCompressed) = CType(byteCount - 1, Byte)

                'Copy the literal bytes in one go:
                Array.Copy(decompressedBytes, iDecompressed, compressedBytes, iCompressed + 1, byteCount)

                run = byteCount
                iCompressed = iCompressed + byteCount + 1 '+1 for the length byte
            Else
                ' One byte repeated 257-length times.

                'As per ISO 32000 Section 7.4.5:>>>
                'If 129 <= length <= 255, then the decoder will produce 257-length copies of the next single byte to follow.
                compressedBytes(iCompressed) = CType(((256 + 1) - run), Byte)

                'Just put a single byte (can be quite large number of repeated bytes):
                compressedBytes(iCompressed + 1) = prevByte

                ' Example: a run of five bytes of 7 is written as 252, 7.
                iCompressed = iCompressed + 2 'length byte and the repeated byte
            End If
            ' run is now the number of bytes consumed. Adding run - 1 plus the For step of 1
            ' starts the next group right after this one.
            iDecompressed = iDecompressed + (run - 1)

        Next

        ' End of data
        compressedBytes(iCompressed) = 128
        iCompressed = iCompressed + 1

        compressedByteCount = iCompressed
        ReDim Preserve compressedBytes(CInt(compressedByteCount - 1))

        Return True

    End Function

    Public Function StreamFilter_Deflate_CompressBytes(ByRef decompressedBytes() As Byte,
                                                       ByVal decompressedByteCount As Integer,
                                                       ByRef compressedBytes() As Byte,
                                                       ByRef compressedByteCount As Integer) _
                                                       As Boolean

        Dim adlerBytes() As Byte

        compressedByteCount = 0

        ' Compress
        Dim memStrm As New MemoryStream(decompressedByteCount)
        memStrm.Position = 0
        ' leaveOpen is True so that closing the DeflateStream does not close memStrm. The
        ' compressed bytes are read back from memStrm afterwards.
        Dim deflateStrm As New DeflateStream(memStrm, CompressionMode.Compress, True)
        deflateStrm.Write(decompressedBytes, 0, decompressedByteCount)
        deflateStrm.Flush()
        ' Close flushes the final deflate block. It must come before memStrm.Length is read,
        ' or the copied data would be cut short.
        deflateStrm.Close()
        deflateStrm.Dispose()

        ' Prepend the 2-byte zlib header and append the 4-byte Adler32 checksum

        ReDim compressedBytes(CInt((memStrm.Length - 1 + 2 + 4)))
        ' These two header bytes must be changed as a pair. zlib requires CMF*256+FLG to
        ' divide by 31, and 0x5885 = 22661 = 31*731. The low nibble 8 of CMF marks deflate,
        ' which DeflateStream produces.
        compressedBytes(0) = &H58 'zlib CMF
        compressedBytes(1) = &H85 'zlib FLG
        memStrm.Position = 0
        memStrm.Read(compressedBytes, 2, CInt(memStrm.Length))

        ' Adler32 - Checksum (=4 bytes)

        Dim currResult As UInteger = Adler32_ComputeChecksum(decompressedBytes, 0, decompressedByteCount)
        ' BitConverter returns the bytes in machine order, which is little-endian on Windows
        ' x86/x64. The reverse puts the checksum in the big-endian order a zlib trailer uses.
        adlerBytes = BitConverter.GetBytes(currResult)
        Array.Reverse(adlerBytes)
        Array.Copy(adlerBytes, 0, compressedBytes, compressedBytes.Length - 4, adlerBytes.Length)

        compressedByteCount = compressedBytes.Length
        memStrm.Close()
        memStrm.Dispose()

        Return True
    End Function

#End Region

#End Region

#Region "Dir_GetFiles"
    ''' <summary>
    ''' Gets the files matching the search pattern in each of the given directories.
    ''' </summary>
    Public Function MultiPath_GetFiles(ByVal inpPaths As IEnumerable(Of String),
                                       Optional ByVal searchPattern As String = "*.*",
                                       Optional ByVal searchOptions As IO.SearchOption =
                                           IO.SearchOption.TopDirectoryOnly) As String()

        Dim fileList As New List(Of String)
        Dim oneDir As String = ""

        ' Results follow the order of inpPaths. A folder listed twice, or nested under another
        ' with AllDirectories, yields duplicates. A missing folder throws from
        ' Directory.GetFiles.
        For Each oneDir In inpPaths
            Dim dirFiles() As String =
                Directory.GetFiles(oneDir, searchPattern, searchOptions)

            fileList.AddRange(dirFiles)
        Next

        Return fileList.ToArray
    End Function

#End Region

#Region "ADLER32 Checksum"
    ''' <summary>
    ''' Calculates the Adler32 Checksum for the specified byte array.
    ''' </summary>
    ''' <param name="bytesArray">Byte array</param>
    ''' <param name="byteStart">Start byte index</param>
    ''' <param name="bytesToRead">Total bytes to read from array</param>
    ''' <returns>Unsigned integer (32 bit)</returns>
    ''' <remarks></remarks>
    Public Function Adler32_ComputeChecksum(ByVal bytesArray() As Byte,
                                            ByVal byteStart As Integer, ByVal bytesToRead As Integer) As UInteger

        ' a starts at 1, so an empty range returns 1.
        Dim a As UInteger = 1
        Dim b As UInteger = 0
        Dim i As Integer
        Dim currValue As UInteger

        For i = byteStart To (byteStart + bytesToRead - 1)
            a = a + bytesArray(i)
            b = b + a
            ' Reducing modulo 65521 after every byte keeps a and b small. The UInteger sums
            ' never overflow.
            a = CType((a Mod 65521), UInt32)
            b = CType((b Mod 65521), UInt32)
        Next

        ' b fills the upper 16 bits and a the lower 16. A single byte of value 1 gives a = 2,
        ' b = 2, so the result is &H00020002.
        currValue = CType((b * &H10000), UInt32) + a
        Return currValue

    End Function

    ''' <summary>
    ''' Tests if Adler32_ComputeChecksum returns same checksum as that reported at Wiki
    ''' </summary>
    Public Sub Adler32_Test()

        Dim theString As String = "Wikipedia"
        Dim stringBytes() As Byte = New Byte(0) {}
        Dim retNumBytes As Integer = 0

        ArrayB_FromString(theString, stringBytes, retNumBytes)

        Dim stringOut As UInteger = Adler32_ComputeChecksum(stringBytes, 0, stringBytes.Length)
        Dim strHex As String = Hex(stringOut)

        Dim sourceBytes() As Byte = New Byte(3) {}
        sourceBytes = BitConverter.GetBytes(stringOut)

        Dim k As UInteger = stringOut
    End Sub

#End Region

    Public Function GetUserFontsPath() As String

        ' The per-user font folder under local app data. It is not checked to exist.
        Dim userFontsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        userFontsPath = System.IO.Path.Combine(userFontsPath, "Microsoft\Windows\Fonts")

        Return userFontsPath
    End Function

#Region "String/Array Functions"

    ''' <summary>
    ''' Convert string to byte array
    ''' </summary>
    ''' <param name="inpSB">Input string</param>
    ''' <param name="retByteArray">Output byte array</param>
    ''' <param name="retNumBytes">Number of bytes in output array</param>
    ''' <remarks></remarks>
    Public Sub ArrayB_FromStringBuilder(ByRef inpSB As StringBuilder,
                                        ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)

        ReDim retByteArray(CInt(inpSB.Length - 1))
        For i As Integer = 0 To CInt(inpSB.Length - 1)
            ' Asc uses the current ANSI code page, unlike ArrayB_FromString, which always uses
            ' 1252. An empty builder gives an empty array and a count of 0.
            retByteArray(i) = CByte(Asc(inpSB(i)))
        Next

        retNumBytes = CInt(retByteArray.Length)
    End Sub

    Private Sub ArrayB_FromString(ByRef inpString As String,
                                  ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)

        ' Always code page 1252, whatever the system setting, giving one byte per char.
        Dim win1252 As Encoding = Encoding.GetEncoding(1252)

        retByteArray = win1252.GetBytes(inpString)
        retNumBytes = CInt(retByteArray.Length)
    End Sub

    ''' <summary>
    ''' Extract non-whitespace characters from source array into destination array
    ''' </summary>
    ''' <param name="inpBytes">Source byte array</param>
    ''' <param name="outBytes">Destination byte array with whitespace removed</param>
    ''' <returns>Number of removed bytes</returns>
    ''' <remarks></remarks>
    Private Function ArrayB_RemovePDFwhiteSpaceBytes(ByRef inpBytes() As Byte,
                                                     ByRef outBytes() As Byte) As Integer

        Dim i As Integer = 0
        Dim iTrimmed As Integer = 0
        Dim trimCount As Integer = 0

        ReDim outBytes(CInt((inpBytes.Length - 1)))

        For i = 0 To (inpBytes.Length - 1)

            Select Case inpBytes(i)

                Case 0, 9, 10, 12, 13, 32 ' 0: null, 9: tab, 10: lf, 12: ff, 13: cr, 32: sp
                    trimCount += 1

                Case Else
                    outBytes(CInt(iTrimmed)) = inpBytes(i)
                    iTrimmed += 1

            End Select

        Next

        ' With nothing removed, outBytes keeps the full input length. If every byte is
        ' whitespace it becomes empty. The return value is the removed count; the kept count
        ' is outBytes.Length.
        If Not (trimCount = 0) Then ReDim Preserve outBytes(CInt((iTrimmed - 1)))

        Return trimCount

    End Function

    ''' <summary>
    ''' Gets the number of consequitve bytes in the byte arra
    ''' Up to a given number of bytes (or 2,147,483,647 if no max. repeat given)
    ''' </summary>
    ''' <param name="byteArray">Byte array</param>
    ''' <param name="byteArrayLen">Number of bytes in the byte array</param>
    ''' <param name="startPos">Startposition within byte arry</param>
    ''' <param name="maxRepeatCount">Maximum number of consequtive bytes</param>
    ''' <returns></returns>
    Private Function ArrayB_GetByteRepeatCount(ByRef byteArray() As Byte, ByVal byteArrayLen As Integer,
                                               ByVal startPos As Integer,
                                               Optional ByVal maxRepeatCount As Int32 = Int32.MaxValue) As Integer

        Dim sourceByte As Byte
        Dim nextByte As Byte
        Dim i As Integer
        Dim repeatCount As Integer = 0

        sourceByte = byteArray(startPos)
        ' The start byte itself is not counted. Example: 5,5,5,7 from index 0 gives 2. The cap
        ' is checked before counting, so the result never exceeds maxRepeatCount.
        For i = startPos + 1 To byteArrayLen - 1
            nextByte = byteArray(i)
            If (nextByte = sourceByte) = False Then Exit For
            If (repeatCount < maxRepeatCount) = False Then Exit For
            repeatCount = repeatCount + 1
        Next
        Return repeatCount
    End Function

#Region "Hash String Functions"

    Public Function Hash_FromString_SHA512(ByVal theInput As String, ByRef retHashStr As String) As Boolean

        retHashStr = ""
        Try
            Using theSHA512 As SHA512 = SHA512.Create
                ' Input is hashed as UTF-8, and the result is uppercase hex: 128 chars for
                ' SHA-512 and 32 for MD5.
                Dim byteArr As Byte() = theSHA512.ComputeHash(Encoding.UTF8.GetBytes(theInput))
                Dim sb As New StringBuilder()
                For x As Integer = 0 To byteArr.Length - 1
                    sb.Append(byteArr(x).ToString("X2"))
                Next
                retHashStr = sb.ToString
                Hash_FromString_SHA512 = True
            End Using
        Catch ex As Exception
            ' A Nothing input makes GetBytes throw, so it ends here with False and an empty
            ' string.
            retHashStr = ""
            Hash_FromString_SHA512 = False
        End Try
    End Function

    Public Function Hash_FromString_MD5(ByVal theInput As String, ByRef retHashStr As String) As Boolean
        retHashStr = ""
        Try
            Using theMD5 As MD5 = MD5.Create
                Dim byteArr As Byte() = theMD5.ComputeHash(Encoding.UTF8.GetBytes(theInput))
                Dim sb As New StringBuilder()
                For x As Integer = 0 To byteArr.Length - 1
                    sb.Append(byteArr(x).ToString("X2"))
                Next
                retHashStr = sb.ToString
                Hash_FromString_MD5 = True
            End Using
        Catch ex As Exception
            retHashStr = ""
            Hash_FromString_MD5 = False
        End Try
    End Function

    Public Function Hash_FromBytes_MD5(ByVal theInput As Byte()) As String

        ' Unlike the string versions, exceptions here reach the caller.
        Using theMD5 As MD5 = MD5.Create
            Dim byteArr As Byte() = theMD5.ComputeHash(theInput)
            Dim sb As New StringBuilder()
            For x As Integer = 0 To byteArr.Length - 1
                sb.Append(byteArr(x).ToString("X2"))
            Next
            Return sb.ToString
        End Using
    End Function

#End Region

    Public Sub ArrayB_AppendString(ByRef theByteArray() As Byte, ByVal theString As String)

        Dim oldLen As Integer = theByteArray.Length
        ' Len returns 0 for Nothing, so a null string appends nothing. theByteArray itself
        ' must not be Nothing.
        Dim newLen As Integer = Len(theString)

        ReDim Preserve theByteArray(CInt(oldLen - 1 + newLen))

        For i As Integer = 0 To CInt(newLen - 1)
            theByteArray(CInt(oldLen + i)) = CByte(Asc(theString(i)))
        Next

    End Sub

    Public Sub ArrayB_AppendBytes(ByRef theByteArray() As Byte, ByVal theNewBytes() As Byte)

        ' theByteArray must not be Nothing, since its Length is read.
        Dim oldLen As Integer = theByteArray.Length
        Dim newLen As Integer = theNewBytes.Length

        ReDim Preserve theByteArray(CInt(oldLen - 1 + newLen))

        For i As Integer = 0 To CInt(newLen - 1)
            theByteArray(CInt(oldLen + i)) = theNewBytes(i)
        Next

    End Sub

    Public Sub ArrayB_AppendToStringBuilder(ByRef byteArray() As Byte,
                                            ByVal strStartPos As Integer,
                                            ByVal strLength As Integer,
                                            ByVal outSB As StringBuilder)

        Dim i As Integer

        For i = CInt(strStartPos) To CInt(strStartPos + strLength - 1)
            ' Chr maps each byte through the current ANSI code page.
            outSB.Append(Chr(CInt(byteArray(i))))
        Next

    End Sub

    Public Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer,
                                     ByVal strLength As Integer) As String

        ' On .NET Framework, Encoding.Default is the system ANSI code page, so the same bytes
        ' can read differently on another machine.
        Return Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)

    End Function

#End Region

#Region "LogFile Functions"
    ''' <summary>
    ''' Appends a time-stamped line to the log file (by default a monthly file in the user's application data folder).
    ''' </summary>
    ''' <param name="logFN">Name of file to write to</param>
    ''' <param name="logText">Text to append</param>
    Public Sub LogFile_AddEntry(ByVal logFN As String, ByVal logText As String)

        Dim dt As Date = Now() 'the date & time this event occurred
        Dim appIDstring As String
        Dim itWorkedOK As Boolean = False

        ' An empty name selects <roaming AppData>\<assembly name>\AppLog_<name>_yyyy-MM.txt,
        ' giving one file per month.
        If logFN = "" Then
            logFN = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            appIDstring = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            logFN = System.IO.Path.Combine(logFN, appIDstring)

            itWorkedOK = Dir_Create(logFN)
            ' If Dir_Create reports False, the entry is dropped without notice.
            If itWorkedOK = False Then Exit Sub

            'One log file per month
            logFN = System.IO.Path.Combine(logFN, "AppLog_" & My.Application.Info.AssemblyName & "_" & Format(dt.Year, "0000") & "-" & Format(dt.Month, "00") & ".txt")
        End If

        ' Normalize the provided log text for logging - fixed format so can sort easily
        logText = Format(dt.Year, "0000") & "-" & Format(dt.Month, "00") & "-" & Format(dt.Day, "00") & " " & Format(dt.Hour, "00") & ":" & Format(dt.Minute, "00") & ":" & Format(dt.Second, "00") & " " & logText & vbNewLine

        ' LogFile_SyncObject must be assigned before the first call, since SyncLock on Nothing
        ' throws. The lock only serialises writers inside this process. Exit Sub inside the
        ' block still releases it.
        SyncLock LogFile_SyncObject
            Try
                ' Write errors are swallowed, so logging never raises to the caller. Lines are
                ' written as "yyyy-MM-dd HH:mm:ss text" in 24-hour time.
                File.AppendAllText(logFN, logText)
                Exit Sub

            Catch ex As Exception
                ' Ignore all errors w.r.t. logging activity

            End Try
        End SyncLock

    End Sub
#End Region

#Region "BitArray Functions"
    Public Sub BitArray_SetBits(ByRef bits As BitArray, ByRef bitsToAdd As BitArray,
                                ByVal idxPos As Integer, Optional ByVal numBitsToWrite As Integer = -1)

        Dim oldArrLen As Integer
        Dim i As Integer

        ' A count below 1 writes the whole of bitsToAdd, always read from its index 0.
        If numBitsToWrite < 1 Then numBitsToWrite = bitsToAdd.Length

        If IsNothing(bits) Then
            bits = New BitArray(numBitsToWrite)
        Else
            oldArrLen = bits.Length
        End If

        ' Grows to fit. If idxPos lies past the end, the gap is filled with False.
        If bits.Length < (idxPos + numBitsToWrite) Then bits.Length = idxPos + numBitsToWrite

        For i = 0 To numBitsToWrite - 1
            bits.Set(idxPos + i, bitsToAdd(i))
        Next

    End Sub

    Public Sub BitArray_SetBitsByString(ByRef bits As BitArray, ByRef bitsToAdd As String, ByVal idxPos As Integer)

        Dim arrLenToAdd As Integer
        Dim oldArrLen As Integer
        Dim i As Integer
        Dim chkChar As Char = CChar("1")

        arrLenToAdd = bitsToAdd.Length
        If IsNothing(bits) Then
            bits = New BitArray(arrLenToAdd)
        Else
            oldArrLen = bits.Length
        End If

        If bits.Length < (idxPos + arrLenToAdd) Then bits.Length = idxPos + arrLenToAdd

        For i = 0 To arrLenToAdd - 1
            ' Any character other than "1" sets the bit False.
            If bitsToAdd(i) = chkChar Then
                bits.Set(idxPos + i, True)
            Else
                bits.Set(idxPos + i, False)
            End If
        Next

    End Sub

    Public Function BitArray_CompareToString(ByVal bitsArray As BitArray, ByVal bitsStartPos As Integer, ByVal compareToString As String) As Boolean

        Dim compareToArr As New BitArray(0)

        BitArray_SetBitsByString(compareToArr, compareToString, 0)
        ' An empty string compares nothing and returns True.
        BitArray_CompareToString = BitArray_CompareSection(bitsArray, bitsStartPos, compareToArr, 0, compareToString.Length)

    End Function

    Public Function BitArray_CompareSection(ByVal bits1 As BitArray, ByVal bits1startPos As Integer,
                                            ByVal bits2 As BitArray, ByVal bits2startPos As Integer,
                                            ByVal compareLen As Integer) As Boolean

        Dim i As Integer

        ' A compareLen of 0 returns True. Positions past either array's end make the indexer
        ' throw.
        For i = 0 To compareLen - 1
            If Not (bits1(bits1startPos + i) = bits2(bits2startPos + i)) Then Return False
        Next

        Return True

    End Function

    Public Sub BitArray_RemoveBits(ByRef bits As BitArray, ByVal numBitsInArray As Integer, ByVal rmStartIdx As Integer, ByVal rmNumToRemove As Integer)

        Dim i As Integer
        Dim startIdx As Integer
        Dim numBitsAfterRm As Integer

        startIdx = rmStartIdx - 0

        numBitsAfterRm = numBitsInArray - (startIdx + rmNumToRemove)
        For i = 0 To numBitsAfterRm - 1
            ' Shifts the tail left over the removed span, then shortens the array. Example: 10
            ' bits, removing 3 at index 2, moves bits 5..9 to 2..6 and leaves 7 bits.
            bits(rmStartIdx + i) = bits(startIdx + rmNumToRemove + i)
        Next
        bits.Length = bits.Length - rmNumToRemove

    End Sub

    Public Sub BitArray_AppendBytes(ByRef bits As BitArray, ByRef byteArray() As Byte,
                                    ByVal byteStartIdx As Integer, ByVal numBytesToAdd As Integer)

        Dim iCnt As Integer
        Dim oldArrLen As Integer
        Dim newArrLen As Integer
        Dim i As Integer
        Dim bIdx As Integer

        newArrLen = numBytesToAdd * 8

        If IsNothing(bits) Then
            bits = New BitArray(0)
        Else
            oldArrLen = bits.Length
        End If

        ' Setting Length pads with False bits, which the loop then overwrites.
        bits.Length = oldArrLen + newArrLen

        iCnt = oldArrLen
        For i = byteStartIdx To byteStartIdx + numBytesToAdd - 1
            ' Bits are appended most significant first: bIdx 7 comes out first.
            ' BitArray_TwoPowersBYTE is only declared here and must be filled before this
            ' runs.
            For bIdx = 7 To 0 Step -1
                If (byteArray(i) And BitArray_TwoPowersBYTE(bIdx)) = BitArray_TwoPowersBYTE(bIdx) Then
                    bits(iCnt) = True
                Else
                    bits(iCnt) = False
                End If
                iCnt = iCnt + 1
            Next
        Next
    End Sub

    Public Sub BitArray_AppendString(ByRef bits As BitArray, ByRef bitsToAdd As String)

        Dim newArrLen As Integer
        Dim oldArrLen As Integer
        Dim i As Integer

        newArrLen = bitsToAdd.Length
        If IsNothing(bits) Then
            bits = New BitArray(0)
        Else
            oldArrLen = bits.Length
        End If
        bits.Length = oldArrLen + newArrLen

        ' Mid is 1-based, hence the -1 when indexing the bits.
        For i = 1 To newArrLen
            If Mid(bitsToAdd, i, 1) = "1" Then
                bits.Set(oldArrLen + i - 1, True)
            Else
                bits.Set(oldArrLen + i - 1, False)
            End If
        Next
    End Sub

    Public Function BitArray_Instr_INT(ByVal startPos As Integer,
                                       ByRef bits As BitArray, ByRef intArray() As Integer,
                                       ByVal valToFind As Boolean, Optional ByVal findTransition As Boolean = False) As Integer
        Return BitArray_Instr_INT_2(startPos, bits, intArray, valToFind, findTransition)
    End Function

    ''' <summary>
    ''' intArray must mirror bits in 32-bit words, with word k holding bits 32k to 32k+31. Words
    ''' that hold none of the wanted value are skipped.
    ''' </summary>
    Public Function BitArray_Instr_INT_2(ByVal startPos As Integer,
                                         ByRef bits As BitArray, ByRef intArray() As Integer,
                                         ByVal valToFind As Boolean, Optional ByVal findTransition As Boolean = False) As Integer

        Dim nextBitVal As Integer
        Dim allBitsCnt As Integer
        Dim bitVal As Boolean
        Dim prevTransitionBit As Boolean
        Dim llIdx As Integer
        Dim prevLLbit As Boolean
        Dim skipBitCnt As Integer
        Dim bits32Idx As Integer
        Dim bits32Cnt As Integer
        Dim i As Integer

        If startPos < 0 Then startPos = 0
        allBitsCnt = bits.Length
        prevTransitionBit = False

        ' With fewer than 128 bits after startPos, a plain bit scan is used instead of the
        ' word skip.
        If (bits.Length - startPos) < 128 Then
            'just small area - do NOT handle from UINT32 into bits more than in needed.
            Return BitArray_Instr(startPos, bits, valToFind, findTransition)
        End If

        'Find the integer boundary after the startPos bit:
        'WITH that bit in mind, start at the NEXT INT32 boundary
        skipBitCnt = startPos + (32 - (startPos Mod 32))
        'trunc to lower bound; also where the bit search starts if no matching integer is found
        llIdx = (bits.Length - (bits.Length Mod 32))
        bits32Idx = skipBitCnt \ 32
        bits32Cnt = llIdx \ 32

        'Process any the startPos up to INT32 boundary bits
        For i = startPos To skipBitCnt - 1
            If bits(i) = valToFind Then
                If findTransition = False Then
                    'Leading bit match found, return first match
                    BitArray_Instr_INT_2 = i
                    Exit Function
                Else
                    'Check if bit before here is a transition
                    If i > 0 Then
                        prevTransitionBit = bits(CInt(i - 1))
                    Else
                        prevTransitionBit = False
                    End If
                    If Not (prevTransitionBit = valToFind) Then
                        BitArray_Instr_INT_2 = i
                        Exit Function
                    End If
                End If
            End If
        Next

Next32BitArray:
        'Loop through the STORED INT32 array
        Do While (1 = 1)

            If valToFind = False Then
                'Find first integer that is not FFFFFFFF
                For i = bits32Idx To bits32Cnt - 1
                    ' -1 is a word with all 32 bits set, so it holds no False bit.
                    If Not (intArray(i) = -1) Then
                        llIdx = i * 32
                        Exit For
                    End If
                Next i

            Else
                'Find first integer that is not ZERO
                For i = bits32Idx To bits32Cnt - 1
                    ' A zero word holds no True bit.
                    If intArray(i) <> 0 Then
                        llIdx = i * 32
                        Exit For
                    End If
                Next i
            End If

            If findTransition = False Then
                'Find first matching bit starting with the CURRENT bit
                For i = llIdx To allBitsCnt - 1
                    If bits(i) = valToFind Then
                        BitArray_Instr_INT_2 = i
                        Exit Function
                    End If
                Next i
            Else
                'Start with looking at the FIRST BIT PREV TO STARTIDX!!!!
                'It should never get that far, but it is needed!!
                If llIdx = 0 Then
                    prevLLbit = False
                Else
                    prevLLbit = bits(CInt(llIdx - 1))
                End If
                If bits32Idx < (bits32Cnt - 1) Then
                    nextBitVal = -1
                Else
                    nextBitVal = llIdx + 32
                End If

                For i = llIdx To allBitsCnt - 1
                    bitVal = CBool(bits.Get(i))
                    If bitVal = valToFind Then
                        If Not (prevLLbit = valToFind) Then
                            'Found transition
                            BitArray_Instr_INT_2 = i
                            Exit Function
                        Else
                            If i = nextBitVal Then
                                'end of 32BitArray
                                bits32Idx = CInt(i \ 32)        'force a re-scan after this bit
                                GoTo Next32BitArray
                            End If
                        End If
                    End If
                    prevLLbit = bitVal
                Next i
            End If
            Exit Do
        Loop

        'Not found
        BitArray_Instr_INT_2 = -1

    End Function

    Public Function BitArray_Instr(ByVal startPos As Integer, ByRef bits As BitArray,
                                   ByVal valToFind As Boolean, Optional ByVal findTransition As Boolean = False) As Integer

        Dim i As Integer
        Dim prevBitVal As Boolean
        Dim allBitsCnt As Integer

        If startPos < 0 Then startPos = 0
        allBitsCnt = bits.Length

        prevBitVal = False
        ' With findTransition, a match counts only where the previous bit differs or at index
        ' 0. The bit before startPos is checked too. Example: bits 0,0,1,1 searching True
        ' gives 2. Starting at 3 gives -1, since bit 2 is also True.
        For i = startPos To allBitsCnt - 1
            If bits(i) = valToFind Then
                If findTransition = False Then
                    'Leading bit match found, return first match
                    BitArray_Instr = i
                    Exit Function
                Else
                    'Check if bit before here is a transition
                    If i > 0 Then
                        prevBitVal = bits(CInt(i - 1))
                    Else
                        prevBitVal = False
                    End If
                    If Not (prevBitVal = valToFind) Then
                        BitArray_Instr = i
                        Exit Function
                    End If
                End If
            End If
        Next

        BitArray_Instr = -1
    End Function

    ''' <summary>
    ''' Convert a group of bits in the byte array to long datatype
    ''' </summary>
    ''' <param name="inpBits">BitArray of input bits</param>
    ''' <param name="startIdx">Starting position in BitArray</param>
    ''' <param name="numBits">Number of bits to take from BitArray</param>
    ''' <returns>64bit signed long</returns>
    ''' <remarks></remarks>
    Public Function BitArray_GetLongFromBits(ByVal inpBits As BitArray, ByVal startIdx As Integer, ByVal numBits As Integer) As Long

        Dim bitsBA As New BitArray(numBits)
        Dim i As Integer
        Dim tmpByteArr() As Byte
        Dim longBytes() As Byte
        Dim longVal As Long

        For i = 0 To numBits - 1
            bitsBA(i) = inpBits(startIdx + i)
        Next

        ReDim tmpByteArr(0)

        BitArray_ConvertToByteArray(bitsBA, 0, tmpByteArr)

        ' longBytes holds 8 bytes, so the converted bits must fit in 8 bytes, i.e. numBits up
        ' to 64.
        ReDim longBytes(7)

        For i = tmpByteArr.Length - 1 To 0 Step -1
            longBytes(i + (8 - tmpByteArr.Length)) = tmpByteArr(i)
        Next

        Array.Reverse(longBytes)

        longVal = BitConverter.ToInt64(longBytes, 0)
        longVal = longVal >> (8 - (numBits Mod 8))

        Return longVal

    End Function

    Public Function BitArray_GetBitsFromLong(ByVal inpLong As Long, ByVal numBits As Integer) As BitArray

        ' Result index 0 is the highest of numBits bits. Example: 5 with 4 bits gives
        ' False,True,False,True. Only 0 to 2^numBits - 1 maps exactly, and a negative value
        ' gives all False.
        Dim bits As New BitArray(numBits)
        Dim bitsIdx As Integer = 0
        Dim lngFac As Long

        'Go from MSB first
        For i As Integer = numBits - 1 To 0 Step -1

            lngFac = CType(Math.Pow(2, i), Long)
            If inpLong >= lngFac Then
                bits(bitsIdx) = True
                inpLong = inpLong - lngFac
            Else
                bits(bitsIdx) = False
            End If
            bitsIdx = bitsIdx + 1
        Next

        Return bits
    End Function

#End Region

End Module
