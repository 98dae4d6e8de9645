Imports AFPexplorer.modDirectories
Imports AFPexplorer.modFileAPI
Imports AFPexplorer.modMain

Partial Module modTIF

    '    TIFF 6.0 Specification
    '    http://partners.adobe.com/public/developer/en/tiff/TIFF6.pdf


    'TIFF Header Structure

    'Bytes 0-1: The byte order used in the file. Can be either "II" for little-endian or "MM" for big-endian. 
    '           ("MM" or "II" is 4Dh4D or 4949h depending on byte order.)
    '           (All offset values in the TIFF file are calculated from the beginning of the byte order mark, i.e. the first byte of the file 
    '           for a stand-alone TIFF file or the first byte of the TIFF data when embedded within other data.)
    '           Note: BigTIFF uses 0x4D4D (MM) for big-endian and 0x4949 (II) for little-endian. 

    'Bytes 2-3: (hex) 2A (decimal 42; also, the answer to the Ultimate Question of Life, the Universe, and Everything) for regular TIFF. 
    '           (hex) 2B (43) for BigTIFF.

    'Bytes 4-7: [TIFF version 6.0] The file offset (in bytes) of the first IFD. The IFD does not have to be right after the TIFF Header 
    '                              and may come after the image data it describes.
    '           [BigTIFF] A 32-bit integer providing the length, in bytes, of offsets. This value must currently be 8 (bytes). 

    'Bytes 8-9: [BigTIFF only] A 16-bit integer providing the constant value 0. 


    'Image File Directory Structure [Chapter 2 Structure of Image File Directories] (TIFF revision 6.0, Page 13)

    '    "An Image File Directory (IFD) consists of a 2-byte count of the number of directory entries (i.e., the number of fields), 
    '      followed by a sequence of 12-byte field entries, followed by a 4-byte offset of the next IFD (or 0 if none). 
    '      (Do not forget to write the 4 bytes of 0 after the last IFD.)
    '      There must be at least one complete IFD in the file and all IFDs must be fully contained within the file. The last four bytes 
    '      in the file should contain a 0x00 if there is just one IFD in the file or if it is the final IFD.
    '      Each 12-byte field entry has the following format:
    '            bytes 0..1            the Field Tag (see above), 1 is the smallest valid value
    '            bytes 2..3            the field Type (see above), 1 is the smallest valid value
    '            bytes 4..7            the number of values, Count of the indicated Type
    '            bytes 8..11           the Value Offset, the file offset (in bytes) of the Value for the field.
    '      Unless otherwise specified in the description of a particular field, any Field Tag value may appear in a TIFF file, 
    '      but the Field Type should be one of those defined in Section 2 of the TIFF 6.0 specification. The Value Offset is expected 
    '      to begin on a word boundary; the corresponding Value Offset will thus be an even number. This file offset may be anywhere 
    '      in the file, even after the image data."

    '    "If the Value is an array of a more than 4 bytes in length, the Value Offset, contains a pointer to an area in the file 
    '     where the values are stored. A Value Offset consists of an offset from the beginning of the TIFF file (not the beginning 
    '     of the directory), expressed as a long. The Value Offset does not have to be located immediately after the Directory."

#Region "Write Functions"

    ''' <summary>
    ''' Builds a complete TIFF in memory: the header string from
    ''' TIF_BuildFileHeaderStr_JPG_CMYK_4Layer followed by the four JPEG planes. retTIFbytes is
    ''' sized to exactly retNumBytes. The function returns True on every path, so failures surface
    ''' as exceptions.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_JPG_4Layer(ByRef retTIFbytes As Byte(), _
                                                        ByRef retNumBytes As Integer, _
                                                        imgWidth As Integer, imgHeight As Integer, _
                                                        imgDPIx As Integer, imgDPIy As Integer, _
                                                        ByRef imgBytesC() As Byte, numBytesC As Integer, _
                                                        ByRef imgBytesM() As Byte, numBytesM As Integer, _
                                                        ByRef imgBytesY() As Byte, numBytesY As Integer, _
                                                        ByRef imgBytesK() As Byte, numBytesK As Integer) As Boolean

        Dim tifHdrSizeEst As Integer = 32      'approx 32 bytes
        Dim i As Integer
        Dim buildFileHDR As String = ""

        buildFileHDR = TIF_BuildFileHeaderStr_JPG_CMYK_4Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, tifHdrSizeEst, _
                                                              numBytesC, numBytesM, numBytesY, numBytesK)

        Dim TifHDRSize As Integer = Len(buildFileHDR)

        retNumBytes = TifHDRSize + numBytesC + numBytesM + numBytesY + numBytesK

        ReDim retTIFbytes(retNumBytes - 1)

        For i = 0 To TifHDRSize - 1
            ' Each header character is copied to one byte with Asc, so the header length in
            ' characters is taken as its length in bytes.
            retTIFbytes(i) = Asc(Mid(buildFileHDR, i + 1, 1))
        Next i

        ' The planes follow the header back to back in C, M, Y, K order. With a 200-byte header
        ' and 1000 bytes of C, M starts at 1200. Each image array must hold at least its byte
        ' count, or Array.Copy throws.
        Array.Copy(imgBytesC, 0, retTIFbytes, TifHDRSize, numBytesC)
        Array.Copy(imgBytesM, 0, retTIFbytes, TifHDRSize + numBytesC, numBytesM)
        Array.Copy(imgBytesY, 0, retTIFbytes, TifHDRSize + numBytesC + numBytesM, numBytesY)
        Array.Copy(imgBytesK, 0, retTIFbytes, TifHDRSize + numBytesC + numBytesM + numBytesY, numBytesK)

        Return True

    End Function

    ''' <summary>
    ''' Writes a single-strip, single-sample LZW TIFF header into tifFileName. The compressed data
    ''' is not written here; it belongs at imgDataStartOffset and runs for imgNumBytes bytes.
    ''' Returns False only when the open fails.
    ''' </summary>
    Public Function TIFwrite_AddHeader_LZW_1Layer(tifFileName As String, _
                                                  imgWidth As Integer, imgHeight As Integer, _
                                                  imgDPIx As Integer, imgDPIy As Integer, _
                                                  imgBitDepth As Integer, imgNumBytes As Integer, _
                                                        Optional imgCOMMENT As String = "") As Boolean

        Dim ff As Long
        Dim imgCommentLen As Integer
        On Error GoTo ErrorHandler

        ' Every field is appended at the file's current length + 1, so the directory layout
        ' depends on what is already in the file. This output open and close must therefore come
        ' before the binary open.
        FileNum_OpenOUTPUT(tifFileName, ff)
        FileNum_Close(ff)
        FileNum_OpenBINARY(tifFileName, ff)

        ' From here on errors are not handled in this function; they go to the caller.
        On Error GoTo 0

        Dim numImageDirFields As Integer
        If imgCOMMENT <> "" Then
            numImageDirFields = 14
        Else
            numImageDirFields = 13
        End If

        Dim tifReverseBytes As Boolean = False
        Dim imgDataOffset As Integer = 9
        Dim int_values(0) As Integer
        Dim int_numerators(0) As Integer
        Dim int_denominators(0) As Integer
        int_denominators(0) = 1
        Dim imgDataStartOffset As Integer = 198

        'adjust for comment string
        If Len(imgCOMMENT) > 0 Then
            ' The +1 leaves room for the NUL that ends a TIFF ASCII value, and the result is
            ' rounded up to a multiple of 4. For "Scan": 4 + 1 = 5, rounded to 8, so the image
            ' data moves from 198 to 198 + 12 + 8 = 218, padded to 220.
            imgCommentLen = Len(imgCOMMENT) + 1
            If imgCommentLen Mod 4 Then imgCommentLen = imgCommentLen + (4 - (imgCommentLen Mod 4))    '(round up to nearest 4 bytes)
            imgDataStartOffset = imgDataStartOffset + 12      'for COMMENT header
            ' A value of 4 bytes or less fits inside its own entry, so only longer strings take
            ' room before the image data.
            If imgCommentLen > 4 Then imgDataStartOffset = imgDataStartOffset + imgCommentLen
            If imgDataStartOffset Mod 4 Then imgDataStartOffset += (4 - (imgDataStartOffset Mod 4))    'pad to the modulus of 4-bytes
        End If

        'add file header        
        TIFwrite_AddFileHeader(tifFileName, tifReverseBytes, _
                               16 + imgCommentLen, ff)

        'add image file directory
        TIFwrite_BeginImageDir(tifFileName, numImageDirFields, tifReverseBytes, ff)


        'add field 
        int_values(0) = imgWidth
        ' Entries are appended in call order, and TIFF requires them sorted by ascending tag, so
        ' keep these calls in tag order (256, 257 ... 296) when adding one. Type 3 is SHORT, so
        ' values above 65535 do not fit; the strip offset and byte count use type 4 (LONG).
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = imgHeight
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = imgBitDepth
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = TIF_Compression_LZW           'LZW       1=none, 2=Huffman CCITT Group 3, 3=CCITT Group 3, 4=CCITT Group 4, 5=LZW, 6=Old JPEG, 7=JPEG, 8=Adobe deflate, 32773 = PackBits compression
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = 0           'photo-interpret       0 = white as low,   1 = black as low,   2 = RGB,   3 = palette
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = 1           'fill-order
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, 3, int_values, 0, 1, tifReverseBytes, ff)

        If Len(imgCOMMENT) > 0 Then
            ' The string follows the two 8-byte resolution values. With imgDataOffset 9, X sits at
            ' 9, Y at 17 and the comment at 25.
            TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, imgDataOffset + 16, tifReverseBytes, ff)
        End If

        int_values(0) = imgDataStartOffset
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, 4, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = 1           'number of samples   1
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, 3, int_values, 0, 1, tifReverseBytes, ff)

        ' Rows per strip equal to the height makes the whole image one strip, so StripOffsets and
        ' StripByteCounts each carry a single value.
        int_values(0) = imgHeight   'rows per strip
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, 3, int_values, 0, 1, tifReverseBytes, ff)

        int_values(0) = imgNumBytes 'strip byte count
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, 4, int_values, 0, 1, tifReverseBytes, ff)

        ' The denominator stays 1, so the resolution is stored as DPI/1, e.g. 300/1, in the unit
        ' set by ResolutionUnit.
        int_numerators(0) = imgDPIx
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, 5, int_numerators, int_denominators, imgDataOffset, 1, tifReverseBytes, ff)

        int_numerators(0) = imgDPIy
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, 5, int_numerators, int_denominators, imgDataOffset + 8, 1, tifReverseBytes, ff)

        int_values(0) = 2           'resolution unit  '1 = None,  2 = inch,  3 = centimeter
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, 3, int_values, 0, 1, tifReverseBytes, ff)

        ' A next-directory value of 0 marks this as the only image in the file.
        TIFwrite_EndImageDir(tifFileName, 0, tifReverseBytes, ff)

        FileNum_Close(ff)

        Return True

ErrorHandler:
        FileNum_Close(ff)
        Return False

    End Function

#End Region

#Region "Header Info Functions"

    ''' <summary>
    ''' Returns the value of the first entry with tag tifValueType in the directory at imgOffset, as
    ''' text from TIFfile_ReadValue. Gives "" when the tag is absent, and "-1" for a bad offset or a
    ''' failed open.
    ''' </summary>
    Private Function TIFread_GetImageValueByType(tifFileName As String, _
                                                 imgOffset As Long, tifValueType As Integer, _
                                                 Optional tifOpenFileNumber As Long = -1) As String

        Dim ff As Long
        Dim tifFileLen As Long
        Dim littleEndian As Boolean
        Dim tifFieldType As Integer
        Dim tifFieldCount As Integer
        Dim i As Integer
        Dim tifFieldDataType As Byte
        Dim tifFieldDataOffset As Long
        Dim tifValue As String
        Dim tifFieldDataCount As Integer

        ' A handle below 1 means this call opens the file itself and must close it on every
        ' return. A handle supplied by the caller is never closed here.
        If tifOpenFileNumber < 1 Then
            'open file
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, ff, 100000)
            On Error GoTo 0
        Else
            'look for image at provided file number
            ff = tifOpenFileNumber
        End If

        'verify file and get file-details
        TIFfile_GetFileInfo(tifFileName, littleEndian, 0, tifFileLen, ff)


        ' Offsets are 1-based positions, so 0 and anything past the end give "-1". A directory
        ' with no entries, or a tag that is absent, gives "" instead.
        If imgOffset < 1 Or imgOffset > tifFileLen Then
            If tifOpenFileNumber < 1 Then FileNum_Close(ff)
            Return "-1"           'invalid image offset
        End If

        'read field-info for given image
        TIFfile_ReadImageDir(tifFileName, imgOffset, tifFieldCount, 0, _
                             littleEndian, ff)

        'exit if no fields found
        If tifFieldCount < 1 Then
            If tifOpenFileNumber < 1 Then FileNum_Close(ff)
            Return ""
        End If


        ' Entry i starts at imgOffset + 2 + 12 × i, after the 2-byte entry count.
        Dim tifFieldCurrentOffset As Long = imgOffset + 2
        tifValue = ""

        For i = 0 To tifFieldCount - 1

            TIFfile_ReadField(tifFileName, tifFieldCurrentOffset, _
                              tifFieldType, tifFieldDataType, tifFieldDataCount, _
                              tifFieldDataOffset, _
                              littleEndian, ff)

            If tifFieldType = tifValueType Then

                tifValue = TIFfile_ReadValue(tifFileName, _
                                       tifFieldDataOffset, tifFieldDataType, tifFieldDataCount, _
                                       littleEndian, ff)
                ' The first entry with a matching tag wins; later duplicates are never read.
                Exit For

            End If

            tifFieldCurrentOffset = tifFieldCurrentOffset + 12
        Next i


        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        Return tifValue

        'error handler
ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        Return "-1"           'corrupt file

    End Function

    ''' <summary>
    ''' Stream form of TIFread_GetImageValueByType, with the same return rules and no open or close.
    ''' </summary>
    Private Function TIFstream_GetImageValueByType(tifStream As IO.Stream, _
                                                    imgOffset As Long, tifValueType As Integer) As String


        Dim littleEndian As Boolean
        Dim tifImageFieldCount As Integer
        Dim i As Integer
        Dim tifValue As String
        Dim tifNextImageDirOffset As Long

        'get file-details
        TIFstream_GetFileInfo(tifStream, 0, littleEndian, 0)

        ' The offset is checked against the whole stream length.
        If imgOffset < 1 Or imgOffset > tifStream.Length Then
            Return "-1"           'invalid image offset
        End If

        'read field-info for given image
        Dim tifFieldType As Integer
        Dim tifFieldCount As Integer
        Dim tifFieldCurrentOffset As Long
        Dim tifFieldDataType As Byte
        Dim tifFieldDataOffset As Long
        Dim tifFieldDataCount As Integer

        TIFstream_ReadImageDir(tifStream, imgOffset, tifFieldCount, 0, _
                             littleEndian)

        'exit if no fields found
        If tifFieldCount < 1 Then
            Return ""
        End If

        tifFieldCurrentOffset = imgOffset + 2
        tifValue = ""

        For i = 0 To tifFieldCount - 1

            TIFstream_ReadField(tifStream, tifFieldCurrentOffset, _
                              tifFieldType, tifFieldDataType, tifFieldDataCount, _
                              tifFieldDataOffset, _
                              littleEndian)

            If tifFieldType = tifValueType Then

                tifValue = TIFstream_ReadValue(tifStream, _
                                       tifFieldDataOffset, tifFieldDataType, tifFieldDataCount, _
                                       littleEndian)
                Exit For

            End If

            tifFieldCurrentOffset = tifFieldCurrentOffset + 12
        Next i

        Return tifValue

    End Function


    ''' <summary>
    ''' Reads the raw entry at 0-based position tifValueIndex without decoding its value. An index
    ''' past the last entry, a bad offset, an empty directory or a failed open returns False, and
    ''' the ByRef outputs keep the values passed in.
    ''' </summary>
    Public Function TIFread_GetImageValueByIndex(tifFileName As String, _
                                                 imgOffset As Long, tifValueIndex As Integer, _
                                                 ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, _
                                                 ByRef tifFieldDataCount As Integer, _
                                                 ByRef tifFieldDataOffset As Long, _
                                                   Optional tifOpenFileNumber As Long = -1) As Boolean

        Dim littleEndian As Boolean
        Dim ff As Long
        Dim tifFileLen As Long
        Dim tifImageFieldCount As Integer

        If tifOpenFileNumber < 1 Then
            'open file
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, ff, 100000)
            On Error GoTo 0
        Else
            'look for image at provided file number
            ff = tifOpenFileNumber
        End If

        'verify file and get file-details
        TIFfile_GetFileInfo(tifFileName, littleEndian, 0, tifFileLen, ff)

        If imgOffset = 0 Or imgOffset > tifFileLen Then
            If tifOpenFileNumber < 1 Then FileNum_Close(ff)
            Return False          'invalid image offset
        End If

        'read field-info for given image
        TIFfile_ReadImageDir(tifFileName, imgOffset, tifImageFieldCount, 0, _
                             littleEndian, ff)

        'exit if no fields found
        If tifImageFieldCount < 1 Then
            If tifOpenFileNumber < 1 Then FileNum_Close(ff)
            Return False
        End If


        Dim tifFieldCurrentOffset As Long = imgOffset + 2
        Dim TifRes As Boolean = False
        Dim i As Integer

        For i = 0 To tifImageFieldCount - 1
            If i = tifValueIndex Then
                TifRes = TIFfile_ReadField(tifFileName, tifFieldCurrentOffset, _
                                           tifFieldType, tifFieldDataType, tifFieldDataCount, _
                                           tifFieldDataOffset, littleEndian, ff)
                Exit For

            End If
            tifFieldCurrentOffset = tifFieldCurrentOffset + 12
        Next i


        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        Return TifRes

        'error handler
ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        Return False

    End Function


    ''' <summary>
    ''' Collects the offsets of all image directories, or of the first StopAtImage of them when that
    ''' is above 0. Returns True with a count of 0 when none are found, and False only when the open
    ''' fails.
    ''' </summary>
    Public Function TIFread_GetImageOffsetArray(tifFileName As String, _
                                            ByRef imageOffsetArray() As Long, _
                                             ByRef imageOffsetCount As Integer, _
                                            Optional StopAtImage As Integer = 0, _
                                            Optional ByVal tifOpenFileNumber As Long = -1) As Boolean

        Dim ff As Long
        Dim tifFileLen As Long
        Dim littleEndian As Boolean
        Dim tifImageDirOffset As Long
        Dim tifNextImageDirOffset As Long
        Dim tifImageFieldCount As Integer

        Dim imageArrayUpperBound As Integer = 5000 - 1
        Dim imageArraySize As Integer
        ReDim imageOffsetArray(imageArrayUpperBound)
        imageArraySize = imageOffsetArray.Length - 1
        imageOffsetCount = 0

        If tifOpenFileNumber < 1 Then
            'open file
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, ff, 100000)
            ' Only the open is covered by ErrorHandler. Errors raised by later reads go to the
            ' caller.
            On Error GoTo 0
        Else
            'look for image at provided file number
            ff = tifOpenFileNumber
        End If

        TIFfile_GetFileInfo(tifFileName, littleEndian, tifImageDirOffset, tifFileLen, ff)

        'loop for each image-dir
        Dim visitedDirOffsets As New System.Collections.Generic.HashSet(Of Long)
        ' The walk ends at a pointer past tifFileLen, at a directory offset already visited, at
        ' StopAtImage, or at the end marker. The visited check stops a chain that points back on
        ' itself from looping forever.
        Do While tifImageDirOffset <= tifFileLen
            'stop if this image-dir has already been read
            If Not visitedDirOffsets.Add(tifImageDirOffset) Then Exit Do

            'get next image-dir offset and field-count
            TIFfile_ReadImageDir(tifFileName, tifImageDirOffset, tifImageFieldCount, tifNextImageDirOffset, _
                                 littleEndian, ff)

            ' A directory with no entries is not listed, but its next pointer is still followed.
            If tifImageFieldCount > 0 Then
                'append offset to array
                If imageOffsetCount > imageArraySize Then
                    ' The array starts with 5000 slots (indices 0 to 4999) and grows by 500 when
                    ' the 5001st offset arrives.
                    imageArraySize = imageArraySize + 500
                    ReDim Preserve imageOffsetArray(imageArraySize)
                End If
                imageOffsetArray(imageOffsetCount) = tifImageDirOffset
                ' The count is raised before the DoEvents test, so messages are pumped after the
                ' 50th, 100th and later offsets. Other event handlers can run while ff is still
                ' open.
                imageOffsetCount = imageOffsetCount + 1

                'give up control to OS every 50 images
                If (imageOffsetCount Mod 50) = 0 Then Windows.Forms.Application.DoEvents()
            End If

            'exit if we found the target image
            If imageOffsetCount >= StopAtImage And StopAtImage > 0 Then Exit Do

            tifImageDirOffset = tifNextImageDirOffset
            ' A stored next offset of 0 arrives here as 1, and the failure value -1 is also below
            ' 3, so either one ends the walk.
            If tifImageDirOffset < 3 Then Exit Do 'no more image directories
        Loop


        'strip empty array cells
        If imageOffsetCount > 0 Then
            ' The array is trimmed to exactly imageOffsetCount entries. When nothing is found it
            ' keeps one zeroed slot, and the count stays 0.
            ReDim Preserve imageOffsetArray(imageOffsetCount - 1)
        Else
            'redimension array with 1 element to hold file info
            ReDim imageOffsetArray(0)
        End If


        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        Return True

        'error handler
ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(ff)
        ' Failure gives a count of -1 and a one-slot array, which sets it apart from the empty
        ' case with a count of 0.
        TIFread_GetImageOffsetArray = False
        imageOffsetCount = -1
        ReDim imageOffsetArray(0)

    End Function

    ''' <summary>
    ''' Walks the directory chain of a TIFF held in a stream, with tifFileLen as the bound.
    ''' tifDataOffset goes only to TIFstream_GetFileInfo; the offsets followed after that are used
    ''' as read. It has no error handler, so read errors go to the caller.
    ''' </summary>
    Public Function TIFstream_GetImageOffsetArray(tifStream As IO.Stream, _
                                            ByRef imageOffsetArray() As Long, _
                                            tifFileLen As Long, _
                                             ByRef imageOffsetCount As Integer, _
                                            Optional tifDataOffset As Long = 0, _
                                            Optional StopAtImage As Integer = 0) As Boolean

        Dim imageArrayUpperBound As Integer = 5000 - 1
        Dim imageArraySize As Integer
        ReDim imageOffsetArray(imageArrayUpperBound)
        imageArraySize = imageOffsetArray.Length - 1
        imageOffsetCount = 0

        Dim littleEndian As Boolean
        Dim tifImageDirOffset As Long

        'get endien and first image-dir offset
        TIFstream_GetFileInfo(tifStream, tifDataOffset, littleEndian, tifImageDirOffset)

        Dim tifNextImageDirOffset As Long
        Dim tifImageFieldCount As Integer

        'loop for each image-dir
        Dim visitedDirOffsets As New System.Collections.Generic.HashSet(Of Long)
        Do While tifImageDirOffset <= tifFileLen
            'stop if this image-dir has already been read
            If Not visitedDirOffsets.Add(tifImageDirOffset) Then Exit Do

            'get next image-dir offset and field-count
            TIFstream_ReadImageDir(tifStream, tifImageDirOffset, tifImageFieldCount, tifNextImageDirOffset, _
                                 littleEndian)

            If tifImageFieldCount > 0 Then
                'append offset to array
                If imageOffsetCount > imageArraySize Then
                    imageArraySize = imageArraySize + 500
                    ReDim Preserve imageOffsetArray(imageArraySize)
                End If
                imageOffsetArray(imageOffsetCount) = tifImageDirOffset
                imageOffsetCount = imageOffsetCount + 1

                'give up control to OS every 50 images
                If (imageOffsetCount Mod 50) = 0 Then Windows.Forms.Application.DoEvents()
            End If

            'exit if we found the target image
            If imageOffsetCount >= StopAtImage And StopAtImage > 0 Then Exit Do

            tifImageDirOffset = tifNextImageDirOffset
            If tifImageDirOffset < 3 Then Exit Do 'no more image directories
        Loop


        'strip empty array cells
        If imageOffsetCount > 0 Then
            ReDim Preserve imageOffsetArray(imageOffsetCount - 1)
        Else
            'redimension array with 1 element to hold file info
            ReDim imageOffsetArray(0)
        End If

        Return True


    End Function


    Public Function TIFread_GetImageInfo(tifFileName As String, tifImageOffset As Long, _
                               ByRef tifW As Integer, ByRef tifH As Integer, _
                               ByRef tifDPIx As Integer, ByRef tifDPIy As Integer, _
                               ByRef tifBPP As Integer, ByRef tifCompression As String, _
                               Optional tifOpenFileNumber As Long = -1) As Boolean

        Dim tifTagValue As String
        Dim tifCompressionVal As Integer
        Dim tifBitDepthVal As Integer
        Dim tifSamplesPerPixVal As Integer
        Dim tifT4OptionsVal As Integer

        ' Without a handle, each lookup opens the file, rereads the header and rescans the
        ' directory. Passing tifOpenFileNumber avoids up to eight opens per image.
        tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_ImageWidth, tifOpenFileNumber)
        tifW = Val(tifTagValue)

        tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_ImageHeight, tifOpenFileNumber)
        tifH = Val(tifTagValue)


        ' A missing tag comes back as "", and Val("") is 0. An image without a width or height
        ' therefore fails with these outputs zeroed, while tifCompression keeps the value passed
        ' in.
        If tifW <= 0 Or tifH <= 0 Then
            'returned an error
            tifW = 0
            tifH = 0
            tifDPIx = 0
            tifDPIy = 0
            tifBPP = 0
            Return False

            'no errors found so far
        Else
            tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_XResolution, tifOpenFileNumber)
            tifDPIx = Val(tifTagValue)

            tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_YResolution, tifOpenFileNumber)
            tifDPIy = Val(tifTagValue)

            tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_Compression, tifOpenFileNumber)

            tifCompression = TIF_GetCompressionString(Val(tifTagValue))

            'parse compression flags adding more detail                                      
            If tifTagValue = "3" Then 'CCITT T.4 (3=1D and 3=2D)
                ' The test is on the raw tag text, before Val. An odd T4Options value (bit 0 set)
                ' adds " 2D".
                tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                      TIF_FieldType_T4Options, tifOpenFileNumber)

                tifT4OptionsVal = Val(tifTagValue)
                If tifT4OptionsVal Mod 2 = 1 Then tifCompression = tifCompression & " 2D"

            End If

            tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_BitsPerSample, tifOpenFileNumber)
            tifBitDepthVal = Val(tifTagValue)

            tifTagValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, _
                                                  TIF_FieldType_SamplesPerPixel, tifOpenFileNumber)
            tifSamplesPerPixVal = Val(tifTagValue)

            ' For example, 8 bits × 3 samples = 24. If either tag is missing the product is 0, and
            ' that is reported as 1 bit.
            tifBPP = tifBitDepthVal * tifSamplesPerPixVal
            If tifBPP = 0 Then tifBPP = 1   'some bilevel images consist of just compression and not samples (0,0 = 2,1 )

            Return True
        End If

    End Function

    ''' <summary>
    ''' Stream form of TIFread_GetImageInfo that also returns the Orientation tag.
    ''' </summary>
    Public Function TIFstream_GetImageInfo(tifStream As IO.Stream, tifImageOffset As Long, _
                               ByRef tifW As Integer, ByRef tifH As Integer, _
                               ByRef tifDPIx As Integer, ByRef tifDPIy As Integer, _
                               ByRef tifBPP As Integer, ByRef tifCompression As String, _
                               ByRef tifOrientationFlag As Integer) As Boolean

        Dim tifTagValue As String
        Dim tifCompressionVal As Integer
        Dim tifBitDepthVal As Integer
        Dim tifSamplesPerPixVal As Integer
        Dim tifT4OptionsVal As Integer

        tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_ImageWidth)
        tifW = Val(tifTagValue)

        tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_ImageHeight)
        tifH = Val(tifTagValue)

        ' Orientation is read before the size check, so tifOrientationFlag is set even when the
        ' call returns False. A missing tag gives 0.
        tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_Orientation)
        tifOrientationFlag = Val(tifTagValue)


        If tifW <= 0 Or tifH <= 0 Then
            'returned an error
            tifW = 0
            tifH = 0
            tifDPIx = 0
            tifDPIy = 0
            tifBPP = 0
            Return False

            'no errors found so far
        Else
            tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_XResolution)
            tifDPIx = Val(tifTagValue)

            tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_YResolution)
            tifDPIy = Val(tifTagValue)

            tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_Compression)

            tifCompression = TIF_GetCompressionString(Val(tifTagValue))

            'parse compression flags adding more detail                                      
            If tifTagValue = "3" Then 'CCITT T.4 (3=1D and 3=2D)
                tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                      TIF_FieldType_T4Options)

                tifT4OptionsVal = Val(tifTagValue)
                If tifT4OptionsVal Mod 2 = 1 Then tifCompression = tifCompression & " 2D"

            End If

            tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_BitsPerSample)
            tifBitDepthVal = Val(tifTagValue)

            tifTagValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, _
                                                  TIF_FieldType_SamplesPerPixel)
            tifSamplesPerPixVal = Val(tifTagValue)

            tifBPP = tifBitDepthVal * tifSamplesPerPixVal
            If tifBPP = 0 Then tifBPP = 1   'some bilevel images consist of just compression and not samples (0,0 = 2,1 )

            Return True
        End If

    End Function

#End Region

#Region "Read Field Functions"

    ''' <summary>
    ''' Decodes the 12-byte entry at tifFieldOffset into tag, type, count and the 1-based position
    ''' of its value. A failed open sets the outputs to -1 (type 0) and returns False.
    ''' </summary>
    Public Function TIFfile_ReadField(tifFileName As String, _
                                    tifFieldOffset As Long, _
                                    ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, _
                                    ByRef tifFieldDataCount As Integer, ByRef tifFieldDataOffset As Long, _
                                    tifReverseBytes As Boolean, _
                                    Optional tifOpenFileNumber As Long = 0) As Boolean

        Dim ff As Long
        Dim inBytes(11) As Byte
        Dim tifFieldDataSize As Integer

        If tifOpenFileNumber < 1 Then
            'open file
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, ff, 100000)
            On Error GoTo 0
        Else
            'look for image at provided file number
            ff = tifOpenFileNumber
        End If


        FileNum_Binary_GetBytes(ff, tifFieldOffset, -1, inBytes)

        tifFieldType = TIF_2BytesToINT(inBytes(0), inBytes(1), 0, tifReverseBytes)
        tifFieldDataType = TIF_2BytesToINT(inBytes(2), inBytes(3), 0, tifReverseBytes)
        tifFieldDataCount = TIF_4BytesToINT(inBytes(4), inBytes(5), inBytes(6), inBytes(7), 0, tifReverseBytes)

        'get data-offset in value-offset field (bytes 8-11)
        tifFieldDataSize = tifFieldDataCount * TIF_GetDataTypeSize(tifFieldDataType)

        ' The inline test uses count times item size. A single 2-byte value sits in bytes 8-11 of
        ' the entry itself, so its position is the entry offset + 8. Sixteen bytes of data are
        ' reached through the stored pointer plus 1, giving the same 1-based positions used for
        ' every read here.
        If tifFieldDataSize <= 4 Then
            'data is less than 4 bytes so it is stored directly in the field
            tifFieldDataOffset = tifFieldOffset + 8
        Else
            'data is longer than 4 bytes so a pointer to the data-location is in the field
            tifFieldDataOffset = TIF_4BytesToINT(inBytes(8), inBytes(9), inBytes(10), inBytes(11), 0, _
                                                 tifReverseBytes) + 1     '1-based offset
        End If


        If tifOpenFileNumber < 1 Then FileNum_Close(ff)

        Return True

        'error handler
ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(ff)

        TIFfile_ReadField = False
        tifFieldType = -1
        tifFieldDataType = 0
        tifFieldDataCount = -1
        tifFieldDataOffset = -1
    End Function

    ''' <summary>
    ''' Stream form of TIFfile_ReadField with the same entry layout; stored pointers are kept
    ''' 0-based. tifFieldOffset is used directly as Stream.Position, and no handle is opened or
    ''' closed.
    ''' </summary>
    Public Function TIFstream_ReadField(tifStream As IO.Stream, _
                                    tifFieldOffset As Long, _
                                    ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, _
                                    ByRef tifFieldDataCount As Integer, ByRef tifFieldDataOffset As Long, _
                                    tifReverseBytes As Boolean) As Boolean

        Dim inBytes(11) As Byte
        Dim tifFieldDataSize As Integer

        tifStream.Position = tifFieldOffset
        tifStream.Read(inBytes, 0, inBytes.Length)

        tifFieldType = TIF_2BytesToINT(inBytes(0), inBytes(1), 0, tifReverseBytes)
        tifFieldDataType = TIF_2BytesToINT(inBytes(2), inBytes(3), 0, tifReverseBytes)
        tifFieldDataCount = TIF_4BytesToINT(inBytes(4), inBytes(5), inBytes(6), inBytes(7), 0, tifReverseBytes)

        'get data-offset in value-offset field (bytes 8-11)
        tifFieldDataSize = tifFieldDataCount * TIF_GetDataTypeSize(tifFieldDataType)

        If tifFieldDataSize <= 4 Then
            'data is less than 4 bytes so it is stored directly in the field
            tifFieldDataOffset = tifFieldOffset + 8
        Else
            'data is longer than 4 bytes so a pointer to the data-location is in the field
            tifFieldDataOffset = TIF_4BytesToINT(inBytes(8), inBytes(9), inBytes(10), inBytes(11), 0, _
                                                 tifReverseBytes)     '0-based offset
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads the entry count at tifImageDirOffset and the position of the next directory after the
    ''' entries. A failed open sets both outputs to -1.
    ''' </summary>
    Private Function TIFfile_ReadImageDir(tifFileName As String, _
                                      tifImageDirOffset As Long, _
                                      ByRef tifImageDirFieldCount As Integer, _
                                      ByRef tifNextImageDirOffset As Long, _
                                      tifReverseBytes As Boolean, _
                                      Optional tifOpenFileNumber As Long = -1) As Boolean

        Dim ff As Long
        Dim inBytes() As Byte

        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, ff, 100000)
            On Error GoTo 0
        Else
            ff = tifOpenFileNumber
        End If


        ReDim inBytes(1)
        FileNum_Binary_GetBytes(ff, tifImageDirOffset, -1, inBytes)
        tifImageDirFieldCount = TIF_2BytesToINT(inBytes(0), inBytes(1), 0, tifReverseBytes)

        'All IFDs must be fully contained within the file. The last four bytes 
        'in the file should contain a 0x00 if there is just one IFD in the file
        'or if it is the final IFD.

        ReDim inBytes(3)
        ' The next-directory pointer follows the 2-byte entry count and 12 bytes per entry. With
        ' 15 entries at offset 9 it is read at 9 + 2 + 180 = 191.
        FileNum_Binary_GetBytes(ff, tifImageDirOffset + 2 + (12 * tifImageDirFieldCount), -1, inBytes)
        ' One is added so the stored 0-based offset becomes a 1-based read position. A stored 0,
        ' which marks the last directory, therefore comes back as 1.
        tifNextImageDirOffset = TIF_4BytesToINT(inBytes(0), inBytes(1), inBytes(2), inBytes(3), 0, _
                                                tifReverseBytes) + 1 '1-based offset

        If tifOpenFileNumber < 1 Then FileNum_Close(ff)

        Return True

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(ff)

        TIFfile_ReadImageDir = False
        tifImageDirFieldCount = -1
        tifNextImageDirOffset = -1
    End Function

    ''' <summary>
    ''' Stream form of TIFfile_ReadImageDir; the next-directory value is kept as stored, a 0-based stream position.
    ''' </summary>
    Private Function TIFstream_ReadImageDir(tifStream As IO.Stream, _
                          tifImageDirOffset As Long, _
                          ByRef tifImageDirFieldCount As Integer, _
                          ByRef tifNextImageDirOffset As Long, _
                          tifReverseBytes As Boolean) As Boolean


        Dim inBytes(1) As Byte
        tifStream.Position = tifImageDirOffset
        tifStream.Read(inBytes, 0, inBytes.Length)
        tifImageDirFieldCount = TIF_2BytesToINT(inBytes(0), inBytes(1), 0, tifReverseBytes)

        'All IFDs must be fully contained within the file. The last four bytes 
        'in the file should contain a 0x00 if there is just one IFD in the file
        'or if it is the final IFD.

        ReDim inBytes(3)
        tifStream.Position = tifImageDirOffset + 2 + (12 * tifImageDirFieldCount)
        tifStream.Read(inBytes, 0, inBytes.Length)
        tifNextImageDirOffset = TIF_4BytesToINT(inBytes(0), inBytes(1), inBytes(2), inBytes(3), 0, _
                                                tifReverseBytes) '0-based offset

        Return True

    End Function

#End Region


#Region "Write Field Functions"

    ''' <summary>
    ''' Appends one 12-byte entry at the end of the file: tag, type, count, then either the value
    ''' padded to 4 bytes or a pointer. Longer values are written at tifOffsetForLargeData, a
    ''' 1-based position, and the pointer stored is that position minus 1, e.g. 25 is stored as 24.
    ''' Item sizes other than 1, 2 or 4 return False with nothing written.
    ''' </summary>
    Private Function TIFwrite_AddField_Integer(tifFileName As String, _
                                      tifFieldType As Integer, tifFieldDataType As Integer, _
                                      ByRef tifFieldDataArray() As Integer, _
                                      tifOffsetForLargeData As Integer, _
                                      tifFieldDataCount As Integer, _
                                      tifReverseBytes As Boolean, _
                                      Optional openFileNumber As Long = -1) As Boolean

        Dim ff As Long
        Dim ti As Long
        Dim tifFileLen As Long
        Dim fieldOffset As Long
        Dim ht As Long
        Dim hts As Integer
        Dim htStr As String
        Dim htStr_LargeDataOffset As String
        Dim tifFieldDataItemSize As Integer
        Dim inBytes(11) As Byte


        If openFileNumber < 1 Then
            'open file
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY(tifFileName, ff)
            On Error GoTo 0
        Else
            'look for image at provided file number
            ff = openFileNumber
        End If

        'set field-offset
        tifFileLen = FileNum_GetFileSize(ff)
        ' Positions are 1-based, so in a 100-byte file the next entry goes at 101.
        fieldOffset = tifFileLen + 1

        'add field to end of file
        tifFieldDataItemSize = TIF_GetDataTypeSize(tifFieldDataType)


        Dim i As Integer
        Dim dataStr As String = ""
        For i = 0 To tifFieldDataCount - 1
            'get their actual Chars (not literal Alphabet chars)

            If tifFieldDataItemSize = 1 Then
                dataStr = dataStr & Chr(tifFieldDataArray(i))
            ElseIf tifFieldDataItemSize = 2 Then
                dataStr = dataStr & TIF_2CharsFromLONG(tifFieldDataArray(i), tifReverseBytes)
            ElseIf tifFieldDataItemSize = 4 Then
                dataStr = dataStr & TIF_4CharsFromLONG(tifFieldDataArray(i), tifReverseBytes)
            Else
                GoTo ErrorHandler       'subrational fields are not currently supported
            End If
        Next i

        'pad data-string to 4-bytes
        If Len(dataStr) Mod 4 Then dataStr = dataStr & New String(Chr(0), 4 - (Len(dataStr) Mod 4))

        'build data-offset (4 bytes) from data-string
        If (tifFieldDataItemSize * tifFieldDataCount) > 4 Then
            htStr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            htStr = dataStr
            dataStr = ""
        End If

        'dataStr comes in as 12-bytes of data (or even numbers of bytes is 1,2,4)
        htStr_LargeDataOffset = ""
        ' Entry layout: tag (2 bytes), type (2), count (4), then 4 bytes of value or pointer, 12
        ' bytes in all.
        htStr_LargeDataOffset = htStr_LargeDataOffset & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        htStr_LargeDataOffset = htStr_LargeDataOffset & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        htStr_LargeDataOffset = htStr_LargeDataOffset & TIF_4CharsFromLONG(tifFieldDataCount, _
                                                                    tifReverseBytes)
        htStr_LargeDataOffset = htStr_LargeDataOffset & htStr

        'write header-offset
        FileNum_Binary_PutString(ff, fieldOffset, htStr_LargeDataOffset)

        'write header-data
        If Len(dataStr) Then
            FileNum_Binary_PutString(ff, tifOffsetForLargeData, dataStr)
        End If

        If openFileNumber < 1 Then FileNum_Close(ff)
        Return True

ErrorHandler:
        If openFileNumber < 1 Then FileNum_Close(ff)
        Return False
    End Function


#End Region

#Region "Build Field String Functions"

    ''' <summary>
    ''' Appends a 12-byte RATIONAL entry to outStr and writes the numerator/denominator pairs, 8
    ''' bytes each, into outStr at 1-based position tifOffsetForLargeData. The entry stores that
    ''' position minus 1. The data is always out of line, since even one rational exceeds 4 bytes.
    ''' </summary>
    Private Sub TIF_BuildRationalFieldStr(ByRef outStr As String, _
                                     tifFieldType As Integer, tifFieldDataType As Integer, _
                                     ByRef tifFieldDataNumeratorArray() As Integer, _
                                     ByRef tifFieldDataDenominatorArray() As Integer, _
                                     tifOffsetForLargeData As Integer, _
                                     tifFieldDataCount As Integer, _
                                     tifReverseBytes As Boolean)

        Dim tifFieldCount As Integer = 8
        Dim i As Integer
        Dim imgHdrStr As String = ""
        Dim imgHdr As String
        Dim imgHdrOffset As String

        For i = 0 To tifFieldDataCount - 1
            imgHdrStr = imgHdrStr & TIF_4CharsFromLONG(tifFieldDataNumeratorArray(i), tifReverseBytes)
            imgHdrStr = imgHdrStr & TIF_4CharsFromLONG(tifFieldDataDenominatorArray(i), tifReverseBytes)
        Next i

        If Len(imgHdrStr) Mod 4 Then imgHdrStr = imgHdrStr & New String(Chr(0), 4 - (Len(imgHdrStr) Mod 4))

        imgHdrOffset = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)


        outStr = outStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        outStr = outStr & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        outStr = outStr & TIF_4CharsFromLONG(tifFieldDataCount, _
                                                tifReverseBytes)
        outStr = outStr & imgHdrOffset
        ' The Mid statement overwrites in place and never lengthens outStr, so outStr must already
        ' reach tifOffsetForLargeData + 8 × count - 1. Text running past the end is dropped, and a
        ' start beyond the end raises an error.
        Mid(outStr, tifOffsetForLargeData) = imgHdrStr


    End Sub


    ''' <summary>
    ''' Appends one 12-byte entry to outStr. Unlike TIF_BuildRationalFieldStr it never places
    ''' out-of-line data. When count × size exceeds 4, the entry holds tifOffsetForLargeData - 1,
    ''' and the caller must put retJustData at that position itself.
    ''' </summary>
    Private Sub TIF_BuildIntegerFieldStr(ByRef outStr As String, _
                                     tifFieldType As Integer, tifFieldDataType As Integer, _
                                     ByRef tifFieldDataArray() As Integer, _
                                     tifOffsetForLargeData As Integer, _
                                     tifFieldDataCount As Integer, _
                                     tifReverseBytes As Boolean, _
                                     Optional ByRef retJustData As String = "")
        
        Dim dataStr As String = ""
        Dim tifFieldDataItemSize As Integer = TIF_GetDataTypeSize(tifFieldDataType)
        
        Dim i As Integer
        For i = 0 To tifFieldDataCount - 1
            If tifFieldDataItemSize = 1 Then
                dataStr = dataStr & Chr(tifFieldDataArray(i))
            ElseIf tifFieldDataItemSize = 2 Then
                dataStr = dataStr & TIF_2CharsFromLONG(tifFieldDataArray(i), tifReverseBytes)
            ElseIf tifFieldDataItemSize = 4 Then
                dataStr = dataStr & TIF_4CharsFromLONG(tifFieldDataArray(i), tifReverseBytes)
            Else
                dataStr = "" 'unknown Rational type
            End If
        Next i


        'pad data-string to 4-bytes
        If Len(dataStr) Mod 4 Then dataStr = dataStr & New String(Chr(0), 4 - (Len(dataStr) Mod 4))
        ' retJustData gets the padded bytes whether or not the value ends up inline.
        retJustData = dataStr

        'get actual data-bytes
        Dim imgData As String
        Dim imgHdrOffset As String

        'build data-offset (4 bytes) from data-string
        If (tifFieldDataItemSize * tifFieldDataCount) > 4 Then
            imgData = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            imgData = dataStr
            dataStr = ""
        End If


        outStr = outStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        outStr = outStr & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        outStr = outStr & TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        outStr = outStr & imgData

    End Sub

#End Region

End Module
