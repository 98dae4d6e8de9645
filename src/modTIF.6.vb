' Builds complete TIFF files in memory for CMYK, CMYKA, gray, RGB and bilevel images whose pixel
' data has already been encoded. Each header builder writes the file header, then a count of
' directory entries, then the entries one by one, and ends the directory; each character of the
' resulting String holds one byte value. The builders count the entries they append in tmp, which
' must match the numFields value given to TIF_BuildBeginImageDirStr at the start. The strip
' offsets in a header are worked out from the header's expected length, so each writer function
' copies the image bytes directly after the header, with no gap and in the plane order the header
' assumes. The JPEG builder also appends a zero pad after the directory and then writes its
' four-value strip arrays into that pad with TIF_BuildFileHeaderStr_WriteLargeData.
Partial Module modTIF

	''' <summary>
	''' Builds a 350-character header for an old-style JPEG CMYK TIFF in which each ink is a
	''' separate strip. The directory and resolution data take the first 222 characters, and the
	''' 128-character zero pad after them holds the strip offset and byte count arrays. The first
	''' plane's data must therefore start at 350.
	''' </summary>
	Function TIF_BuildFileHeaderStr_JPG_CMYK_4Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgNumBytesC As Integer, ByVal imgNumBytesM As Integer, ByVal imgNumBytesY As Integer, ByVal imgNumBytesK As Integer) As String

		' Must equal the number of entries appended below (16), because the entry count is written
		' before any entry.
		Dim numFields As Integer = 16
		Dim tmp As Integer = 0
		Dim tifReverseBytes As Boolean = False
		Dim resDataPos As Integer = 9
		Dim ints(0) As Integer
		Dim ints2(0) As Integer
		Dim resDenominators(0) As Integer
		resDenominators(0) = 1
		' 222 is an 8-byte file header, plus a 2-byte entry count, plus 16 entries of 12 bytes,
		' plus a 4-byte next-directory offset (206 in all), plus 16 bytes for the X and Y
		' resolution rationals.
		Dim TIFDataStartPos As Integer = 222
		' Image data begins after the pad, at 222 + 128 = 350, which is where the first strip
		' offset below points.
		Dim JPGPadLen As Integer = 128
		Dim JPGdataStartPos As Integer = TIFDataStartPos + JPGPadLen

		Dim TIFTempStripOffsetsDataStartPos As Integer = TIFDataStartPos
		' Aligns the array data to a 4-byte boundary: 222 Mod 4 = 2, so the start moves up by 2 to
		' 224.
		If (TIFTempStripOffsetsDataStartPos Mod 4) <> 0 Then
			TIFTempStripOffsetsDataStartPos += (4 - (TIFTempStripOffsetsDataStartPos Mod 4))
		End If
		' Keeps the aligned start (224) because TIFTempStripOffsetsDataStartPos moves forward past
		' each array as that array is reserved.
		Dim TIFTempStripByteCntsDataStartPos As Integer = TIFTempStripOffsetsDataStartPos
		Dim tmpstr As String = ""
		Dim tmpstrOffsets As String = ""
		Dim tmpstrByteCnts As String = ""

		Dim numBytesStrOffsets As Integer
		Dim retStr As String = ""


		TIF_BuildFileHeaderStr(retStr, tifReverseBytes, 16 + numBytesStrOffsets)
		TIF_BuildBeginImageDirStr(retStr, numFields, tifReverseBytes)

		' Entries are appended in ascending standard TIFF tag order, so a new field has to go in
		' at its tag's place in this sequence.
		ints(0) = imgWidth
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageWidth, 3, ints, 0, 1, tifReverseBytes) '3=long
		tmp += 1
		ints(0) = imgHeight
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageHeight, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Eight bits per sample for each ink.
		ints(0) = 8
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_BitsPerSample, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		ints(0) = TIF_Compression_Jpeg_Old			 'jpeg lossy compression
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_Compression, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Separated photometric interpretation together with four samples per pixel describes
		' CMYK.
		ints(0) = 5				 '5=seperated
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PhotoInterpret, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		ints(0) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_FillOrder, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Strip offsets for planes laid end to end from 350 in C, M, Y, K order. For example, with
		' C=1000, M=2000 and Y=1500 bytes, the offsets are 350, 1350, 3350 and 4850.
		ReDim ints(3)
		ints(0) = JPGdataStartPos
		ints(1) = JPGdataStartPos + imgNumBytesC
		ints(2) = JPGdataStartPos + imgNumBytesC + imgNumBytesM
		ints(3) = JPGdataStartPos + imgNumBytesC + imgNumBytesM + imgNumBytesY
		' Four values do not fit inside a 12-byte entry, so the entry points at 224 and the
		' encoded array is collected in tmpstrOffsets so it can be written into the pad later.
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripOffsets, 4, ints, TIFTempStripOffsetsDataStartPos, 4, tifReverseBytes, tmpstrOffsets)
		' Each array is given 32 characters, so the byte count array goes to 256.
		TIFTempStripOffsetsDataStartPos += 32

		tmp += 1

		ints(0) = 4
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_SamplesPerPixel, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' RowsPerStrip equals the full height, so each plane is exactly one strip.
		ints(0) = imgHeight
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_RowsPerStrip, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Byte counts must be in the same C, M, Y, K order as the offsets above, or readers will
		' pair each offset with the wrong length.
		ReDim ints(3)
		ints(0) = imgNumBytesC
		ints(1) = imgNumBytesM
		ints(2) = imgNumBytesY
		ints(3) = imgNumBytesK

		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripByteCounts, 4, ints, TIFTempStripOffsetsDataStartPos, 4, tifReverseBytes, tmpstrByteCnts)
		TIFTempStripOffsetsDataStartPos += 32
		tmp += 1

		' Resolution is stored as the rational imgDPIx / resDenominators(0), which is 1.
		ints2(0) = imgDPIx
		TIF_BuildRationalFieldStr(retStr, TIF_FieldType_XResolution, 5, ints2, resDenominators, resDataPos, 1, tifReverseBytes)
		tmp += 1
		ints2(0) = imgDPIy
		' Type 5 is the TIFF RATIONAL, two 32-bit longs taking 8 bytes, so the Y data slot is 8
		' past the X slot.
		TIF_BuildRationalFieldStr(retStr, TIF_FieldType_YResolution, 5, ints2, resDenominators, resDataPos + 8, 1, tifReverseBytes)
		tmp += 1

		' PlanarConfig 2 stores each ink as its own plane instead of interleaving the samples for
		' each pixel.
		ints(0) = 2
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PlanarConfig, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		' ResolutionUnit 2 means the DPI values are per inch.
		ints(0) = 2
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ResolutionUnit, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		ReDim ints(1)
		ints(0) = 0
		ints(1) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PageNumber, 3, ints, 0, 2, tifReverseBytes)		'0=default page number, 1=total
		tmp += 1


		' JPEGProc 1 selects baseline sequential JPEG coding.
		ints(0) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_JPGProc, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Ends the directory with a next-directory offset of 0, so the file holds one image.
		TIF_BuildEndImageDirStr(retStr, 0, tifReverseBytes)

		If numFields <> tmp Then
		End If

		' The pad must be appended before the arrays are written into it: WriteLargeData replaces
		' existing characters, and without the pad it would lengthen the string instead.
		retStr &= New String(Chr(0), JPGPadLen)

		' Writes the offsets starting at 1-based character 224 and the byte counts 32 characters
		' later. Both fall inside the pad, so the length stays 350.
		TIF_BuildFileHeaderStr_WriteLargeData(retStr, tmpstrOffsets, TIFTempStripByteCntsDataStartPos)
		TIF_BuildFileHeaderStr_WriteLargeData(retStr, tmpstrByteCnts, TIFTempStripByteCntsDataStartPos + 32)

		Dim tmplen As Integer = Len(retStr)
		If tmplen <> (TIFDataStartPos + JPGPadLen) Then
		End If
		Return retStr

	End Function
	''' <summary>
	''' Replaces Len(dataStr) characters of outStr starting at 1-based position posToWrite and keeps
	''' everything before and after. For example, an 8-character dataStr at 224 keeps characters
	''' 1–223 and the rest resumes at character 232. If the span runs past the end, Mid returns only
	''' what exists and the string grows. An empty dataStr leaves outStr unchanged.
	''' </summary>
	Private Sub TIF_BuildFileHeaderStr_WriteLargeData(ByRef outStr As String, ByVal dataStr As String, ByVal posToWrite As Integer)
		Dim dl As Integer = Len(dataStr)
		Dim orig_len As Integer = Len(outStr)
		If dl = 0 Then Exit Sub

		Dim l As String = Left(outStr, posToWrite - 1)
		Dim r As String = Mid(outStr, posToWrite + dl)
		outStr = l & dataStr & r
		If Len(outStr) <> orig_len Then
			orig_len = orig_len
		End If

	End Sub

	''' <summary>
	''' Builds a 210-character header for a single-strip Group 4 bilevel TIFF. 210 is 8 + 2 + 15×12
	''' + 4 (194) plus 16 bytes of resolution rationals. The one strip offset is 210, so the encoded
	''' image must follow the header directly.
	''' </summary>
	Function TIF_BuildFileHeaderStr_G42D(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer, Optional ByVal T6allowUncompressed As Boolean = False, Optional ByVal blackIs1 As Boolean = True) As String

		Dim numFields As Integer = 15
		Dim tmp As Integer = 0
		Dim tifReverseBytes As Boolean = False
		Dim resDataPos As Integer = 9
		Dim ints(0) As Integer
		Dim ints2(0) As Integer
		Dim resDenominators(0) As Integer
		Dim t6option As Integer = 0
		' T6Options value 2 marks uncompressed mode as allowed; 0 leaves it off.
		If T6allowUncompressed Then t6option = 2
		Dim TIFDataStartPos As Integer = 210
		resDenominators(0) = 1
		Dim TIFPadLen As Integer = 0
		' With no pad, the strip starts exactly where the header ends.
		Dim TIFStripDataPos As Integer = TIFDataStartPos + TIFPadLen

		Dim retStr As String = ""


		TIF_BuildFileHeaderStr(retStr, tifReverseBytes, 16)
		TIF_BuildBeginImageDirStr(retStr, numFields, tifReverseBytes)

		ints(0) = imgWidth
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageWidth, 3, ints, 0, 1, tifReverseBytes) '3=long
		tmp += 1
		ints(0) = imgHeight
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageHeight, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		' Written exactly as passed in; TIFwrite_WriteImage_1bit_G42D passes 1.
		ints(0) = imgBitDepth
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_BitsPerSample, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		ints(0) = TIF_Compression_Group4
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_Compression, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		' Value 0 (WhiteIsZero) means 1 bits are black; blackIs1=False selects 1 (BlackIsZero),
		' where 1 bits are white.
		ints(0) = 0
		If blackIs1 = False Then ints(0) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PhotoInterpret, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		ints(0) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_FillOrder, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		' A single strip needs only one offset and one byte count, so both fit inside their
		' entries and need no data outside the directory.
		ints(0) = TIFStripDataPos
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripOffsets, 4, ints, 0, 1, tifReverseBytes)
		tmp += 1
		ints(0) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_SamplesPerPixel, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		ints(0) = imgHeight
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_RowsPerStrip, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1
		ints(0) = imgNumBytes
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripByteCounts, 4, ints, 0, 1, tifReverseBytes)


		tmp += 1
		ints2(0) = imgDPIx
		TIF_BuildRationalFieldStr(retStr, TIF_FieldType_XResolution, 5, ints2, resDenominators, resDataPos, 1, tifReverseBytes)
		tmp += 1
		ints2(0) = imgDPIy
		TIF_BuildRationalFieldStr(retStr, TIF_FieldType_YResolution, 5, ints2, resDenominators, resDataPos + 8, 1, tifReverseBytes)
		tmp += 1
		' The options value goes in as a LONG (type 4) because T6Options is a 32-bit bit field.
		ints(0) = t6option
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_T6Options, 4, ints, 0, 1, tifReverseBytes)
		tmp += 1

		ints(0) = 2
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ResolutionUnit, 3, ints, 0, 1, tifReverseBytes)
		tmp += 1

		ReDim ints(1)
		ints(0) = 0
		ints(1) = 1
		TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PageNumber, 3, ints, 0, 2, tifReverseBytes)		'0=default page number, 1=total
		tmp += 1

		TIF_BuildEndImageDirStr(retStr, 0, tifReverseBytes)

		If numFields <> tmp Then
		End If

		retStr &= New String(Chr(0), TIFPadLen)

		Dim tmplen As Integer = Len(retStr)
		If tmplen <> (TIFDataStartPos + TIFPadLen) Then
		End If
		Return retStr

	End Function


    ''' <summary>
    ''' Builds a 210-character single-strip Group 3 bilevel header. It uses the same layout and
    ''' field count as the Group 4 builder, but writes the Group 3 compression code and T4Options in
    ''' place of T6Options.
    ''' </summary>
    Function TIF_BuildFileHeaderStr_G3(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer, Optional ByVal T4is2D As Boolean = False, Optional ByVal blackIs1 As Boolean = True) As String


        Dim numFields As Integer = 15
        Dim tmp As Integer = 0
        Dim tifReverseBytes As Boolean = False
        Dim resDataPos As Integer = 9
        Dim ints(0) As Integer
        Dim ints2(0) As Integer
        Dim resDenominators(0) As Integer
        Dim t4option As Integer = 0
        ' T4Options bit value 1 marks the data as 2D-coded; 0 means 1D coding.
        If T4is2D Then t4option = 1
        Dim TIFDataStartPos As Integer = 210
        resDenominators(0) = 1
        Dim TIFPadLen As Integer = 0
        Dim TIFStripDataPos As Integer = TIFDataStartPos + TIFPadLen

        Dim retStr As String = ""


        TIF_BuildFileHeaderStr(retStr, tifReverseBytes, 16)
        TIF_BuildBeginImageDirStr(retStr, numFields, tifReverseBytes)

        ints(0) = imgWidth
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageWidth, 3, ints, 0, 1, tifReverseBytes) '3=long
        tmp += 1
        ints(0) = imgHeight
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ImageHeight, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1

        ints(0) = imgBitDepth
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_BitsPerSample, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = TIF_Compression_Group3
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_Compression, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = 0
        If blackIs1 = False Then ints(0) = 1
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PhotoInterpret, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = 1
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_FillOrder, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = TIFStripDataPos
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripOffsets, 4, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = 1
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_SamplesPerPixel, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = imgHeight
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_RowsPerStrip, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1
        ints(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_StripByteCounts, 4, ints, 0, 1, tifReverseBytes)


        tmp += 1
        ints2(0) = imgDPIx
        TIF_BuildRationalFieldStr(retStr, TIF_FieldType_XResolution, 5, ints2, resDenominators, resDataPos, 1, tifReverseBytes)
        tmp += 1
        ints2(0) = imgDPIy
        TIF_BuildRationalFieldStr(retStr, TIF_FieldType_YResolution, 5, ints2, resDenominators, resDataPos + 8, 1, tifReverseBytes)
        tmp += 1
        ' T4Options falls between YResolution and ResolutionUnit in tag order, where the Group 4
        ' builder places T6Options.
        ints(0) = t4option
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_T4Options, 4, ints, 0, 1, tifReverseBytes)
        tmp += 1

        ints(0) = 2
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_ResolutionUnit, 3, ints, 0, 1, tifReverseBytes)
        tmp += 1

        ReDim ints(1)
        ints(0) = 0
        ints(1) = 1
        TIF_BuildIntegerFieldStr(retStr, TIF_FieldType_PageNumber, 3, ints, 0, 2, tifReverseBytes)     '0=default page number, 1=total
        tmp += 1

        TIF_BuildEndImageDirStr(retStr, 0, tifReverseBytes)

        If numFields <> tmp Then
        End If

        retStr &= New String(Chr(0), TIFPadLen)

        Dim tmplen As Integer = Len(retStr)
        If tmplen <> (TIFDataStartPos + TIFPadLen) Then
        End If
        Return retStr

    End Function
    ''' <summary>
    ''' Returns a whole TIFF in memory: the header from TIF_BuildFileHeaderStr_BMP_CMYK_4Layer,
    ''' followed by the C, M, Y and K planes back to back. For example, a 300-character header and
    ''' four 1000-byte planes give 4300 bytes, with M starting at 1300. Always returns True; a
    ''' source array shorter than its count makes Array.Copy throw.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_BMP_4Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytesC() As Byte, ByVal numBytesC As Integer, ByRef imgBytesM() As Byte, ByVal numBytesM As Integer, ByRef imgBytesY() As Byte, ByVal numBytesY As Integer, ByRef imgBytesK() As Byte, ByVal numBytesK As Integer) As Boolean
		Dim imgBitDepth As Integer = 8 * 4	  '4 bytes per pixel
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_BMP_CMYK_4Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numBytesC, numBytesM, numBytesY, numBytesK)
		TIFFileHeaderLen = Len(FileHeaderStr)

		' The total is the header plus every plane count, so the buffer holds exactly the header
		' and the image data, with nothing after it.
		retNumBytes = TIFFileHeaderLen + numBytesC + numBytesM + numBytesY + numBytesK
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			' Each header character holds one byte value; CByte throws if Asc returns more than
			' 255.
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		' This plane order must match the order of the strip offsets the header builder computed.
		Array.Copy(imgBytesC, 0, retTIFbytes, TIFFileHeaderLen, numBytesC)
		Array.Copy(imgBytesM, 0, retTIFbytes, TIFFileHeaderLen + numBytesC, numBytesM)
		Array.Copy(imgBytesY, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM, numBytesY)
		Array.Copy(imgBytesK, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM + numBytesY, numBytesK)
		Return True

	End Function

	''' <summary>
	''' Same layout as the BMP variant, but with the header from the four-layer LZW builder. Plane
	''' bytes are copied exactly as given, so LZW encoding, and prediction if dataIsPredicted is
	''' set, must already be done. dataIsPredicted only reaches the header.
	''' </summary>
	Public Function TIFwrite_WriteImage_CMYK_LZW_4Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytesC() As Byte, ByVal numBytesC As Integer, ByRef imgBytesM() As Byte, ByVal numBytesM As Integer, ByRef imgBytesY() As Byte, ByVal numBytesY As Integer, ByRef imgBytesK() As Byte, ByVal numBytesK As Integer, Optional ByVal dataIsPredicted As Boolean = False) As Boolean
		Dim imgBitDepth As Integer = 8 * 4	  '4 bytes per pixel
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numBytesC, numBytesM, numBytesY, numBytesK, dataIsPredicted)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = TIFFileHeaderLen + numBytesC + numBytesM + numBytesY + numBytesK
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytesC, 0, retTIFbytes, TIFFileHeaderLen, numBytesC)
		Array.Copy(imgBytesM, 0, retTIFbytes, TIFFileHeaderLen + numBytesC, numBytesM)
		Array.Copy(imgBytesY, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM, numBytesY)
		Array.Copy(imgBytesK, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM + numBytesY, numBytesK)
		Return True

	End Function
	''' <summary>
	''' Five-plane version of the LZW writer; the A plane follows K. The bit depth of 40 is 8 bits
	''' for each of the five channels.
	''' </summary>
	Public Function TIFwrite_WriteImage_CMYKA_LZW_5Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytesC() As Byte, ByVal numBytesC As Integer, ByRef imgBytesM() As Byte, ByVal numBytesM As Integer, ByRef imgBytesY() As Byte, ByVal numBytesY As Integer, ByRef imgBytesK() As Byte, ByVal numBytesK As Integer, ByRef imgBytesA() As Byte, ByVal numBytesA As Integer, Optional ByVal dataIsPredicted As Boolean = False) As Boolean
		Dim imgBitDepth As Integer = 8 * 5	  '5 bytes per pixel
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_CMYKA_5Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numBytesC, numBytesM, numBytesY, numBytesK, numBytesA, dataIsPredicted)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = TIFFileHeaderLen + numBytesC + numBytesM + numBytesY + numBytesK + numBytesA
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytesC, 0, retTIFbytes, TIFFileHeaderLen, numBytesC)
		Array.Copy(imgBytesM, 0, retTIFbytes, TIFFileHeaderLen + numBytesC, numBytesM)
		Array.Copy(imgBytesY, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM, numBytesY)
		Array.Copy(imgBytesK, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM + numBytesY, numBytesK)
		' The A plane goes last, after the other four counts are added up.
		Array.Copy(imgBytesA, 0, retTIFbytes, TIFFileHeaderLen + numBytesC + numBytesM + numBytesY + numBytesK, numBytesA)
		Return True

	End Function

    ''' <summary>
    ''' Wraps Group 4-encoded bilevel data: the 210-character header followed by numImageBytes
    ''' bytes, for a total of 210 + numImageBytes. The data is copied as given, not encoded here.
    ''' </summary>
    Public Function TIFwrite_WriteImage_1bit_G42D(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytes() As Byte, ByVal numImageBytes As Integer, Optional ByVal T6allowUncompressed As Boolean = False, Optional ByVal blackIs1 As Boolean = True) As Boolean
		'basic 1-bit-per-pixel b/w (or 'bitonal') file
		Dim imgBitDepth As Integer = 1
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer

		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_G42D(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numImageBytes, T6allowUncompressed, blackIs1)
		TIFFileHeaderLen = Len(FileHeaderStr)

		' The byte count passed to the header builder is this same numImageBytes, so
		' StripByteCounts matches the bytes copied.
		retNumBytes = numImageBytes + TIFFileHeaderLen
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytes, 0, retTIFbytes, TIFFileHeaderLen, numImageBytes)
		Return True

	End Function

    ''' <summary>
    ''' Group 3 counterpart of the Group 4 writer. T4is2D must match how imgBytes was actually
    ''' encoded, because it only sets the header flag.
    ''' </summary>
    Public Function TIFwrite_WriteImage_1bit_G3(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytes() As Byte, ByVal numImageBytes As Integer, Optional ByVal T4is2D As Boolean = False, Optional ByVal blackIs1 As Boolean = True) As Boolean
        'basic 1-bit-per-pixel b/w (or 'bitonal') file
        Dim imgBitDepth As Integer = 1
        Dim i As Integer
        Dim TIFFileHeaderLen As Integer

        Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_G3(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numImageBytes, T4is2D, blackIs1)
        TIFFileHeaderLen = Len(FileHeaderStr)

        retNumBytes = numImageBytes + TIFFileHeaderLen
        ReDim retTIFbytes(retNumBytes - 1)

        'transfer File Header string to bytes
        For i = 0 To TIFFileHeaderLen - 1
            retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
        Next

        Array.Copy(imgBytes, 0, retTIFbytes, TIFFileHeaderLen, numImageBytes)
        Return True

    End Function

    ''' <summary>
    ''' Wraps one LZW-compressed 8-bit gray strip after the header from
    ''' TIF_BuildFileHeaderStr_LZW_8bitGray. The total length is the header length plus
    ''' numImageBytes.
    ''' </summary>
    Public Function TIFwrite_WriteImage_8bitGray_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytes() As Byte, ByVal numImageBytes As Integer) As Boolean
		'8-bit gray scale LZW compressed file
		Dim imgBitDepth As Integer = 8
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_8bitGray(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numImageBytes)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = numImageBytes + TIFFileHeaderLen
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytes, 0, retTIFbytes, TIFFileHeaderLen, numImageBytes)
		Return True

	End Function

	''' <summary>
	''' Wraps interleaved 24-bit RGB data that is already LZW-compressed. lzwPredictor, 1 by
	''' default, is only passed to the header and must describe how the bytes were prepared.
	''' </summary>
	Public Function TIFwrite_WriteImage_24bitRGB_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytes() As Byte, ByVal numImageBytes As Integer, Optional ByVal lzwPredictor As Integer = 1) As Boolean
		'24-bit RGB LZW compressed file
		Dim imgBitDepth As Integer = 24
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_24bitRGB_1Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numImageBytes, lzwPredictor)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = numImageBytes + TIFFileHeaderLen
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytes, 0, retTIFbytes, TIFFileHeaderLen, numImageBytes)
		Return True

	End Function
	''' <summary>
	''' Single-layer CMYK variant: one buffer of interleaved 32-bit pixels follows the header,
	''' unlike the four-plane writers.
	''' </summary>
	Public Function TIFwrite_WriteImage_CMYK_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytesCMYK() As Byte, ByVal numBytesCMYK As Integer) As Boolean
		Dim imgBitDepth As Integer = 32
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_CMYK_1Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numBytesCMYK)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = numBytesCMYK + TIFFileHeaderLen
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytesCMYK, 0, retTIFbytes, TIFFileHeaderLen, numBytesCMYK)
		Return True

	End Function
	''' <summary>
	''' Interleaved CMYKA variant at 40 bits per pixel; numBytesCMYK is the byte count of the whole
	''' five-channel buffer.
	''' </summary>
	Public Function TIFwrite_WriteImage_CMYKA_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByRef imgBytesCMYKA() As Byte, ByVal numBytesCMYK As Integer) As Boolean
		Dim imgBitDepth As Integer = 40
		Dim i As Integer
		Dim TIFFileHeaderLen As Integer


		Dim FileHeaderStr As String = TIF_BuildFileHeaderStr_LZW_CMYKA_1Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, numBytesCMYK)
		TIFFileHeaderLen = Len(FileHeaderStr)

		retNumBytes = numBytesCMYK + TIFFileHeaderLen
		ReDim retTIFbytes(retNumBytes - 1)

		'transfer File Header string to bytes
		For i = 0 To TIFFileHeaderLen - 1
			retTIFbytes(i) = CByte(Asc(Mid(FileHeaderStr, i + 1, 1)))
		Next

		Array.Copy(imgBytesCMYKA, 0, retTIFbytes, TIFFileHeaderLen, numBytesCMYK)
		Return True

	End Function
End Module
