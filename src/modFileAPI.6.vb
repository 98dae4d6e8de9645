Partial Module modFileAPI

    ''' <summary>
    ''' The boolean-to-bit packers read this at indices 7 down to 0, so it must be filled before
    ''' they run.
    ''' </summary>
    Dim BitArray_TwoPowersBYTE() As Byte


    ''' <summary>
    ''' Up filter: each output byte is the current byte minus the byte directly above, modulo 256.
    ''' Example: current 10 and above 250 give -240, stored as 16. The output is one byte longer
    ''' than the row, with the type byte 2 first.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG2_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim bPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim gPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim rPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim aPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values

        Dim tmpInt As Integer
        Dim i As Integer

        ' ByRef lets this replace the caller's array. Index 0 holds the filter type, so the row
        ' data is shifted by one.
        ReDim outRowBytes(0 To currRowBytes.Length - 1 + 1)

        outRowBytes(0) = 2

        Select Case bitsPerPixel
            Case 8
                For i = 0 To currRowBytes.Length - 1
                    bPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - bPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)
                Next
            Case 16
                ' The unrolled i += 1 steps cover one whole pixel per pass. The row length must
                ' therefore be a multiple of bitsPerPixel \ 8, and prevRowBytes must be at least
                ' as long.
                For i = 0 To currRowBytes.Length - 1
                    bPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - bPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    gPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - gPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)
                Next
            Case 24
                For i = 0 To currRowBytes.Length - 1
                    bPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - bPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    gPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - gPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    rPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - rPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)
                Next
            Case 32
                For i = 0 To currRowBytes.Length - 1
                    bPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - bPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    gPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - gPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    rPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - rPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)

                    i += 1

                    aPixel = prevRowBytes(i)

                    tmpInt = currRowBytes(i) - aPixel
                    If tmpInt < 0 Then tmpInt = &H100 + tmpInt
                    outRowBytes(i + 1) = CByte(tmpInt)
                Next
        End Select

    End Sub


    ''' <summary>
    ''' Average filter for one byte: predicts from the floor of (left + above) / 2 and stores the
    ''' difference modulo 256. Example: left 7 and above 10 give 17 \ 2 = 8, so a current byte of 5
    ''' encodes as 253.
    ''' </summary>
    Public Function ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer, prevVbyte As Integer) As Byte
        Dim sum As Integer = prevHbyte + prevVbyte
        Dim avgA As Double = CDbl(sum) / 2.0
        Dim avgB As Integer = CInt(sum) \ 2
        If avgB > avgA Then avgB -= 1
        avgB = avgB Mod &H100

        Dim tmpInt As Integer

        ' Negative differences are wrapped into 0..255 first, since CByte would otherwise throw
        ' OverflowException.
        tmpInt = currByte - avgB
        If tmpInt < 0 Then tmpInt = &H100 + tmpInt
        Return CByte(tmpInt)
    End Function

    ''' <summary>
    ''' Average filter for a row. bPixel, gPixel, rPixel and aPixel each hold the previous pixel's
    ''' byte for the same channel, so "left" is one whole pixel back. All four start at 0 for the
    ''' first pixel.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG3_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim bPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim gPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim rPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim aPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values

        Dim prevVbyte As Byte = 0 ' the Byte value immediately ABOVE the first Byte containing the current pixel values
        Dim i As Integer

        ReDim outRowBytes(0 To currRowBytes.Length - 1 + 1)

        outRowBytes(0) = 3

        Select Case bitsPerPixel
            Case 8
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte)
                    ' This must be the raw current byte, not the encoded one, so the next pixel
                    ' predicts from original values.
                    bPixel = currRowBytes(i)
                Next
            Case 16
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte)
                    gPixel = currRowBytes(i)
                Next

            Case 24
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte)
                    gPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), rPixel, prevVbyte)
                    rPixel = currRowBytes(i)
                Next
            Case 32
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte)
                    gPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), rPixel, prevVbyte)
                    rPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(i), aPixel, prevVbyte)
                    aPixel = currRowBytes(i)
                Next
        End Select

    End Sub


    ''' <summary>
    ''' Paeth predictor for one byte: estimate p = left + above - upper-left, then pick whichever of
    ''' the three neighbours is nearest to p. Ties go to left, then above, then upper-left. The
    ''' decoder must break ties in the same order or rows will not round-trip. Example: left 100,
    ''' above 50, upper-left 60 gives p 90 and distances 10, 40 and 30, so left (100) is chosen and
    ''' a current byte of 98 encodes as 254.
    ''' </summary>
    Public Function ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer, prevVbyte As Integer, prevVbyteLeft As Integer) As Byte
        Dim pBytePerfect As Integer
        Dim pBytePrevH As Integer
        Dim pBytePrevV As Integer
        Dim pBytePrevVL As Integer

        ' This is Integer, so the estimate may fall below 0 or above 255 without overflow; only
        ' the distances are used.
        pBytePerfect = prevHbyte + prevVbyte - prevVbyteLeft

        pBytePrevH = Math.Abs(pBytePerfect - prevHbyte)
        pBytePrevV = Math.Abs(pBytePerfect - prevVbyte)
        pBytePrevVL = Math.Abs(pBytePerfect - prevVbyteLeft)

        Dim paethByte As Integer = 0

        If pBytePrevH <= pBytePrevV And pBytePrevH <= pBytePrevVL Then
            ' paethByte = the previous horizontal value (prevHbyte)
            paethByte = prevHbyte
        ElseIf pBytePrevV <= pBytePrevVL Then
            ' paethByte = the previous value above (prevVbyte)
            paethByte = prevVbyte
        Else
            ' paethByte = the previous diagonal value (prevVbyteLeft)
            paethByte = prevVbyteLeft
        End If

        Dim retInt As Integer
        ' The difference is wrapped into 0..255 because CByte throws OverflowException on a
        ' negative value.
        retInt = currByte - paethByte
        If retInt < 0 Then retInt = &H100 + retInt
        Return CByte(retInt)
    End Function

    ''' <summary>
    ''' Paeth filter for a row. Upper-left is the byte stepSize positions back in the previous row,
    ''' and 0 for the first pixel, matching the left neighbour's starting value of 0.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG4_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim bPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim gPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim rPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim aPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values

        Dim prevVbyte As Byte = 0 ' the Byte value immediately ABOVE the first Byte containing the current pixel values
        Dim prevVbyteLeft As Byte = 0 ' the Byte ABOVE and infinitesimally LESS THAN that of the first Byte containing the current pixel values (could be same as prevVbyte for a one-byte-per-pixel image)

        Dim numBytesPerRow As Integer
        numBytesPerRow = numColumns * (bitsPerPixel \ 8)

        Dim stepSize As Integer
        stepSize = bitsPerPixel \ 8 ' number of bytes to step through the row for each column

        Dim i As Integer

        ReDim outRowBytes(0 To currRowBytes.Length - 1 + 1)

        outRowBytes(0) = 4

        Select Case bitsPerPixel
            Case 8
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte, prevVbyteLeft)
                    bPixel = currRowBytes(i)
                Next
            Case 16
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte, prevVbyteLeft)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte, prevVbyteLeft)
                    gPixel = currRowBytes(i)
                Next
            Case 24
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte, prevVbyteLeft)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte, prevVbyteLeft)
                    gPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), rPixel, prevVbyte, prevVbyteLeft)
                    rPixel = currRowBytes(i)
                Next
            Case 32
                For i = 0 To currRowBytes.Length - 1
                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), bPixel, prevVbyte, prevVbyteLeft)
                    bPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), gPixel, prevVbyte, prevVbyteLeft)
                    gPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), rPixel, prevVbyte, prevVbyteLeft)
                    rPixel = currRowBytes(i)

                    i += 1

                    prevVbyte = prevRowBytes(i) ' first time through, this value does not matter
                    If i < stepSize Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(i - stepSize)
                    End If

                    outRowBytes(i + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(i), aPixel, prevVbyte, prevVbyteLeft)
                    aPixel = currRowBytes(i)
                Next
        End Select


    End Sub


    ''' <summary>
    ''' Builds all five filtered versions of one row and keeps the one whose bytes, read as signed
    ''' values, have the smallest sum of magnitudes. Ties go to the lowest filter type because the
    ''' checks run from 0 to 4 in order.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG_GetBestRowEncoding(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)

        Dim numBytesPerRow As Integer
        numBytesPerRow = numColumns * (bitsPerPixel \ 8)

        Dim rowBytesPNG0() As Byte
        ReDim rowBytesPNG0(0 To numBytesPerRow - 1)
        ArrayB_PerformDifferencing_PNG0_GetRowBytes(currRowBytes, rowBytesPNG0, numColumns, bitsPerPixel)

        Dim rowBytesPNG1() As Byte
        ReDim rowBytesPNG1(0 To numBytesPerRow - 1)
        ArrayB_PerformDifferencing_PNG1_GetRowBytes(currRowBytes, rowBytesPNG1, numColumns, bitsPerPixel)

        Dim rowBytesPNG2() As Byte
        ReDim rowBytesPNG2(0 To numBytesPerRow - 1)
        ArrayB_PerformDifferencing_PNG2_GetRowBytes(currRowBytes, prevRowBytes, rowBytesPNG2, numColumns, bitsPerPixel)

        Dim rowBytesPNG3() As Byte
        ReDim rowBytesPNG3(0 To numBytesPerRow - 1)
        ArrayB_PerformDifferencing_PNG3_GetRowBytes(currRowBytes, prevRowBytes, rowBytesPNG3, numColumns, bitsPerPixel)

        Dim rowBytesPNG4() As Byte
        ReDim rowBytesPNG4(0 To numBytesPerRow - 1)
        ArrayB_PerformDifferencing_PNG4_GetRowBytes(currRowBytes, prevRowBytes, rowBytesPNG4, numColumns, bitsPerPixel)

        Dim lowestSumPNG0 As Integer = 0
        Dim lowestSumPNG1 As Integer = 0
        Dim lowestSumPNG2 As Integer = 0
        Dim lowestSumPNG3 As Integer = 0
        Dim lowestSumPNG4 As Integer = 0

        Dim i As Integer
        Dim tmpValue As Integer

        ' Runs over numBytesPerRow + 1 entries, the filter-type byte plus the row data, so each
        ' candidate array must be at least that long. Index 0 is counted in every sum.
        For i = 0 To numBytesPerRow
            tmpValue = rowBytesPNG0(i)
            ' Bytes above 127 are read as negative, so 254 counts as 2 and 128 counts as 128. Rows
            ' of small up-or-down changes therefore score lowest.
            If tmpValue > &H7F Then tmpValue = Math.Abs(tmpValue - &H100)
            lowestSumPNG0 += tmpValue

            tmpValue = rowBytesPNG1(i)
            If tmpValue > &H7F Then tmpValue = Math.Abs(tmpValue - &H100)
            lowestSumPNG1 += tmpValue

            tmpValue = rowBytesPNG2(i)
            If tmpValue > &H7F Then tmpValue = Math.Abs(tmpValue - &H100)
            lowestSumPNG2 += tmpValue

            tmpValue = rowBytesPNG3(i)
            If tmpValue > &H7F Then tmpValue = Math.Abs(tmpValue - &H100)
            lowestSumPNG3 += tmpValue

            tmpValue = rowBytesPNG4(i)
            If tmpValue > &H7F Then tmpValue = Math.Abs(tmpValue - &H100)
            lowestSumPNG4 += tmpValue
        Next

        If lowestSumPNG0 <= lowestSumPNG1 And lowestSumPNG0 <= lowestSumPNG2 And lowestSumPNG0 <= lowestSumPNG3 And lowestSumPNG0 <= lowestSumPNG4 Then
            ' Array assignment hands the chosen array itself to the caller, not a copy.
            outRowBytes = rowBytesPNG0
        ElseIf lowestSumPNG1 <= lowestSumPNG0 And lowestSumPNG1 <= lowestSumPNG2 And lowestSumPNG1 <= lowestSumPNG3 And lowestSumPNG1 <= lowestSumPNG4 Then
            outRowBytes = rowBytesPNG1
        ElseIf lowestSumPNG2 <= lowestSumPNG0 And lowestSumPNG2 <= lowestSumPNG1 And lowestSumPNG2 <= lowestSumPNG3 And lowestSumPNG2 <= lowestSumPNG4 Then
            outRowBytes = rowBytesPNG2
        ElseIf lowestSumPNG3 <= lowestSumPNG0 And lowestSumPNG3 <= lowestSumPNG1 And lowestSumPNG3 <= lowestSumPNG2 And lowestSumPNG3 <= lowestSumPNG4 Then
            outRowBytes = rowBytesPNG3
        Else
            outRowBytes = rowBytesPNG4
        End If


    End Sub

    ''' <summary>
    ''' Every output row gets one extra leading filter-type byte. Example: 3 columns at 24 bpp is 9
    ''' bytes per row, so 27 input bytes make 3 rows and 30 output bytes, with rows starting at 0,
    ''' 10 and 20.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        '' ++++++ performs PNG differencing preparation, choosing the filter type for each row
        '   PNG differencing information can be found @ www.w3.org/TR/PNG-Filters.html and 
        '   www.libpng.org/pub/png/book/chapter09.html and 
        '   http://www.libpng.org/pub/png/spec/iso/index-object.html#9Filters


        Dim bPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim gPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim rPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim aPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values


        Dim numBytesPerRow As Integer
        ' bitsPerPixel must be a multiple of 8 and at least 8. Below 8 this is 0, and the
        ' row-count division below throws DivideByZeroException.
        numBytesPerRow = numColumns * (bitsPerPixel \ 8)

        Dim numRows As Integer
        ' Any bytes after the last whole row are ignored.
        numRows = inpBytes.Length \ numBytesPerRow

        ReDim outBytes(0 To inpBytes.Length - 1 + numRows)

        Dim idxOutRow As Integer
        idxOutRow = 0

        Dim currRowBytes(0 To numBytesPerRow - 1) As Byte
        ' This starts as all zeros, so the first row is filtered as if a zero row lay above it, as
        ' PNG requires.
        Dim prevRowBytes(0 To numBytesPerRow - 1) As Byte

        Dim i As Integer

        Dim idxInpCurrRowStart As Integer
        idxInpCurrRowStart = 0

        Dim idxOutCurrRowStart As Integer

        For i = 0 To numRows - 1
            idxInpCurrRowStart = numBytesPerRow * i
            idxOutCurrRowStart = (numBytesPerRow + 1) * i

            Dim outRowBytes(0 To numBytesPerRow - 1) As Byte
            ' copy the current row's bytes from inpBytes to currRowBytes
            Array.Copy(inpBytes, idxInpCurrRowStart, currRowBytes, 0, currRowBytes.Length)
            ArrayB_PerformDifferencing_PNG_GetBestRowEncoding(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)

            Array.Copy(outRowBytes, 0, outBytes, idxOutCurrRowStart, outRowBytes.Length)

            ' The raw, unfiltered row becomes the previous row. Filters 2 to 4 must predict from
            ' original values, not from filtered ones.
            Array.Copy(currRowBytes, 0, prevRowBytes, 0, prevRowBytes.Length)

        Next

    End Sub

    ''' <summary>
    ''' Reverses PNG filtering. Each input row is one filter-type byte followed by numBytesPerRow
    ''' filtered bytes. Example: 9 bytes per row and 30 input bytes give 3 rows and 27 output bytes.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)
        Dim bPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim gPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim rPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values
        Dim aPixel As Byte = 0 ' the Byte value immediately BEFORE the first Byte containing the current pixel values

        Dim numBytesPerRow As Integer
        numBytesPerRow = numColumns * (bitsPerPixel \ 8)


        Dim numRows As Integer
        numRows = inpBytes.Length \ (numBytesPerRow + 1)

        ReDim outBytes(0 To numBytesPerRow * numRows - 1)

        Dim idxOutRow As Integer
        idxOutRow = 0

        Dim PNGtype As Byte

        Dim currRowBytes(0 To numBytesPerRow - 1) As Byte
        Dim prevRowBytes(0 To numBytesPerRow - 1) As Byte
        Dim outRowBytes(0 To numBytesPerRow - 1) As Byte

        Dim i As Integer

        Dim idxInpCurrRowStart As Integer = 0
        Dim idxOutCurrRowStart As Integer

        For i = 0 To numRows - 1
            ' Byte 0 of each input row selects the filter, and the row data starts one byte later.
            PNGtype = inpBytes(idxInpCurrRowStart)
            Array.Copy(inpBytes, idxInpCurrRowStart + 1, currRowBytes, 0, currRowBytes.Length)

            Select Case PNGtype
                Case 0
                    ArrayB_DeDifference_PNG0_GetRowBytes(currRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 1
                    ArrayB_DeDifference_PNG1_GetRowBytes(currRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 2
                    ArrayB_DeDifference_PNG2_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 3
                    ArrayB_DeDifference_PNG3_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 4
                    ArrayB_DeDifference_PNG4_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
            End Select

            Array.Copy(outRowBytes, 0, outBytes, idxOutCurrRowStart, outRowBytes.Length)

            ' The reconstructed row, not the filtered input, is kept as the row above, because
            ' undoing filters 2 to 4 needs the original values.
            Array.Copy(outRowBytes, 0, prevRowBytes, 0, prevRowBytes.Length)

            ' Input rows are one byte longer than output rows because of the type byte.
            idxInpCurrRowStart += (numBytesPerRow + 1)
            idxOutCurrRowStart += numBytesPerRow
        Next


    End Sub

    ' ========= END: PNG

    Public Sub ArrayB_BGRAtoBGR(ByRef mainArray() As Byte)
        ' remove the Alpha channel values from BGRA color values (32 BPP)

        Dim numSaveBGR As Integer
        ' Compacts in place: the write index advances 3 per pixel and never passes the read index,
        ' which advances 4, so no unread byte is overwritten. Example: 8 bytes (2 pixels) become
        ' 6. The length must be a multiple of 4, or i + 1 or i + 2 can run past the end.
        numSaveBGR = CInt(mainArray.Length * 3 / 4)

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        Dim currByte As Byte = 0

        For i = 0 To mainArray.Length - 1 Step 4
            mainArray(idxSave) = mainArray(i + 0)
            idxSave += 1

            mainArray(idxSave) = mainArray(i + 1)
            idxSave += 1

            mainArray(idxSave) = mainArray(i + 2)
            idxSave += 1

        Next

        ReDim Preserve mainArray(0 To numSaveBGR - 1)
    End Sub

    Public Sub ArrayB_CMYKAtoCMYK(ByRef mainArray() As Byte)
        ' remove the Alpha channel values from CMYKA color values (40 BPP)

        Dim numSaveCMYK As Integer
        numSaveCMYK = CInt(mainArray.Length * 4 / 5)   ' might need to be divided by 4 instead of 5

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        Dim currByte As Byte = 0

        ' Same in-place compaction as the BGRA version, reading 5 bytes for every 4 written; the
        ' fifth byte of each group is dropped. Example: 10 bytes become 8.
        For i = 0 To mainArray.Length - 1 Step 5
            mainArray(idxSave) = mainArray(i + 0)
            idxSave += 1

            mainArray(idxSave) = mainArray(i + 1)
            idxSave += 1

            mainArray(idxSave) = mainArray(i + 2)
            idxSave += 1

            mainArray(idxSave) = mainArray(i + 3)
            idxSave += 1

        Next

        ReDim Preserve mainArray(0 To numSaveCMYK - 1)
    End Sub

    ''' <summary>
    ''' Copies each row into a longer row whose length is rounded up to a multiple of imgPadToBytes;
    ''' the extra bytes stay zero from ReDim. Example: width 5 at 24 bpp is 15 bytes, padded to 16
    ''' when imgPadToBytes is 4.
    ''' </summary>
    Public Sub ArrayB_AddImageRowPadding(ByRef imageBytes() As Byte, imageBPP As Integer, imageWidth As Integer, imgPadToBytes As Integer)
        Dim numBytesPerPixel As Integer
        numBytesPerPixel = imageBPP \ 8

        Dim numBytesPerImgRow As Integer
        numBytesPerImgRow = imageWidth * numBytesPerPixel

        Dim numBytesPerRowPadded As Integer
        numBytesPerRowPadded = numBytesPerImgRow

        ' imgPadToBytes of 0 throws DivideByZeroException here. An imageBPP below 8 makes the row
        ' 0 bytes long, and then the row count below throws.
        If numBytesPerRowPadded Mod imgPadToBytes <> 0 Then
            numBytesPerRowPadded += imgPadToBytes - (numBytesPerRowPadded Mod imgPadToBytes)
        End If

        Dim numRows As Integer
        ' Bytes past the last whole row are dropped.
        numRows = imageBytes.Length \ numBytesPerImgRow

        Dim retBytesPadded() As Byte
        ReDim retBytesPadded(0 To (numBytesPerRowPadded * numRows) - 1)

        Dim i As Integer
        For i = 0 To numRows - 1
            ' copy the row as-is (will need to be padded)
            Array.Copy(imageBytes, i * numBytesPerImgRow, retBytesPadded, i * numBytesPerRowPadded, numBytesPerImgRow)
        Next

        imageBytes = retBytesPadded
    End Sub

    ''' <summary>
    ''' Alpha is byte 3 of every 4-byte group. The length should be a multiple of 4, since a
    ''' trailing partial group makes i + 3 run past the end.
    ''' </summary>
    Public Sub ArrayB_BGRA_GetA(ByRef mainArray() As Byte, ByRef retAbytes() As Byte)

        Dim numOrigBGRA As Integer
        numOrigBGRA = mainArray.Length \ 4

        ReDim retAbytes(0 To numOrigBGRA - 1)

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        For i = 0 To mainArray.Length - 1 Step 4
            retAbytes(idxSave) = mainArray(i + 3)
            idxSave += 1
        Next
    End Sub

    ''' <summary>
    ''' Alpha is byte 4 of every 5-byte group, with the same multiple-of-5 requirement on the
    ''' length.
    ''' </summary>
    Public Sub ArrayB_CMYKA_GetA(ByRef mainArray() As Byte, ByRef retAbytes() As Byte)
        Dim numOrigCMYKA As Integer
        numOrigCMYKA = mainArray.Length \ 5

        ReDim retAbytes(0 To numOrigCMYKA - 1)

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        For i = 0 To mainArray.Length - 1 Step 5
            retAbytes(idxSave) = mainArray(i + 4)
            idxSave += 1
        Next
    End Sub

    ''' <summary>
    ''' Turns separate planes into pixel order: two 3-byte planes a and b give a0 b0 a1 b1 a2 b2.
    ''' Every plane's length is taken from the first plane, so a shorter plane throws
    ''' IndexOutOfRangeException and extra bytes in a longer plane are ignored. An empty outer array
    ''' throws on byteArrays(0).
    ''' </summary>
    Public Sub ArrayB_InterleaveArrays(ByRef byteArrays As Byte()(), ByRef retBytes() As Byte)
        ' ++++++ interleave the various color values to display the proper color (use for CMYK color components and similar)

        Dim numBytesPerComponent As Integer
        numBytesPerComponent = byteArrays(0).Length

        Dim numComponents As Integer
        numComponents = byteArrays.Length

        ReDim retBytes(0 To numBytesPerComponent * byteArrays.Count - 1)

        Dim lastComponentIdx As Integer = numComponents - 1
        Dim lastByteIdx As Integer = numBytesPerComponent - 1

        Dim i As Integer
        Dim j As Integer

        Dim retI As Integer
        retI = 0

        For i = 0 To lastByteIdx
            For j = 0 To lastComponentIdx
                retBytes(retI) = byteArrays(j)(i)
                retI += 1
            Next
        Next
    End Sub

    Public Sub ArrayB_InterleaveArrays(byteArrays As List(Of Byte()), ByRef retBytes() As Byte)
        ' ++++++ interleave the various color values to display the proper color (use for CMYK color components and similar)
        ArrayB_InterleaveArrays(byteArrays.ToArray(), retBytes)
    End Sub

    ''' <summary>
    ''' componentIdx must be 0 to 3, because the source is read in 4-byte groups.
    ''' </summary>
    Public Sub ArrayB_CMYK_GetComponent(ByRef mainArray() As Byte, componentIdx As Integer, ByRef retBytes() As Byte)
        Dim numBytes As Integer
        numBytes = mainArray.Length \ 4

        ReDim retBytes(0 To numBytes - 1)

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        For i = 0 To mainArray.Length - 1 Step 4
            retBytes(idxSave) = mainArray(i + componentIdx)
            idxSave += 1
        Next
    End Sub

    ''' <summary>
    ''' componentIdx must be below totalNumComponents, and totalNumComponents must not be 0.
    ''' </summary>
    Public Sub ArrayB_GetColorComponent(ByRef mainArray() As Byte, componentIdx As Integer, totalNumComponents As Integer, ByRef retBytes() As Byte)
        Dim numBytes As Integer
        numBytes = mainArray.Length \ totalNumComponents

        ReDim retBytes(0 To numBytes - 1)

        Dim i As Integer
        Dim idxSave As Integer
        idxSave = 0

        For i = 0 To mainArray.Length - 1 Step totalNumComponents
            retBytes(idxSave) = mainArray(i + componentIdx)
            idxSave += 1
        Next
    End Sub

    ''' <summary>
    ''' Packs booleans row-major (index y * inpWidth + x) into bytes. The first pixel of each byte
    ''' goes to position 7, counting down to 0, using BitArray_TwoPowersBYTE, which must be filled
    ''' before this runs.
    ''' </summary>
    Public Sub ArrayB_FromBitBoolArray1D(ByRef inpBools() As Boolean, ByRef retBytes() As Byte, inpWidth As Integer, inpHeight As Integer, Optional padRowToBits As Integer = 0)
        ' 0 means no padding; 1 keeps the Mod operations below from dividing by zero.
        If padRowToBits = 0 Then padRowToBits = 1

        ' calculate the number of bits in each row of inpBools
        Dim rowNumBitsPADDED As Integer
        rowNumBitsPADDED = inpWidth
        If rowNumBitsPADDED Mod padRowToBits <> 0 Then rowNumBitsPADDED += padRowToBits - (rowNumBitsPADDED Mod padRowToBits)

        ' calculate the remainder number of bits at the end of each row that will be padded
        Dim remainderNumBits As Integer
        remainderNumBits = rowNumBitsPADDED - inpWidth

        Dim totalImgBits As Integer
        ' Example: width 10 with padRowToBits 8 gives 16 bits per row; with height 2 that is 32
        ' bits, or 4 bytes.
        totalImgBits = rowNumBitsPADDED * inpHeight

        Dim totalImgBytesDbl As Double
        totalImgBytesDbl = totalImgBits / 8

        Dim totalImgBytes As Integer
        totalImgBytes = totalImgBits \ 8
        If totalImgBytesDbl > totalImgBytes Then totalImgBytes += 1

        ' ReDim zero-fills the array, so only set bits need writing and false pixels leave zeros.
        ReDim retBytes(0 To totalImgBytes - 1)

        Dim currRowNumBits As Integer

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        Dim idxSave As Integer
        idxSave = 0

        Dim idxBitTwoPowersBYTE As Integer
        idxBitTwoPowersBYTE = 7

        Dim currRowIdxStart As Integer
        Dim idxInpBools As Integer

        For y = 0 To inpHeight - 1
            currRowIdxStart = y * inpWidth

            For x = currRowIdxStart To currRowIdxStart + inpWidth - 1
                If inpBools(x) Then
                    retBytes(idxSave) = retBytes(idxSave) Or BitArray_TwoPowersBYTE(idxBitTwoPowersBYTE)
                End If

                idxBitTwoPowersBYTE -= 1
                If idxBitTwoPowersBYTE = -1 Then
                    idxSave += 1
                    idxBitTwoPowersBYTE = 7
                End If
            Next

            ' skip the remainder bits at the end of each row (PADDING), so each row starts
            ' rowNumBitsPADDED bits after the one before
            idxSave += (7 - idxBitTwoPowersBYTE + remainderNumBits) \ 8
            idxBitTwoPowersBYTE = 7 - ((7 - idxBitTwoPowersBYTE + remainderNumBits) Mod 8)
        Next
    End Sub

    ''' <summary>
    ''' Same packing as the 1D version, but the array is indexed (x, y): dimension 0 is the width
    ''' and dimension 1 is the height.
    ''' </summary>
    Public Sub ArrayB_FromBitBoolArray2D(ByRef inpBools(,) As Boolean, ByRef retBytes() As Byte, Optional padRowToBits As Integer = 0)
        If padRowToBits = 0 Then padRowToBits = 1

        Dim width As Integer
        width = inpBools.GetUpperBound(0) + 1

        Dim height As Integer
        height = inpBools.GetUpperBound(1) + 1

        ' calculate the number of bits in each row of inpBools
        Dim rowNumBitsPADDED As Integer
        rowNumBitsPADDED = width
        If rowNumBitsPADDED Mod padRowToBits <> 0 Then rowNumBitsPADDED += padRowToBits - (rowNumBitsPADDED Mod padRowToBits)

        ' calculate the remainder number of bits at the end of each row that will be padded
        Dim remainderNumBits As Integer
        remainderNumBits = rowNumBitsPADDED - width

        Dim totalImgBits As Integer
        totalImgBits = rowNumBitsPADDED * height

        Dim totalImgBytesDbl As Double
        totalImgBytesDbl = totalImgBits / 8

        Dim totalImgBytes As Integer
        totalImgBytes = totalImgBits \ 8
        If totalImgBytesDbl > totalImgBytes Then totalImgBytes += 1

        ReDim retBytes(0 To totalImgBytes - 1)

        Dim currRowNumBits As Integer

        Dim x As Integer
        Dim y As Integer

        Dim idxSave As Integer
        idxSave = 0

        Dim idxBitTwoPowersBYTE As Integer
        idxBitTwoPowersBYTE = 7

        For y = 0 To inpBools.GetUpperBound(1)
            For x = 0 To inpBools.GetUpperBound(0)
                If inpBools(x, y) Then
                    retBytes(idxSave) = retBytes(idxSave) Or BitArray_TwoPowersBYTE(idxBitTwoPowersBYTE)
                End If

                idxBitTwoPowersBYTE -= 1
                If idxBitTwoPowersBYTE = -1 Then
                    idxSave += 1
                    idxBitTwoPowersBYTE = 7
                End If
            Next

            ' skip the remainder bits at the end of each row (PADDING), so each row starts
            ' rowNumBitsPADDED bits after the one before
            idxSave += (7 - idxBitTwoPowersBYTE + remainderNumBits) \ 8
            idxBitTwoPowersBYTE = 7 - ((7 - idxBitTwoPowersBYTE + remainderNumBits) Mod 8)
        Next
    End Sub

    ''' <summary>
    ''' A new Random is created on each call and seeded from the clock, so calls in quick succession
    ''' can return the same bytes. startIdx + numBytesToRandomize must not exceed the target length.
    ''' </summary>
    Public Sub ArrayB_Randomize(ByRef bytesToRandomize() As Byte, startIdx As Integer, numBytesToRandomize As Integer)
        Dim rand As New Random()

        Dim tmpBytes() As Byte
        ReDim tmpBytes(0 To numBytesToRandomize - 1)

        rand.NextBytes(tmpBytes)

        Array.Copy(tmpBytes, 0, bytesToRandomize, startIdx, numBytesToRandomize)
    End Sub

    ''' <summary>
    ''' Strips per-row padding in place. Rows hold whole bytes: width 10 at 1 bpp is 10 bits,
    ''' rounded up to 2 bytes. With a stride of 4 and 12 bytes, 2 of every 4 bytes are kept, leaving
    ''' 6.
    ''' </summary>
    Public Sub ArrayB_RemoveImageRowPadding(ByRef imageBytes() As Byte, imageBPP As Integer, imageWidth As Integer, imgStrideBytesABS As Integer)
        ' A stride of 0 leaves the array unchanged.
        If imgStrideBytesABS = 0 Then Exit Sub

        Dim numImgBytesPerRowExact As Double
        numImgBytesPerRowExact = ((imageWidth * imageBPP)) / 8

        Dim numImgBytesPerRow As Integer
        numImgBytesPerRow = ((imageWidth * imageBPP)) \ 8

        If numImgBytesPerRowExact > numImgBytesPerRow Then numImgBytesPerRow += 1

        Dim numImgBytesPerRowPadded As Integer
        numImgBytesPerRowPadded = imgStrideBytesABS

        If numImgBytesPerRowPadded = numImgBytesPerRow Then Exit Sub
        ' no padding (because the output image is saved without padding bytes - previously, the image
        ' data was always padded to 4 bytes between each row [see method: GetRowPaddingBytes]


        Dim i As Integer

        Dim idxStart As Integer
        idxStart = 0

        Dim idxSaveStart As Integer
        idxSaveStart = 0

        ' Makes one pass per stride-sized block. Source and destination share one array, but the
        ' destination offset never passes the source offset, and Array.Copy handles overlap within
        ' a single array.
        For i = 0 To imageBytes.Length - 1 Step imgStrideBytesABS
            ' copy the row as-is (no padding)
            Array.Copy(imageBytes, idxStart, imageBytes, idxSaveStart, numImgBytesPerRow)
            idxStart += numImgBytesPerRowPadded
            idxSaveStart += numImgBytesPerRow
        Next

        ' Trims the array to the bytes kept.
        ReDim Preserve imageBytes(0 To idxSaveStart - 1)
    End Sub

    ''' <summary>
    ''' Produces C, M, Y, K per pixel in that order. All four planes must be as long as cBytes.
    ''' </summary>
    Public Sub ArrayB_CMYK_Build(ByRef retCMYKarray() As Byte, ByRef cBytes() As Byte, ByRef mBytes() As Byte, ByRef yBytes() As Byte, ByRef kBytes() As Byte)
        ReDim retCMYKarray(0 To -1)

        Dim byteArrays As New List(Of Byte())
        byteArrays.Add(cBytes)
        byteArrays.Add(mBytes)
        byteArrays.Add(yBytes)
        byteArrays.Add(kBytes)

        ArrayB_InterleaveArrays(byteArrays.ToArray(), retCMYKarray)
    End Sub

    ''' <summary>
    ''' Swaps bytes 0 and 2 of each 3-byte group, so it converts in either direction. A trailing 1
    ''' or 2 bytes are left untouched, and the Length - 3 bound keeps i + 2 in range.
    ''' </summary>
    Public Sub ArrayB_BGRtoRGB(ByRef mainArray() As Byte)
        Dim i As Integer
        Dim tmpByte As Byte
        tmpByte = 0

        For i = 0 To mainArray.Length - 3 Step 3
            tmpByte = mainArray(i)
            mainArray(i) = mainArray(i + 2)
            mainArray(i + 2) = tmpByte
        Next
    End Sub

    ''' <summary>
    ''' Returns the index of the first match at or after startIdx, or -1. A match must end before
    ''' byteArrayLen, so the last start tried is byteArrayLen - findStr.Length. findStr must not be
    ''' empty, because findStr(0) is read before any check.
    ''' </summary>
    Public Function ArrayB_FindStr_FASTER(ByRef byteArray() As Byte, startIdx As Integer, byteArrayLen As Integer, findStr As String, compMethod As CompareMethod) As Integer
        ' ++++++ used to find a string (as ASCII bytes) within a source array of bytes

        Dim findStrLength As Integer = findStr.Length

        Dim byteFound As Boolean = False

        Dim findStrByteArray(0 To 0) As Byte

        Dim firstByte As Byte = CByte(Asc(findStr(0)))

        Dim byteI As Integer
        Dim findI As Integer
        Dim found As Boolean = False

        If compMethod = CompareMethod.Binary Then
            ArrayB_FromString(findStr, findStrByteArray, 0)
            For byteI = startIdx To byteArrayLen - findStrLength
                ' if the first byte found, then we continue checking to see if the next byte is found
                byteFound = (byteArray(byteI) = firstByte)
                If byteFound Then
                    found = True

                    For findI = 1 To findStrByteArray.Length - 1
                        If byteArray(byteI + findI) <> findStrByteArray(findI) Then
                            found = False
                            Exit For
                        End If
                    Next

                    If found Then
                        Return byteI ' the byte(s) were found at this index in byteArray
                    End If
                End If
            Next
        Else
            ' case insensitive
            Dim upperFindStr As String = UCase(findStr)

            Dim upperFirstChar As Char = upperFindStr(0)
            Dim upperFirstByte As Byte = CByte(Asc(upperFirstChar))

            For byteI = startIdx To byteArrayLen - findStrLength
                ' if the first byte found, then we continue checking to see if the next byte is found
                byteFound = (byteArray(byteI) = firstByte) Or (byteArray(byteI) = upperFirstByte) Or (UCase(Chr(byteArray(byteI))) = upperFirstChar)
                If byteFound Then
                    found = True

                    For findI = 1 To findStr.Length - 1
                        If UCase(Chr(byteArray(byteI + findI))) <> upperFindStr(findI) Then
                            found = False
                            Exit For
                        End If
                    Next

                    If found Then
                        Return byteI ' the byte(s) were found at this index in byteArray
                    End If
                End If
            Next
        End If

        Return -1 ' not found (or out of array bounds already)
    End Function

    ''' <summary>
    ''' Behaves the same as ArrayB_FindStr_FASTER.
    ''' </summary>
    Public Function ArrayB_FindStr(ByRef byteArray() As Byte, startIdx As Integer, byteArrayLen As Integer, findStr As String, compMethod As CompareMethod) As Integer
        ' ++++++ used to find a string (as ASCII bytes) within a source array of bytes
        Return ArrayB_FindStr_FASTER(byteArray, startIdx, byteArrayLen, findStr, compMethod)
    End Function

End Module
