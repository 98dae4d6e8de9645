Imports System.IO
Imports System.Text.RegularExpressions

Partial Module modTIF

    ''' <summary>
    ''' Writes the tag directory of an uncompressed single-strip TIFF and returns SBCpos, where the
    ''' StripByteCounts value sits, so it can be overwritten once the pixel data size is known.
    ''' </summary>
    Public Function TIFwrite_AddHeader_NoCompression(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                           ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                           ByVal imgBitDepth As Integer, ByRef SBCpos As Long, Optional ByVal imgCOMMENT As String = "") As Boolean
        On Error GoTo WRITE_ERROR
        Dim FileNum As Long
        ' The output open and close come before the binary open; keep this order so the header
        ' goes through the binary handle.
        Call FileNum_OpenOUTPUT(tifFileName, FileNum)
        Call FileNum_Close(FileNum)
        Call FileNum_OpenBINARY(tifFileName, FileNum)
        On Error GoTo 0

        Dim FieldCount As Integer
        ' This must equal the number of AddField calls below: 15 fixed entries, plus
        ' ImageDescription when a comment is given.
        If imgCOMMENT <> "" Then 'Increase FC to 16
            FieldCount = 16
        Else        'No COMMENT tag is stored at top of TIF file
            FieldCount = 15
        End If

        Dim tifReverseBytes As Boolean = False
        Dim Layer1Pos As Integer = 9
        Dim SBR(0), DPI(0), SBC(0) As Integer
        SBC(0) = 1
        ' 24 bytes of header and rationals, then 2 + 15 * 12 + 4 bytes of directory, so 210 when
        ' there is no description. The pixel data is expected to start here.
        Dim StripOff As Integer = 210 'Position of Pixel data in TIFF file

        Dim Comment_Len As Integer
        If Len(imgCOMMENT) > 0 Then
            ' The +1 holds the terminating NUL of the ASCII value, and the length is then rounded
            ' up to a multiple of 4. Example: "Page 1" is 6 chars, giving 7 and then 8.
            Comment_Len = Len(imgCOMMENT) + 1
            If (Comment_Len Mod 4 = 0) = False Then
                Comment_Len = Comment_Len + (4 - (Comment_Len Mod 4))
            End If

            ' The 12 bytes are the one extra directory entry for ImageDescription.
            StripOff = StripOff + 8 + 4 'increase SO for +ImageHeight tag
            ' The file header reserves Comment_Len bytes before the directory, even for a value
            ' that fits in the entry itself.
            StripOff = StripOff + Comment_Len
            ' Example: "Page 1" gives 210 + 12 + 8 = 230, which is rounded up to 232.
            If (StripOff Mod 4 = 0) = False Then
                StripOff = StripOff + (4 - (StripOff Mod 4))
            End If
        End If

        ' Comment_Len is still zero when there is no comment, so 16 is passed then.
        Call TIFwrite_AddFileHeader(tifFileName, tifReverseBytes, 16 + Comment_Len, FileNum)

        'IMAGE DIRECTORY
        Call TIFwrite_BeginImageDir(tifFileName, FieldCount, tifReverseBytes, FileNum)

        'NewSubFileType (=donee already):
        SBR(0) = 2
        ' 2 marks a single page of a multi-page image, matching the PageNumber field at the end.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_NewSubFileType, 4, SBR, 0, 1, tifReverseBytes, FileNum)

        'ImageWidth:
        SBR(0) = imgWidth
        ' Type 3 is a 16-bit SHORT, so width and height must stay within 0 to 65535 here.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'ImageHeight:
        SBR(0) = imgHeight
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'BitsPerSample (= 1bpp (black&white = bits, 24bRGB= bytes))
        SBR(0) = imgBitDepth
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'Compression (= Uncompressed (BMP 24bit))
        SBR(0) = TIF_Compression_None
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'PhotoInterpret  (1bpp needs "White is Zero", 24bRGB="RGB")
        SBR(0) = 0
        ' 0 is WhiteIsZero, so a 0 bit in 1bpp data shows as white.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'FillOrder (=doneee)
        SBR(0) = 1
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'ImageDescription (= optional ASCII TEXT)
        If Len(imgCOMMENT) > 0 Then
            ' The two 8-byte rationals sit at Layer1Pos and Layer1Pos + 8, so the text at + 16
            ' follows both. Moving one of them means moving the others.
            Call TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, Layer1Pos + 16, tifReverseBytes, FileNum)
        End If

        'StripOffsets (= 8 Byte of Pixel data for each line = ImageHeight*8 = differs with imgBitDepth, 1bpp=1, 24bRGB=3)
        SBR(0) = StripOff
        ' Type 4 is a 32-bit LONG, so offsets beyond 65535 still fit.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, 4, SBR, 0, 1, tifReverseBytes, FileNum)

        'SamplesPerPixel (= B&W (black&white = 1), 24bRGB==3)
        SBR(0) = 1
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'RowsPerStrip (= ImageHeight)
        SBR(0) = imgHeight
        ' All rows go in one strip, so StripOffsets and StripByteCounts each carry exactly one
        ' value.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'StripByteCounts (= filesize in bytes = ?)
        SBCpos = FileNum_GetFileSize(FileNum) + 8 + 1
        SBR(0) = 0
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, 4, SBR, 0, 1, tifReverseBytes, FileNum)

        'XResolution ( e.g. 400/1 or 72/1 )
        DPI(0) = imgDPIx
        ' Type 5 is RATIONAL, DPI over SBC(0) = 1, so 300 dpi is stored as 300/1 in 8 bytes
        ' outside the entry.
        Call TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, 5, DPI, SBC, Layer1Pos, 1, tifReverseBytes, FileNum)

        'YResolution ( 400/1 or 72/1 )
        DPI(0) = imgDPIy
        Call TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, 5, DPI, SBC, Layer1Pos + 8, 1, tifReverseBytes, FileNum)

        'ResolutionUnit ( 2 )
        SBR(0) = 2
        ' 2 means inch, so the DPI values are read as dots per inch.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, 3, SBR, 0, 1, tifReverseBytes, FileNum)

        'PageNumber
        ReDim SBR(1)
        SBR(0) = 0
        SBR(1) = 1
        ' Count 2 gives page number 0 of 1 page in total; page numbers are zero-based.
        Call TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PageNumber, 3, SBR, 0, 2, tifReverseBytes, FileNum)

        'NextIFD   (=no more Image-Directories)
        Call TIFwrite_EndImageDir(tifFileName, 0, tifReverseBytes, FileNum)

        Call FileNum_Close(FileNum)
        Return True

WRITE_ERROR:
        Call FileNum_Close(FileNum)
        Return False

    End Function

    ''' <summary>
    ''' Builds in memory the header of a one-strip LZW 8-bit grayscale TIFF. The compressed data of
    ''' imgNumBytes bytes is expected to follow it.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_8bitGray(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                           ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                           ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer) As String
        Dim FieldCnt As Integer = 14
        Dim curFieldNum As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim Layer1Pos As Integer = 9
        Dim SBR(0), DPI(0), SBC(0) As Integer
        SBC(0) = 1
        ' The pixel data offset is also the length the finished header string is compared with at
        ' the end.
        Dim StripOff As Integer = 198 'Position of Pixel data in TIFF file
        Dim largeDataBytes As Integer

        Dim imgHeaderStr As String = ""
        ' largeDataBytes is still zero here, so 16 is passed.
        Call TIF_BuildFileHeaderStr(imgHeaderStr, tifReverseBytes, 16 + largeDataBytes)
        Call TIF_BuildBeginImageDirStr(imgHeaderStr, FieldCnt, tifReverseBytes)

        'ImageWidth:
        curFieldNum += 1
        SBR(0) = imgWidth
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageWidth, 3, SBR, 0, 1, tifReverseBytes)

        'ImageHeight:
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageHeight, 3, SBR, 0, 1, tifReverseBytes)

        'BitsPerSample (= 8 for GRAY and us)
        curFieldNum += 1
        SBR(0) = imgBitDepth
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_BitsPerSample, 3, SBR, 0, 1, tifReverseBytes)

        'Compression (= LZW is 5)
        curFieldNum += 1
        ' 5 is LZW in the TIFF standard, so the strip data must be LZW-encoded.
        SBR(0) = TIF_Compression_LZW
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_Compression, 3, SBR, 0, 1, tifReverseBytes)

        'PhotoInterpret  ( "BlackIsZero"=1)
        curFieldNum += 1
        ' 1 is BlackIsZero, so sample value 0 is black for grayscale.
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PhotoInterpret, 3, SBR, 0, 1, tifReverseBytes)

        'FillOrder 
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_FillOrder, 3, SBR, 0, 1, tifReverseBytes)

        'StripOffsets (= 8 Byte of Pixel data for each line = ImageHeight*8 = differs with imgBitDepth, 1bpp=1, 24bRGB=3)
        curFieldNum += 1
        SBR(0) = StripOff
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripOffsets, 4, SBR, 0, 1, tifReverseBytes)

        'SamplesPerPixel (= 1 layer)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_SamplesPerPixel, 3, SBR, 0, 1, tifReverseBytes)

        'RowsPerStrip (= ImageHeight)
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_RowsPerStrip, 3, SBR, 0, 1, tifReverseBytes)

        'StripByteCounts (= filesize in bytes = ?)
        curFieldNum += 1
        SBR(0) = imgNumBytes
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripByteCounts, 4, SBR, 0, 1, tifReverseBytes)

        'XResolution ( e.g. 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIx
        ' The rationals go at Layer1Pos and Layer1Pos + 8, 8 bytes each.
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_XResolution, 5, DPI, SBC, Layer1Pos, 1, tifReverseBytes)

        'YResolution ( 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_YResolution, 5, DPI, SBC, Layer1Pos + 8, 1, tifReverseBytes)

        'ResolutionUnit ( 2 )
        curFieldNum += 1
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ResolutionUnit, 3, SBR, 0, 1, tifReverseBytes)

        'PageNumber (= 0 to 1)
        curFieldNum += 1
        ReDim SBR(1)
        SBR(0) = 0
        SBR(1) = 1
        ' Page 0 of 1 total.
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PageNumber, 3, SBR, 0, 2, tifReverseBytes)

        'NextIFD   (=no more Image-Directories)
        Call TIF_BuildEndImageDirStr(imgHeaderStr, 0, tifReverseBytes)

        'Append large data
        'nothing to append

        If Not (FieldCnt = curFieldNum) Then
        End If
        Dim StrLen As Integer = Len(imgHeaderStr)
        If Not (StrLen = StripOff) Then
        End If

        Return imgHeaderStr

    End Function

    ''' <summary>
    ''' Builds the header of a one-strip LZW TIFF with 3 chunky 8-bit RGB samples per pixel.
    ''' lzwPredictor must match how the data was encoded.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_24bitRGB_1Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                           ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                           ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer, _
                           Optional ByVal lzwPredictor As Integer = 1) As String
        ' There are 16 entries: the 15 shared with CMYK plus Predictor.
        Dim FieldCnt As Integer = 16
        Dim curFieldNum As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim Layer1Pos As Integer = 9
        Dim SBR(0), DPI(0), SBC(0) As Integer
        SBC(0) = 1

        'MAKE SURE THIS IS EVEN ADDRESS (it ends with small data)
        'Currently 24bRGB 1 layer we need
        'StripOffsets[3=RGB] + P1dataOdd(8) + P2dataOdd(8) + ResolutionData(8) = 204 Bytes
        ' ALSO MAKE SURE IncEndian_2for5_Bytes = 204' 204 bytes is bytesize of large tags.
        Dim StripOffsets As Integer = 222 'Position of 24bitRGB Pixel data (8*3=24) in TIFF file (= IncEndian_2for5_Bytes -24)
        Dim imgResolutionDataPos As Integer = 128 '16+16+8*2  'must be even!!! else delphi messes up (2x8 bytes for X/Yresolution + 16 for LZW paramters
        ' The strip is placed right after the header string: 222 + 128 = 350.
        Dim imgP1Odd_StartPos As Integer = StripOffsets + imgResolutionDataPos
        Dim imgP2Odd_StartPos As Integer = StripOffsets 'TIF has no P2Odd
        ' 222 is rounded up to 224, so the two large-data blocks start at 224 and 256.
        If (imgP2Odd_StartPos Mod 4 = 0) = False Then imgP2Odd_StartPos += (4 - (imgP2Odd_StartPos Mod 4))
        Dim imgLargeData_StartPos As Integer = imgP2Odd_StartPos
        Dim largeDataBytes As Integer

        Dim strImgP1Odd As String = "", strImgP2Odd As String = "", imgHeader2Str As String = "", imgHeaderStr As String = ""
        Call TIF_BuildFileHeaderStr(imgHeaderStr, tifReverseBytes, 16 + largeDataBytes)
        Call TIF_BuildBeginImageDirStr(imgHeaderStr, FieldCnt, tifReverseBytes)

        'ImageWidth:
        curFieldNum += 1
        SBR(0) = imgWidth
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageWidth, 3, SBR, 0, 1, tifReverseBytes)

        'ImageHeight:
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageHeight, 3, SBR, 0, 1, tifReverseBytes)

        'BitsPerSample (= imgBitDepth of PSD or 4x8bit CMYK)
        curFieldNum += 1
        SBR(0) = 8
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_BitsPerSample, 3, SBR, 0, 1, tifReverseBytes)

        'Compression (= LZW is 5)
        curFieldNum += 1
        SBR(0) = TIF_Compression_LZW
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_Compression, 3, SBR, 0, 1, tifReverseBytes)

        'PhotoInterpret  
        curFieldNum += 1
        ' 2 is RGB.
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PhotoInterpret, 3, SBR, 0, 1, tifReverseBytes)

        'FillOrder (always 1)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_FillOrder, 3, SBR, 0, 1, tifReverseBytes)

        'StripOffsets 
        curFieldNum += 1
        ' StripOffsets points past the 128-byte pad, at 350, where the caller's LZW data must
        ' begin.
        SBR(0) = imgP1Odd_StartPos
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripOffsets, 4, SBR, 0, 1, tifReverseBytes)

        'SamplesPerPixel (= 1 layer)
        curFieldNum += 1
        SBR(0) = 3
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_SamplesPerPixel, 3, SBR, 0, 1, tifReverseBytes)

        'RowsPerStrip (= ImageHeight)
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_RowsPerStrip, 3, SBR, 0, 1, tifReverseBytes)

        'StripByteCounts (= filesize in bytes = ?)
        curFieldNum += 1
        SBR(0) = imgNumBytes
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripByteCounts, 4, SBR, 0, 1, tifReverseBytes)

        'XResolution ( e.g. 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_XResolution, 5, DPI, SBC, Layer1Pos, 1, tifReverseBytes)

        'YResolution ( 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_YResolution, 5, DPI, SBC, Layer1Pos + 8, 1, tifReverseBytes)

        'PlanarConfiguration (chunky format)
        curFieldNum += 1
        ' 1 is chunky, so the samples of each pixel lie together (RGBRGB...).
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PlanarConfig, 3, SBR, 0, 1, tifReverseBytes)

        'ResolutionUnit ( 2 )
        curFieldNum += 1
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ResolutionUnit, 3, SBR, 0, 1, tifReverseBytes)

        'PageNumber (= 0 to 1)
        curFieldNum += 1
        ReDim SBR(1)
        SBR(0) = 0
        SBR(1) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PageNumber, 3, SBR, 0, 2, tifReverseBytes)

        'LZW Predictor (=1, no differencing)
        '(default = 1  =  1 bpp BW and 8 bpp Grayscale (1 color))
        '(set    = 2  =  RGB and CMYK, have a color in each byte)
        curFieldNum += 1
        ' 2 is horizontal differencing. The data must have been differenced before LZW encoding,
        ' or readers decode wrong colours.
        SBR(0) = lzwPredictor
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_Predictor, 3, SBR, 0, 1, tifReverseBytes)

        'NextIFD   (=no more Image-Directories)
        Call TIF_BuildEndImageDirStr(imgHeaderStr, 0, tifReverseBytes)

        'Append large data
        imgHeaderStr &= New String(vbNullChar, imgResolutionDataPos) 'empty space to separate Layer1 Data + Resolution Data
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP1Odd, imgLargeData_StartPos)
        ' The second block starts 32 bytes after the first, both inside the pad.
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP2Odd, imgLargeData_StartPos + 32)

        If Not (FieldCnt = curFieldNum) Then
        End If
        Dim StrLen As Integer = Len(imgHeaderStr)
        ' The header is expected to be exactly 350 bytes long.
        If Not (StrLen = StripOffsets + imgResolutionDataPos) Then
        End If

        Return imgHeaderStr

    End Function
    ''' <summary>
    ''' Builds the header of a one-strip LZW CMYK TIFF with 4 chunky 8-bit samples per pixel and no
    ''' predictor field.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_CMYK_1Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                           ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                           ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer) As String
        ' There are 15 entries; there is no Predictor, so readers assume no differencing.
        Dim FieldCnt As Integer = 15
        Dim curFieldNum As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim Layer1Pos As Integer = 9
        Dim SBR(0), DPI(0), SBC(0) As Integer
        SBC(0) = 1

        'MAKE SURE THIS IS EVEN ADDRESS (it ends with small data)
        'Currently 4x8bitK CMYK we need
        'P1data(at 42) + P1dataOdd(8) + P2dataOdd(8) + ResolutionData(8) = 204 Bytes
        ' ALSO MAKE SURE IncEndian_2for5_Bytes = 204' 204 bytes is bytesize of large tags.
        Dim StripOffsets As Integer = 210 'Position of 4x8bitCMYK Pixel data in TIFF file
        Dim imgResolutionDataPos As Integer = 128 '16+16+8*2  'must be even!!! else delphi messes up (2x8 bytes for X/Yresolution + 16 for LZW paramters
        ' Here the strip starts at 210 + 128 = 338.
        Dim imgP1Odd_StartPos As Integer = StripOffsets + imgResolutionDataPos
        Dim imgP2Odd_StartPos As Integer = StripOffsets 'TIF has no P2Odd
        ' 210 is rounded up to 212, so the large-data blocks start at 212 and 244.
        If (imgP2Odd_StartPos Mod 4 = 0) = False Then imgP2Odd_StartPos += (4 - (imgP2Odd_StartPos Mod 4))
        Dim imgLargeData_StartPos As Integer = imgP2Odd_StartPos
        Dim largeDataBytes As Integer

        Dim strImgP1Odd As String = "", strImgP2Odd As String = "", imgHeader2Str As String = "", imgHeaderStr As String = ""
        Call TIF_BuildFileHeaderStr(imgHeaderStr, tifReverseBytes, 16 + largeDataBytes)
        Call TIF_BuildBeginImageDirStr(imgHeaderStr, FieldCnt, tifReverseBytes)

        'ImageWidth:
        curFieldNum += 1
        SBR(0) = imgWidth
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageWidth, 3, SBR, 0, 1, tifReverseBytes)

        'ImageHeight:
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageHeight, 3, SBR, 0, 1, tifReverseBytes)

        'BitsPerSample (= imgBitDepth of PSD or 4x8bit CMYK)
        curFieldNum += 1
        SBR(0) = 8
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_BitsPerSample, 3, SBR, 0, 1, tifReverseBytes)

        'Compression (= LZW is 5)
        curFieldNum += 1
        SBR(0) = TIF_Compression_LZW
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_Compression, 3, SBR, 0, 1, tifReverseBytes)

        'PhotoInterpret  
        curFieldNum += 1
        ' 5 is Separated. With 4 samples per pixel, readers take them as C, M, Y and K inks.
        SBR(0) = 5  '-------------------------------------------<<<<<<<<<<<<<< / Here is our CMYK defined
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PhotoInterpret, 3, SBR, 0, 1, tifReverseBytes)

        'FillOrder (always 1)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_FillOrder, 3, SBR, 0, 1, tifReverseBytes)

        'StripOffsets 
        curFieldNum += 1
        SBR(0) = imgP1Odd_StartPos
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripOffsets, 4, SBR, 0, 1, tifReverseBytes)

        'SamplesPerPixel (= 1 layer)
        curFieldNum += 1
        ' This must stay 4 to match the CMYK interpretation.
        SBR(0) = 4
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_SamplesPerPixel, 3, SBR, 0, 1, tifReverseBytes)

        'RowsPerStrip (= ImageHeight)
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_RowsPerStrip, 3, SBR, 0, 1, tifReverseBytes)

        'StripByteCounts (= filesize in bytes = ?)
        curFieldNum += 1
        SBR(0) = imgNumBytes
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripByteCounts, 4, SBR, 0, 1, tifReverseBytes)

        'XResolution ( e.g. 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_XResolution, 5, DPI, SBC, Layer1Pos, 1, tifReverseBytes)

        'YResolution ( 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_YResolution, 5, DPI, SBC, Layer1Pos + 8, 1, tifReverseBytes)

        'PlanarConfiguration (chunky format)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PlanarConfig, 3, SBR, 0, 1, tifReverseBytes)

        'ResolutionUnit ( 2 )
        curFieldNum += 1
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ResolutionUnit, 3, SBR, 0, 1, tifReverseBytes)

        'PageNumber (= 0 to 1)
        curFieldNum += 1
        ReDim SBR(1)
        SBR(0) = 0
        SBR(1) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PageNumber, 3, SBR, 0, 2, tifReverseBytes)

        'NextIFD   (=no more Image-Directories)
        Call TIF_BuildEndImageDirStr(imgHeaderStr, 0, tifReverseBytes)

        'Append large data
        imgHeaderStr &= New String(vbNullChar, imgResolutionDataPos) 'empty space to separate Layer1 Data + Resolution Data
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP1Odd, imgLargeData_StartPos)
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP2Odd, imgLargeData_StartPos + 32)

        If Not (FieldCnt = curFieldNum) Then
        End If
        Dim StrLen As Integer = Len(imgHeaderStr)
        ' The header is expected to be exactly 338 bytes long.
        If Not (StrLen = StripOffsets + imgResolutionDataPos) Then
        End If

        Return imgHeaderStr

    End Function

    ''' <summary>
    ''' Builds the header of a one-strip LZW TIFF with 5 chunky 8-bit samples: CMYK plus one extra
    ''' sample described by ExtraSamples.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_CMYKA_1Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                           ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                           ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer) As String
        ' There are 16 entries: the 15 CMYK fields plus ExtraSamples.
        Dim FieldCnt As Integer = 16
        Dim curFieldNum As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim Layer1Pos As Integer = 9
        Dim SBR(0), DPI(0), SBC(0) As Integer
        SBC(0) = 1

        'MAKE SURE THIS IS EVEN ADDRESS (it ends with small data)
        'Currently 5x8bitK CMYKA (A=*alpha bit*) we need
        'StripOffsets tag + P1dataOdd(8) + P2dataOdd(8) + ResolutionData(8) = 206 Bytes
        ' ALSO MAKE SURE IncEndian_2for5_Bytes = 206' 206 bytes is bytesize of large tags.
        Dim StripOffsets As Integer = 222 'Position of 5x8bitCMYKA Pixel data in TIFF file
        Dim imgResolutionDataPos As Integer = 128 '16+16+8*2  'must be even!!! else delphi messes up (2x8 bytes for X/Yresolution + 16 for LZW paramters
        ' The strip starts at 222 + 128 = 350, as in the RGB header.
        Dim imgP1Odd_StartPos As Integer = StripOffsets + imgResolutionDataPos
        Dim imgP2Odd_StartPos As Integer = StripOffsets 'TIF has no P2Odd
        If (imgP2Odd_StartPos Mod 4 = 0) = False Then imgP2Odd_StartPos += (4 - (imgP2Odd_StartPos Mod 4))
        Dim imgLargeData_StartPos As Integer = imgP2Odd_StartPos
        Dim largeDataBytes As Integer

        Dim strImgP1Odd As String = "", strImgP2Odd As String = "", imgHeader2Str As String = "", imgHeaderStr As String = ""
        Call TIF_BuildFileHeaderStr(imgHeaderStr, tifReverseBytes, 16 + largeDataBytes)
        Call TIF_BuildBeginImageDirStr(imgHeaderStr, FieldCnt, tifReverseBytes)

        'ImageWidth:
        curFieldNum += 1
        SBR(0) = imgWidth
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageWidth, 3, SBR, 0, 1, tifReverseBytes)

        'ImageHeight:
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ImageHeight, 3, SBR, 0, 1, tifReverseBytes)

        'BitsPerSample (= imgBitDepth of PSD or 4x8bit CMYK)
        curFieldNum += 1
        SBR(0) = 8
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_BitsPerSample, 3, SBR, 0, 1, tifReverseBytes)

        'Compression (= LZW is 5)
        curFieldNum += 1
        SBR(0) = TIF_Compression_LZW
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_Compression, 3, SBR, 0, 1, tifReverseBytes)

        'PhotoInterpret  
        curFieldNum += 1
        SBR(0) = 5  '-------------------------------------------<<<<<<<<<<<<<< / Here is our CMYK defined
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PhotoInterpret, 3, SBR, 0, 1, tifReverseBytes)

        'FillOrder (always 1)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_FillOrder, 3, SBR, 0, 1, tifReverseBytes)

        'StripOffsets 
        curFieldNum += 1
        SBR(0) = imgP1Odd_StartPos
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripOffsets, 4, SBR, 0, 1, tifReverseBytes)

        'SamplesPerPixel (= 5 layer)
        curFieldNum += 1
        ' Five samples minus the four inks leaves exactly one extra sample, so the ExtraSamples
        ' count below is 1.
        SBR(0) = 5
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_SamplesPerPixel, 3, SBR, 0, 1, tifReverseBytes)

        'RowsPerStrip (= ImageHeight)
        curFieldNum += 1
        SBR(0) = imgHeight
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_RowsPerStrip, 3, SBR, 0, 1, tifReverseBytes)

        'StripByteCounts (= filesize in bytes = ?)
        curFieldNum += 1
        SBR(0) = imgNumBytes
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_StripByteCounts, 4, SBR, 0, 1, tifReverseBytes)

        'XResolution ( e.g. 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIx
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_XResolution, 5, DPI, SBC, Layer1Pos, 1, tifReverseBytes)

        'YResolution ( 400/1 or 72/1 )
        curFieldNum += 1
        DPI(0) = imgDPIy
        Call TIF_BuildRationalFieldStr(imgHeaderStr, TIF_FieldType_YResolution, 5, DPI, SBC, Layer1Pos + 8, 1, tifReverseBytes)

        'PlanarConfiguration (chunky format)
        curFieldNum += 1
        SBR(0) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PlanarConfig, 3, SBR, 0, 1, tifReverseBytes)

        'ResolutionUnit ( 2 )
        curFieldNum += 1
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ResolutionUnit, 3, SBR, 0, 1, tifReverseBytes)

        'PageNumber (= 0 to 1)
        curFieldNum += 1
        ReDim SBR(1)
        SBR(0) = 0
        SBR(1) = 1
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_PageNumber, 3, SBR, 0, 2, tifReverseBytes)

        'ExtraSamples + 1 additional K-Layer (5th Layer)
        curFieldNum += 1
        ' 2 marks the fifth sample as unassociated alpha, so readers keep it apart from the ink
        ' colours.
        SBR(0) = 2
        Call TIF_BuildIntegerFieldStr(imgHeaderStr, TIF_FieldType_ExtraSamples, 3, SBR, 0, 1, tifReverseBytes)

        'NextIFD   (=no more Image-Directories)
        Call TIF_BuildEndImageDirStr(imgHeaderStr, 0, tifReverseBytes)

        'Append large data
        If Not (FieldCnt = curFieldNum) Then
            ' This check runs before the padding is appended, once the directory is complete.
            MsgBox("Fix your programming in TIF_BuildHeader_LZW, FieldCount does not match.", MsgBoxStyle.OkOnly)
        End If

        imgHeaderStr &= New String(vbNullChar, imgResolutionDataPos) 'empty space to separate Layer1 Data + Resolution Data
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP1Odd, imgLargeData_StartPos)
        Call TIF_BuildFileHeaderStr_WriteLargeData(imgHeaderStr, strImgP2Odd, imgLargeData_StartPos + 32)

        Dim StrLen As Integer = Len(imgHeaderStr)
        ' The header is expected to be exactly 350 bytes long, the offset given in StripOffsets.
        If Not (StrLen = StripOffsets + imgResolutionDataPos) Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZW_CMYKA_1Layer, Length/StripOffset does not match.", MsgBoxStyle.OkOnly)
        End If

        Return imgHeaderStr

    End Function

End Module
