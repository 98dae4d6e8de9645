Option Strict Off
Option Explicit On

Partial Module modTIF

    ' TIFF Field Type Declarations:

    ''' <summary>
    ''' This builds the header for four LZW-compressed planes. The caller appends the C, M, Y and K
    ''' data in that order directly after it, with sizes equal to the byte counts passed here.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_CMYK_4Layer(ByVal imgWidth As Integer,
                                                           ByVal imgHeight As Integer,
                                                           ByVal imgDPIx As Integer,
                                                           ByVal imgDPIy As Integer,
                                                           ByVal imgBitDepth As Integer,
                                                           ByVal imgNumBytesC As Integer,
                                                           ByVal imgNumBytesM As Integer,
                                                           ByVal imgNumBytesY As Integer,
                                                           ByVal imgNumBytesK As Integer) As String

        ' ------------------------------------
        ' INPUT:  Image Parameters
        ' OUTPUT: Function returns a TIFF header for the requested 
        '         image with requested parameters
        '
        ' Output ByteData is LZW compressed CMYK data
        '
        Const bitsPerPixel As Integer = 8
        '
        Dim numDirEntries As Integer = 15 ' CMYK, 4 Layer
        ' fieldCount tallies the fields written. It must end equal to numDirEntries, which goes
        ' into the directory count before any field is written.
        Dim fieldCount As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim resDataPos As Integer = bitsPerPixel + 1
        '
        Dim tempIntegers(0) As Integer
        Dim tempNumerators(0) As Integer
        Dim resDenominators(0) As Integer
        '
        resDenominators(0) = 1
        '
        Dim ifhSize As Integer = 210
        Dim padBytes As Integer = 128
        ' Image data starts after the header and the padding: 210 + 128 = 338, which is the first
        ' strip offset.
        Dim imgStartOffset As Integer = ifhSize + padBytes
        '
        Dim arrOffset As Integer = ifhSize
        ' Out-of-line arrays start on a 4-byte boundary, so 210 rounds up to 212.
        If (arrOffset Mod 4) <> 0 Then arrOffset = arrOffset + (4 - (arrOffset Mod 4))
        Dim arrSize As Integer = arrOffset
        Dim The_IFD_Offset As Integer
        '
        Dim strStripOffsets As String = ""
        Dim strStripByteCounts As String = ""
        Dim strOutput As String = ""
        '
        Dim str_IFH As String = ""
        '
        TIF_BuildFileHeaderStr(str_IFH, tifReverseBytes, 16 + The_IFD_Offset)
        '
        TIF_BuildBeginImageDirStr(str_IFH, numDirEntries, tifReverseBytes)
        '
        tempIntegers(0) = imgWidth       ' get width in pixels
        ' The third argument is the TIFF field type: 3 SHORT, 4 LONG, 5 RATIONAL. As SHORT, width
        ' and height hold at most 65535.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageWidth, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = imgHeight      ' get height in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageHeight, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 8              ' bitsPerPixel (exactly 8)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_BitsPerSample, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = TIF_Compression_LZW              ' LZW compression
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Compression, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 5              ' PhotoInterpret: separated (CMYK)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PhotoInterpret, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 1              ' Default Option: FillOrder = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_FillOrder, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip offsets, one per layer
        ReDim tempIntegers(3)
        ' Layers are stored back to back in C, M, Y, K order, and each offset is the start plus
        ' the sizes of the layers before it. With 1000 bytes per layer this gives 338, 1338, 2338,
        ' 3338. The K size affects no offset. The sums are Integer, so totals above
        ' Integer.MaxValue overflow.
        tempIntegers(0) = imgStartOffset
        tempIntegers(1) = imgStartOffset + imgNumBytesC
        tempIntegers(2) = imgStartOffset + imgNumBytesC + imgNumBytesM
        tempIntegers(3) = imgStartOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' Four LONG values take 16 bytes, more than fit in the entry, so the entry gets arrOffset
        ' and the bytes come back in strStripOffsets to be written later.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripOffsets, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripOffsets)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1

        ' Samples per pixel: 4 (CMYK)
        tempIntegers(0) = 4
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_SamplesPerPixel, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Rows per strip = image height (one strip for whole layer)
        tempIntegers(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_RowsPerStrip, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip byte counts, one per layer
        ReDim tempIntegers(3)
        tempIntegers(0) = imgNumBytesC
        tempIntegers(1) = imgNumBytesM
        tempIntegers(2) = imgNumBytesY
        tempIntegers(3) = imgNumBytesK
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripByteCounts, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripByteCounts)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIx (horizontal resolution) as a rational number
        tempNumerators(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_XResolution, 5, tempNumerators, resDenominators, resDataPos, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIy (vertical resolution) as a rational number
        tempNumerators(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_YResolution, 5, tempNumerators, resDenominators, resDataPos + 8, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Planar configuration: 1 = contiguous, 2 = separate array for each layer
        tempIntegers(0) = 2
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PlanarConfig, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Resolution Unit (Inches or cm.)
        tempIntegers(0) = 2     ' inches
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ResolutionUnit, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Page Number
        ReDim tempIntegers(1)
        tempIntegers(0) = 0    ' First page in the file (zero indexed)
        tempIntegers(1) = 1    ' Total Pages in the file = 1
        ' Two SHORT values fit in the entry's 4-byte value field, so no out-of-line offset is
        ' needed.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PageNumber, 3, tempIntegers, 0, 2, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        Call TIF_BuildEndImageDirStr(str_IFH, 0, tifReverseBytes)
        '
        If numDirEntries <> fieldCount Then
        End If

        ' Add Padding to complete the header
        str_IFH = str_IFH & New String(ChrW(0), padBytes)

        ' Add FieldData that is larger than "4 bytes" into the header
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripOffsets, arrSize)
        ' The byte counts array is written at arrSize + 32, the same 32-byte step added to
        ' arrOffset after the strip offsets. The StripByteCounts entry points at that arrOffset,
        ' so change both together or the entry points at the wrong bytes.
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripByteCounts, arrSize + 32)

        Dim headerLen As Integer = Len(str_IFH)
        ' The header length must equal imgStartOffset (338), because every strip offset assumes
        ' the first layer starts right after the padding. The out-of-line arrays therefore have to
        ' land inside the 128 padding bytes.
        If headerLen <> ifhSize + padBytes Then
        End If

        TIF_BuildFileHeaderStr_LZW_CMYK_4Layer = str_IFH
        Exit Function

    End Function

    ''' <summary>
    ''' This is the four-layer LZW layout plus a Predictor entry, which grows the directory by 12
    ''' bytes and moves the image start to 350.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2(ByVal imgWidth As Integer,
                                                           ByVal imgHeight As Integer,
                                                           ByVal imgDPIx As Integer,
                                                           ByVal imgDPIy As Integer,
                                                           ByVal imgBitDepth As Integer,
                                                           ByVal imgNumBytesC As Integer,
                                                           ByVal imgNumBytesM As Integer,
                                                           ByVal imgNumBytesY As Integer,
                                                           ByVal imgNumBytesK As Integer,
                                                           Optional ByVal dataIsPredicted As Boolean = False) As String

        ' ------------------------------------
        ' INPUT:  Image Parameters
        ' OUTPUT: Function returns a TIFF header for the requested 
        '         image with requested parameters
        '
        ' Output ByteData is LZW compressed CMYK data
        ' A Predictor field is added: 2 if the data is "predicted", otherwise 1.

        Const bitsPerPixel As Integer = 8
        Const size_DirEntry As Integer = 12 ' 12 bytes
        '
        Dim numDirEntries As Integer = 16 ' CMYK, 4 Layer w/Predictor
        ' fieldCount must end equal to numDirEntries (16), which is written before the fields.
        Dim fieldCount As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim resDataPos As Integer = bitsPerPixel + 1
        '
        Dim tempIntegers(0) As Integer
        Dim tempNumerators(0) As Integer
        Dim resDenominators(0) As Integer
        '
        resDenominators(0) = 1
        '
        Dim ifhSize As Integer = 210
        ' Each directory entry is 12 bytes, so the Predictor entry moves the header end from 210
        ' to 222.
        ifhSize = ifhSize + size_DirEntry 'Header size including the Predictor entry
        Dim padBytes As Integer = 128
        ' 222 + 128 = 350, which is the first strip offset.
        Dim imgStartOffset As Integer = ifhSize + padBytes 'Start for Image data
        '
        Dim arrOffset As Integer = ifhSize
        ' Rounds the array start up to a 4-byte boundary: 222 becomes 224.
        If (arrOffset Mod 4) <> 0 Then arrOffset = arrOffset + (4 - arrOffset Mod 4)
        Dim arrSize As Integer = arrOffset
        Dim The_IFD_Offset As Integer
        '
        Dim strBitsPerSample As String = ""
        Dim strStripOffsets As String = ""
        Dim strStripByteCounts As String = ""
        Dim strOutput As String = ""
        '
        Dim str_IFH As String = ""
        '
        TIF_BuildFileHeaderStr(str_IFH, tifReverseBytes, 16 + The_IFD_Offset)
        '
        TIF_BuildBeginImageDirStr(str_IFH, numDirEntries, tifReverseBytes)
        '
        tempIntegers(0) = imgWidth       ' get width in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageWidth, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = imgHeight      ' get height in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageHeight, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 8              ' bitsPerPixel (exactly 8)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_BitsPerSample, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = TIF_Compression_LZW              'LZW (5)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Compression, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 5              'CMYK (5)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PhotoInterpret, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 1              ' Default Option: FillOrder = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_FillOrder, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip offsets, one per layer
        ReDim tempIntegers(3)
        ' Layers follow one another in C, M, Y, K order. With 1000 bytes each this gives 350,
        ' 1350, 2350, 3350.
        tempIntegers(0) = imgStartOffset
        tempIntegers(1) = imgStartOffset + imgNumBytesC
        tempIntegers(2) = imgStartOffset + imgNumBytesC + imgNumBytesM
        tempIntegers(3) = imgStartOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' Four LONG values do not fit in the entry; the bytes come back in strStripOffsets and are
        ' written later at arrSize.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripOffsets, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripOffsets)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1

        ' Samples per pixel: 4 (CMYK)
        tempIntegers(0) = 4
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_SamplesPerPixel, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Rows per strip = image height (one strip for whole layer)
        tempIntegers(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_RowsPerStrip, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip byte counts, one per layer
        ReDim tempIntegers(3)
        tempIntegers(0) = imgNumBytesC
        tempIntegers(1) = imgNumBytesM
        tempIntegers(2) = imgNumBytesY
        tempIntegers(3) = imgNumBytesK
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripByteCounts, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripByteCounts)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIx (horizontal resolution) as a rational number
        tempNumerators(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_XResolution, 5, tempNumerators, resDenominators, resDataPos, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIy (vertical resolution) as a rational number
        tempNumerators(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_YResolution, 5, tempNumerators, resDenominators, resDataPos + 8, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Planar configuration: 1 = contiguous, 2 = separate array for each layer
        tempIntegers(0) = 2
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PlanarConfig, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Resolution Unit (Inches or cm.)
        tempIntegers(0) = 2     ' inches
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ResolutionUnit, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Page Number
        ReDim tempIntegers(1)
        tempIntegers(0) = 0    ' First page in the file (zero indexed)
        tempIntegers(1) = 1    ' Total Pages in the file = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PageNumber, 3, tempIntegers, 0, 2, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        'Predictor
        If dataIsPredicted = True Then
            tempIntegers(0) = 2
        Else
            tempIntegers(0) = 1
        End If
        ' In TIFF, predictor 2 is horizontal differencing and 1 is none. The value must match how
        ' the data was prepared before LZW, or readers rebuild wrong pixels.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Predictor, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1

        Call TIF_BuildEndImageDirStr(str_IFH, 0, tifReverseBytes)
        '
        If numDirEntries <> fieldCount Then
        End If

        ' Add Padding to complete the header
        str_IFH = str_IFH & New String(ChrW(0), padBytes)

        ' Add FieldData that is larger than "4 bytes" into the header
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripOffsets, arrSize)
        ' The byte counts go to arrSize + 32, matching the arrOffset the StripByteCounts entry was
        ' given; keep the two steps equal.
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripByteCounts, arrSize + 32)

        Dim headerLen As Integer = Len(str_IFH)
        ' The length must equal imgStartOffset (350); every strip offset was computed from it.
        If headerLen <> ifhSize + padBytes Then
        End If

        TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2 = str_IFH
        Exit Function

    End Function

    ''' <summary>
    ''' This builds five planes: C, M, Y, K, then alpha. BitsPerSample, StripOffsets and
    ''' StripByteCounts all go out of line, back to back from 236.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_CMYKA_5Layer(ByVal imgWidth As Integer,
                                                          ByVal imgHeight As Integer,
                                                          ByVal imgDPIx As Integer,
                                                          ByVal imgDPIy As Integer,
                                                          ByVal imgBitDepth As Integer,
                                                          ByVal imgNumBytesC As Integer,
                                                          ByVal imgNumBytesM As Integer,
                                                          ByVal imgNumBytesY As Integer,
                                                          ByVal imgNumBytesK As Integer,
                                                          ByVal imgNumBytesA As Integer,
                                                          Optional ByVal dataIsPredicted As Boolean = False) As String

        ' ------------------------------------
        ' INPUT:  Image Parameters
        ' OUTPUT: Function returns a TIFF header for the requested
        '         image with requested parameters
        '
        ' Output ByteData is LZW compressed CMYKA data
        ' A Predictor field is added: 2 if the data is "predicted", otherwise 1.

        Const CMYKA_Ctype As Integer = 5
        Const bitsPerPixel As Integer = 8
        Const size_DirEntry As Integer = 12 ' 12 bytes
        '
        Dim numDirEntries As Integer = 17 ' CMYKA, 5 Layer w/Predictor and ExtraSamples
        ' fieldCount must end equal to numDirEntries (17), which is written before the fields.
        Dim fieldCount As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim resDataPos As Integer = bitsPerPixel + 1
        '
        Dim tempIntegers(0) As Integer
        Dim tempNumerators(0) As Integer
        Dim resDenominators(0) As Integer
        '
        resDenominators(0) = 1
        '
        Dim ifhSize As Integer = 210
        ' Two more 12-byte entries: 210 + 12 + 12 = 234.
        ifhSize = ifhSize + size_DirEntry + size_DirEntry 'Header size including the Predictor and ExtraSamples entries
        Dim padBytes As Integer = 128
        ' 234 + 128 = 362, which is the first strip offset.
        Dim imgStartOffset As Integer = ifhSize + padBytes 'Start for Image data
        '
        Dim arrOffset As Integer = ifhSize 'Start Address for first Extension
        ' Rounds the array start up to a 4-byte boundary: 234 becomes 236.
        If (arrOffset Mod 4) <> 0 Then arrOffset = arrOffset + (4 - arrOffset Mod 4)
        Dim arrSize As Integer = arrOffset
        Dim The_IFD_Offset As Integer
        '
        Dim strBitsPerSample As String = ""
        Dim strStripOffsets As String = ""
        Dim strStripByteCounts As String = ""
        Dim strOutput As String = ""

        Dim bitsPosition0 As Integer = 0
        Dim bitsPosition1 As Integer = 1
        Dim bitsPosition2 As Integer = 2

        Dim str_IFH As String = ""
        '
        TIF_BuildFileHeaderStr(str_IFH, tifReverseBytes, 16 + The_IFD_Offset)
        '
        TIF_BuildBeginImageDirStr(str_IFH, numDirEntries, tifReverseBytes)
        '
        tempIntegers(0) = imgWidth       ' get width in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageWidth, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = imgHeight      ' get height in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageHeight, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '

        ReDim tempIntegers(4)            'Redim variable to hold 5 Colors
        tempIntegers(0) = 8              '8 BitsPerPixel per Color Layer
        tempIntegers(1) = 8              '8 BitsPerPixel per Color Layer
        tempIntegers(2) = 8              '8 BitsPerPixel per Color Layer
        tempIntegers(3) = 8              '8 BitsPerPixel per Color Layer
        tempIntegers(4) = 8              '8 BitsPerPixel per Color Layer
        ' Five SHORT values take 10 bytes, more than the 4-byte value field of an entry, so they
        ' go out of line at arrOffset (236). arrOffset then moves on by exactly 10.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_BitsPerSample, 3, tempIntegers, arrOffset, tempIntegers.Length, tifReverseBytes, strBitsPerSample)
        ' The position is kept because arrOffset moves on before the array is written into the
        ' padding.
        bitsPosition0 = arrOffset
        arrOffset = arrOffset + 10
        fieldCount = fieldCount + 1


        tempIntegers(0) = TIF_Compression_LZW              ' LZW compression
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Compression, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = CMYKA_Ctype    ' PhotoInterpret: separated (CMYK)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PhotoInterpret, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 1              ' Default Option: FillOrder = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_FillOrder, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '

        ReDim tempIntegers(4)
        ' Five planes follow one another in C, M, Y, K, A order. With 1000 bytes each this gives
        ' 362, 1362, 2362, 3362, 4362. The alpha size affects no offset.
        tempIntegers(0) = imgStartOffset
        tempIntegers(1) = imgStartOffset + imgNumBytesC
        tempIntegers(2) = imgStartOffset + imgNumBytesC + imgNumBytesM
        tempIntegers(3) = imgStartOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY
        tempIntegers(4) = imgStartOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY + imgNumBytesK
        ' Five LONG values take 20 bytes and follow BitsPerSample at 246. arrOffset moves on by
        ' exactly 20.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripOffsets, 4, tempIntegers, arrOffset, tempIntegers.Length, tifReverseBytes, strStripOffsets)
        bitsPosition1 = arrOffset
        arrOffset = arrOffset + 20
        fieldCount = fieldCount + 1

        ' Samples per pixel: 5 (CMYKA)
        tempIntegers(0) = 5
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_SamplesPerPixel, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Rows per strip = image height (one strip for whole layer)
        tempIntegers(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_RowsPerStrip, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip byte counts, one per layer
        ReDim tempIntegers(4)
        tempIntegers(0) = imgNumBytesC
        tempIntegers(1) = imgNumBytesM
        tempIntegers(2) = imgNumBytesY
        tempIntegers(3) = imgNumBytesK
        tempIntegers(4) = imgNumBytesA

        ' The counts follow at 266 and take 20 bytes, ending at 286, well before the image start
        ' at 362.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripByteCounts, 4, tempIntegers, arrOffset, tempIntegers.Length, tifReverseBytes, strStripByteCounts)
        bitsPosition2 = arrOffset
        arrOffset = arrOffset + 20
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIx (horizontal resolution) as a rational number
        tempNumerators(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_XResolution, 5, tempNumerators, resDenominators, resDataPos, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIy (vertical resolution) as a rational number
        tempNumerators(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_YResolution, 5, tempNumerators, resDenominators, resDataPos + 8, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Planar configuration: 1 = contiguous, 2 = separate array for each layer
        tempIntegers(0) = 2
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PlanarConfig, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Resolution Unit (Inches or cm.)
        tempIntegers(0) = 2     ' inches
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ResolutionUnit, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Page Number
        ReDim tempIntegers(1)
        tempIntegers(0) = 0    ' First Page in the file.
        tempIntegers(1) = 1    ' Total Pages in the file = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PageNumber, 3, tempIntegers, 0, 2, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        'Predictor
        If dataIsPredicted = True Then
            tempIntegers(0) = 2
        Else
            tempIntegers(0) = 1
        End If
        ' The predictor value must match how the plane data was prepared before LZW: 2 for
        ' horizontal differencing, 1 for none.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Predictor, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        'Extra Samples 
        tempIntegers(0) = 2    'Unassociated alpha
        ' There is one value because SamplesPerPixel 5, less the four CMYK inks, leaves one extra
        ' channel.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ExtraSamples, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        Call TIF_BuildEndImageDirStr(str_IFH, 0, tifReverseBytes)
        '
        If numDirEntries <> fieldCount Then
            ' A mismatch means the count at the head of the directory disagrees with the entries
            ' that follow it.
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, FieldCount does not match.")
        End If

        ' Add Padding to complete the header
        str_IFH = str_IFH & New String(ChrW(0), padBytes)

        ' Add FieldData that is larger than "4 bytes" into the header
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strBitsPerSample, bitsPosition0)
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripOffsets, bitsPosition1)
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripByteCounts, bitsPosition2)

        Dim testData As Integer = Len(str_IFH)
        ' The length must equal imgStartOffset (362), since the strip offsets assume the data
        ' begins there. The three arrays end at 286, inside the padding.
        If testData <> (ifhSize + padBytes) Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, Length/StripOffset does not match.")
        End If

        TIF_BuildFileHeaderStr_LZW_CMYKA_5Layer = str_IFH
        Exit Function

    End Function


    ''' <summary>
    ''' This is the four-layer layout with Compression 1, so the byte counts are the raw plane
    ''' sizes.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_BMP_CMYK_4Layer(ByVal imgWidth As Integer, _
                                                           ByVal imgHeight As Integer, _
                                                           ByVal imgDPIx As Integer, _
                                                           ByVal imgDPIy As Integer, _
                                                           ByVal imgBitDepth As Integer, _
                                                           ByVal imgNumBytesC As Integer, _
                                                           ByVal imgNumBytesM As Integer, _
                                                           ByVal imgNumBytesY As Integer, _
                                                           ByVal imgNumBytesK As Integer) As String

        ' ------------------------------------
        ' INPUT:  Image Parameters
        ' OUTPUT: Function returns a TIFF header for the requested 
        '         image with requested parameters
        '
        ' Output ByteData is bitmapped CMYK data

        Const bitsPerPixel As Integer = 8
        '
        Dim numDirEntries As Integer = 15 ' CMYK, 4 Layer
        ' fieldCount must end equal to numDirEntries (15), which is written before the fields.
        Dim fieldCount As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim resDataPos As Integer = bitsPerPixel + 1
        '
        Dim tempIntegers(0) As Integer
        Dim tempNumerators(0) As Integer
        Dim resDenominators(0) As Integer
        '
        resDenominators(0) = 1
        '
        Dim ifhSize As Integer = 210
        Dim padBytes As Integer = 128
        Dim imgStartOffset As Integer = ifhSize + padBytes
        '
        Dim arrOffset As Integer = ifhSize
        If (arrOffset Mod 4) <> 0 Then arrOffset = arrOffset + (4 - (arrOffset Mod 4))
        Dim arrSize As Integer = arrOffset
        Dim The_IFD_Offset As Integer
        '
        Dim strStripOffsets As String = ""
        Dim strStripByteCounts As String = ""
        Dim strOutput As String = ""
        '
        Dim str_IFH As String = ""
        '
        TIF_BuildFileHeaderStr(str_IFH, tifReverseBytes, 16 + The_IFD_Offset)
        '
        TIF_BuildBeginImageDirStr(str_IFH, numDirEntries, tifReverseBytes)
        '
        tempIntegers(0) = imgWidth       ' get width in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageWidth, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = imgHeight      ' get height in pixels
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ImageHeight, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 8              ' bitsPerPixel (exactly 8)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_BitsPerSample, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = TIF_Compression_None     'CMYK, no compression
        ' Without compression each strip is raw bytes. With 8 bits per sample each count should be
        ' width × height, e.g. 100 × 50 = 5000.
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_Compression, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 5              ' PhotoInterpret: separated (CMYK)
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PhotoInterpret, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        tempIntegers(0) = 1              ' Default Option: FillOrder = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_FillOrder, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip offsets, one per layer
        ReDim tempIntegers(3)
        ' Layers follow one another in C, M, Y, K order. Uncompressed 1000-byte planes give 338,
        ' 1338, 2338, 3338.
        tempIntegers(0) = imgStartOffset
        tempIntegers(1) = imgStartOffset + imgNumBytesC
        tempIntegers(2) = imgStartOffset + imgNumBytesC + imgNumBytesM
        tempIntegers(3) = imgStartOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripOffsets, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripOffsets)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1

        ' Samples per pixel: 4 (CMYK)
        tempIntegers(0) = 4
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_SamplesPerPixel, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Rows per strip = image height (one strip for whole layer)
        tempIntegers(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_RowsPerStrip, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Strip byte counts, one per layer
        ReDim tempIntegers(3)
        tempIntegers(0) = imgNumBytesC
        tempIntegers(1) = imgNumBytesM
        tempIntegers(2) = imgNumBytesY
        tempIntegers(3) = imgNumBytesK
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_StripByteCounts, 4, tempIntegers, arrOffset, 4, tifReverseBytes, strStripByteCounts)
        arrOffset = arrOffset + 32
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIx (horizontal resolution) as a rational number
        tempNumerators(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_XResolution, 5, tempNumerators, resDenominators, resDataPos, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Write imgDPIy (vertical resolution) as a rational number
        tempNumerators(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(str_IFH, TIF_FieldType_YResolution, 5, tempNumerators, resDenominators, resDataPos + 8, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Planar configuration: 1 = contiguous, 2 = separate array for each layer
        tempIntegers(0) = 2
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PlanarConfig, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Resolution Unit (Inches or cm.)
        tempIntegers(0) = 2     ' inches
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_ResolutionUnit, 3, tempIntegers, 0, 1, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        ' Page Number
        ReDim tempIntegers(1)
        tempIntegers(0) = 0    ' First page in the file (zero indexed)
        tempIntegers(1) = 1    ' Total Pages in the file = 1
        Call TIF_BuildIntegerFieldStr(str_IFH, TIF_FieldType_PageNumber, 3, tempIntegers, 0, 2, tifReverseBytes)
        fieldCount = fieldCount + 1
        '
        Call TIF_BuildEndImageDirStr(str_IFH, 0, tifReverseBytes)
        '
        If numDirEntries <> fieldCount Then
        End If

        ' Add Padding to complete the header
        str_IFH = str_IFH & New String(ChrW(0), padBytes)

        ' Add FieldData that is larger than "4 bytes" into the header
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripOffsets, arrSize)
        ' The byte counts go to arrSize + 32, matching the arrOffset the StripByteCounts entry was
        ' given; keep the two steps equal.
        TIF_BuildFileHeaderStr_WriteLargeData(str_IFH, strStripByteCounts, arrSize + 32)

        Dim headerLen As Integer = Len(str_IFH)
        ' The length must equal imgStartOffset (338); every strip offset was computed from it.
        If headerLen <> (ifhSize + padBytes) Then
        End If

        TIF_BuildFileHeaderStr_BMP_CMYK_4Layer = str_IFH
        Exit Function

    End Function

End Module
