Partial Module modTIF

	''' <summary>
	''' Collects the strip offsets and byte counts of one image directory as parallel arrays.
	''' Returns False, with the arrays left untouched, when either list is empty. tifChunkCount
	''' counts only non-empty items, so it can be smaller than the arrays.
	''' </summary>
	Public Function TIFread_GetImageDataPositions(ByVal tifFileName As String, ByVal tifImageOffset As Long, ByRef tifChunkOffsetArray() As Long, ByRef tifChunkSizeArray() As Integer, ByRef tifChunkCount As Integer, ByRef tifRowsPerChunk As Integer, Optional ByVal tifOpenFileNumber As Long = -1) As Boolean

Dim tempStr As String
Dim tempStr2 As String
Dim chnk As Integer
Dim chnkMax As Integer
Dim tempStrArray() As String
Dim tempStrArray2() As String
Dim tempLong() As Long
Dim tempLong2() As Long

	tempStr = TIFread_GetImageValueByType(tifFileName, tifImageOffset,
	                                      TIF_FieldType_RowsPerStrip, tifOpenFileNumber)
	' Val gives 0 for an empty or non-numeric value, so a missing RowsPerStrip yields 0 rather
	' than an error.
	tifRowsPerChunk = Val(tempStr)

	tempStr = TIFread_GetImageValueByType(tifFileName, tifImageOffset,
	                                      TIF_FieldType_StripOffsets, tifOpenFileNumber)
	tempStr2 = TIFread_GetImageValueByType(tifFileName, tifImageOffset,
	                                       TIF_FieldType_StripByteCounts, tifOpenFileNumber)
	If (tempStr = "") Or (tempStr2 = "") Then
		TIFread_GetImageDataPositions = False
		Exit Function
	End If
	
	tempStrArray = Split(tempStr, ",")
	tempStrArray2 = Split(tempStr2, ",")
	
	' Split of a non-empty string returns at least one element, so chnkMax is 0 or more here.
	chnkMax = ArrayS_GetUBound(tempStrArray)
	ReDim tifChunkOffsetArray(chnkMax)
	ReDim tifChunkSizeArray(chnkMax)
	tifChunkCount = 0
	' Empty items, such as one left by a trailing comma, are skipped without advancing
	' tifChunkCount, so the used entries stay packed at the front of both arrays.
	For chnk = 0 To chnkMax
		If (tempStrArray(chnk) <> "") Then
			' File positions used through FileNum count from 1 (appends go to size + 1), so the
			' 0-based TIFF offset gets 1 added. CInt throws if an offset exceeds the Integer
			' range.
			tifChunkOffsetArray(tifChunkCount) = CInt(Val(tempStrArray(chnk))) + 1
			' The byte-count list is read by the same index, so it needs at least as many items as
			' the offset list or this throws.
			tifChunkSizeArray(tifChunkCount) = Val(tempStrArray2(chnk))
			tifChunkCount = tifChunkCount + 1
		End If
	Next
	
	TIFread_GetImageDataPositions = True
End Function

''' <summary>
''' Same as TIFread_GetImageDataPositions, but offsets are returned 0-based as stored in the
''' directory, with no 1 added.
''' </summary>
Public Function TIFstream_GetImageDataPositions(ByVal tifStream As System.IO.Stream,
                                                ByVal tifImageOffset As Long,
                                                ByRef tifChunkOffsetArray() As Long,
                                                ByRef tifChunkSizeArray() As Integer,
                                                ByRef tifChunkCount As Integer,
                                                ByRef tifRowsPerChunk As Integer) As Boolean

Dim tempStr As String
Dim tempStr2 As String
Dim chnk As Integer
Dim chnkMax As Integer
Dim tempStrArray() As String
Dim tempStrArray2() As String
Dim tempLong() As Long
Dim tempLong2() As Long

	tempStr = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_RowsPerStrip)
	tifRowsPerChunk = Val(tempStr)

	tempStr = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_StripOffsets)
	tempStr2 = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_StripByteCounts)
	If (tempStr = "") Or (tempStr2 = "") Then
		TIFstream_GetImageDataPositions = False
		Exit Function
	End If
	
	tempStrArray = Split(tempStr, ",")
	tempStrArray2 = Split(tempStr2, ",")
	
	chnkMax = ArrayS_GetUBound(tempStrArray)
	ReDim tifChunkOffsetArray(chnkMax)
	ReDim tifChunkSizeArray(chnkMax)
	tifChunkCount = 0
	For chnk = 0 To chnkMax
		If (tempStrArray(chnk) <> "") Then
			' No + 1 here, unlike the file version, so offsets from the two functions are not
			' interchangeable.
			tifChunkOffsetArray(tifChunkCount) = CInt(Val(tempStrArray(chnk)))
			tifChunkSizeArray(tifChunkCount) = Val(tempStrArray2(chnk))
			tifChunkCount = tifChunkCount + 1
		End If
	Next
	
	TIFstream_GetImageDataPositions = True
End Function
	
''' <summary>
''' Returns -1 when the array is Nothing; UBound throws then and Resume Next keeps the -1.
''' </summary>
Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Integer
	' Returns UBound for specified String Array

Dim outUBound As Integer

	outUBound = - 1
	On Error Resume Next
	outUBound = UBound(stringArray)
	On Error GoTo 0

	ArrayS_GetUBound = outUBound
End Function

''' <summary>
''' The parameter is an Integer array; like ArrayS_GetUBound it returns -1 for Nothing.
''' </summary>
Private Function ArrayL_GetUBound(ByRef longArray() As Integer) As Integer
	' Returns UBound for specified Long Array

Dim outUBound As Integer

	outUBound = - 1
	On Error Resume Next
	outUBound = UBound(longArray)
	On Error GoTo 0

	ArrayL_GetUBound = outUBound
End Function

''' <summary>
''' Joins the text of every ASCII field in the directory at imgOffset, each followed by vbCrLf.
''' Returns "" for offset 0, an offset past the end of file, a directory with no fields, or a failed
''' open.
''' </summary>
Public Function TIFread_GetImageComments(
		ByVal tifFileName As String,
		ByVal imgOffset As Long,
		Optional ByVal tifOpenFileNumber As Integer = - 1) As String

Dim inpFileNum As Long
Dim inpFileSize As Long
Dim imgOffsetPlus2 As Long
Dim tempStr As String
Dim FIEsize As Integer
Dim FIEofs As Integer
Dim FIEcount As Integer
Dim fieType As Integer
Dim fieDataType As Byte
Dim fieCount2 As Integer
Dim fieDataCount As Integer
Dim fieValue2 As Long
Dim dataValueLong As Long
Dim tifReverseBytes As Boolean
Dim fieItem As Integer

	' A number below 1 means this function opens the file itself and closes it before returning
	' the text.
	If (tifOpenFileNumber < 1) Then
		On Error GoTo Cleanup
		FileNum_OpenBINARY_ReadOnly(tifFileName, inpFileNum, 100000)
		On Error GoTo 0
	Else
		inpFileNum = tifOpenFileNumber
	End If
	
	' Arguments wrapped in extra parentheses are passed as values, so anything written back to
	' those parameters is discarded; only tifReverseBytes and inpFileSize can come back.
	TIFfile_GetFileInfo((tifFileName), tifReverseBytes, ((CLng(0))), inpFileSize, (inpFileNum))
	
	'check for file error
	If (imgOffset = 0) Or (imgOffset > inpFileSize) Then
		If (tifOpenFileNumber < 1) Then
			FileNum_Close(inpFileNum)
		End If
		Return ""
	End If
	
	TIFfile_ReadImageDir((tifFileName), (imgOffset), fieCount2, ((CLng(0))), (tifReverseBytes), (inpFileNum))
	If (fieCount2 < 1) Then
		
		If (tifOpenFileNumber < 1) Then
			FileNum_Close(inpFileNum)
		End If
		Return ""
	End If
	
	'create local string
	imgOffsetPlus2 = imgOffset + 2
	tempStr = ""
	For fieItem = 0 To fieCount2 - 1
		TIFfile_ReadField(tifFileName, imgOffsetPlus2, fieType, fieDataType, fieDataCount, dataValueLong, tifReverseBytes, inpFileNum)
		
		'parse next field here (ASCII fields only)
		If (fieDataType = TIF_DataType_ASCII) Then
			'convert array to string
			tempStr = tempStr &
		  			TIFfile_ReadValue((tifFileName), ( dataValueLong), (fieDataType), (fieDataCount), (tifReverseBytes), (inpFileNum)) & vbCrLf
		End If
		
		imgOffsetPlus2 = imgOffsetPlus2 + 12
	Next 
	
	If (tifOpenFileNumber < 1) Then
		FileNum_Close(inpFileNum)
	End If
	
	Return tempStr
	
Cleanup: 
	If (tifOpenFileNumber < 1) Then
		FileNum_Close(inpFileNum)
	End If
	Return ""
End Function
	
''' <summary>
''' Returns the 2-byte entry count stored at the start of the directory, decoded in the file's byte
''' order, or -1 when the file cannot be opened.
''' </summary>
Public Function TIFread_GetImageValueCount(
		ByVal tifFileName As String,
		ByVal tifImageOffset As Long,
		Optional ByVal tifOpenFileNumber As Integer = - 1) As Integer

Dim inpFileNum As Long
Dim tifReverseBytes As Boolean
Dim inpFileSize As Long
Dim tempStrArray() As Byte
Dim outValue As Integer
	
	If (tifOpenFileNumber < 1) Then
		On Error GoTo Cleanup
		FileNum_OpenBINARY_ReadOnly(tifFileName, inpFileNum, 100000)
		On Error GoTo 0
	Else
		inpFileNum = tifOpenFileNumber
	End If
	
	TIFfile_GetFileInfo((tifFileName), tifReverseBytes, ((CLng(0))), inpFileSize, (inpFileNum))
	
	'get number of fields in file
	ReDim tempStrArray(1)
	FileNum_Binary_GetBytes((inpFileNum), (tifImageOffset), ( - 1), tempStrArray)
	outValue = TIF_2BytesToINT(tempStrArray(0), tempStrArray(1), 0, tifReverseBytes)
	
	'close input file
	If (tifOpenFileNumber < 1) Then
		FileNum_Close(inpFileNum)
	End If
	
	Return outValue
	
Cleanup: 
	If (tifOpenFileNumber < 1) Then
		FileNum_Close(inpFileNum)
	End If
	Return - 1
End Function
	
''' <summary>
''' Appends one 12-byte ASCII entry: tag (2), type (2), count (4), then 4 bytes holding either the
''' text itself or a pointer to it. Longer text is written separately at tifOffsetForLargeData, a
''' 1-based file position. Returns False only when the file cannot be opened.
''' </summary>
Private Function TIFwrite_AddField_String(
		ByVal tifFileName As String,
		ByVal tifFieldType As Integer,
		ByRef tifFieldData As String,
		ByVal tifOffsetForLargeData As Integer,
		ByVal tifReverseBytes As Boolean,
		Optional ByVal openFileNumber As Long = - 1) As Boolean
   
Dim tempFileNum As Long
Dim tempStr As String
Dim outStr As String
Dim outOfs As Long
Dim maxOfs As Long
Dim outStrExtra As String
Dim tempStrArray(11) As Byte

	If (openFileNumber < 1) Then
		On Error GoTo writeFieldFailed
		FileNum_OpenBINARY((tifFileName), tempFileNum)
		On Error GoTo 0
	Else
		tempFileNum = openFileNumber
	End If
	
	' Size is a 0-based count, so size + 1 is the 1-based position just past the end and the entry
	' is appended.
	outOfs = FileNum_GetFileSize(tempFileNum)    'begins at 0
	maxOfs = outOfs + 1
	
	'add field to the file
	tempStr = tifFieldData & Chr(0)
	Do While (Len(tempStr)) Mod 4 <> 0
		tempStr = tempStr & Chr(0)
	Loop
	If (Len(tempStr) > 4) Then
		'use long to define ofsToData
		outStr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
	Else
		'use short string to define data
		outStr = tempStr
		' Cleared so the out-of-line write below is skipped.
		tempStr = ""
	End If
	outStrExtra = ""
	outStrExtra = outStrExtra & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
	outStrExtra = outStrExtra & TIF_2CharsFromLONG(TIF_DataType_ASCII, tifReverseBytes)
	' The count is the text length without the added NUL or padding.
	outStrExtra = outStrExtra & TIF_4CharsFromLONG(Len(tifFieldData), tifReverseBytes)
	outStrExtra = outStrExtra & outStr
	
	' Entries land in call order, so callers must add them in the order the directory needs.
	FileNum_Binary_PutString((tempFileNum), (maxOfs), (outStrExtra))
	
	'add data at specified offset if necessary
	If (Len(tempStr) <> 0) Then
		FileNum_Binary_PutString((tempFileNum), ((CLng(tifOffsetForLargeData))), (tempStr))
	End If
   
	If (openFileNumber < 1) Then
		FileNum_Close(tempFileNum)
	End If
	
	TIFwrite_AddField_String = True
	Exit Function

writeFieldFailed: 
	If (openFileNumber < 1) Then
		FileNum_Close(tempFileNum)
	End If
	TIFwrite_AddField_String = False
End Function

''' <summary>
''' Returns the low 16 bits of longVar as two characters. With reverseBytes True the low byte comes
''' first, otherwise the high byte. Example: 258 gives Chr(2) &amp; Chr(1) reversed and Chr(1) &amp;
''' Chr(2) otherwise. Higher bits are dropped; a negative value makes Mod return a negative
''' remainder, which CByte rejects.
''' </summary>
Private Function TIF_2CharsFromLONG(ByVal longVar As Long, ByVal reverseBytes As Boolean) As String

Dim tArr(0 To 7) As Byte
Dim tStr As String
Dim tempVal As Long
Dim byteVal As Integer
   
   tStr = ""
   
   tempVal = longVar
   byteVal = CInt(tempVal Mod 256)
   tArr(0) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(1) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(2) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(3) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(4) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(5) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(6) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(7) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   If reverseBytes Then
      tStr = Chr(tArr(0)) & Chr(tArr(1))
   Else
      tStr = Chr(tArr(1)) & Chr(tArr(0))
   End If
   TIF_2CharsFromLONG = tStr
   
End Function

''' <summary>
''' Same as TIF_2CharsFromLONG but keeps the low 32 bits as four characters. Example: 222 with
''' reverseBytes False gives Chr(0) &amp; Chr(0) &amp; Chr(0) &amp; Chr(222).
''' </summary>
Private Function TIF_4CharsFromLONG(ByVal longVar As Long, ByVal reverseBytes As Boolean) As String

Dim tArr(0 To 7) As Byte
Dim tStr As String
Dim tempVal As Long
Dim byteVal As Integer
   
   tStr = ""
   
   tempVal = longVar
   byteVal = CInt(tempVal Mod 256)
   tArr(0) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(1) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(2) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(3) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(4) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(5) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(6) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   byteVal = CInt(tempVal Mod 256)
   tArr(7) = CByte(byteVal)
   tempVal = tempVal - byteVal
   tempVal = tempVal \ 256
   If reverseBytes Then
      tStr = Chr(tArr(0)) & Chr(tArr(1)) & Chr(tArr(2)) & Chr(tArr(3))
   Else
      tStr = Chr(tArr(3)) & Chr(tArr(2)) & Chr(tArr(1)) & Chr(tArr(0))
   End If
   TIF_4CharsFromLONG = tStr
   
End Function

''' <summary>
''' Appends the 2-byte entry count that opens a directory. It must equal the number of entries
''' appended after it, since readers step 12 bytes per entry to reach the next-directory offset.
''' </summary>
Private Function TIFwrite_BeginImageDir(
		ByVal tifFileName As String,
		ByVal tifImageDirFieldCount As Integer,
		ByVal tifReverseBytes As Boolean,
		Optional ByVal openFileNumber As Long = - 1) As Boolean

Dim tempFileNum As Long
Dim tempStr As String
Dim outOfs As Long
Dim maxOfs As Long

	If (openFileNumber < 1) Then
		FileNum_OpenBINARY((tifFileName), tempFileNum)
	Else
		tempFileNum = openFileNumber
	End If
	
	outOfs = FileNum_GetFileSize(tempFileNum)    'begins at 0
	maxOfs = outOfs + 1
	
	'add field count at end of file
	tempStr = TIF_2CharsFromLONG(tifImageDirFieldCount, tifReverseBytes)
	FileNum_Binary_PutString((tempFileNum), ((CLng(maxOfs))), (tempStr))
	
	If (openFileNumber < 1) Then
		FileNum_Close(tempFileNum)
	End If
	
	TIFwrite_BeginImageDir = True
End Function


''' <summary>
''' Appends the count to outStr in place and also returns it.
''' </summary>
Private Function TIF_BuildBeginImageDirStr(
		ByRef outStr As String,
		ByVal tifImageDirFieldCount As Integer,
		ByVal tifReverseBytes As Boolean) As String

	outStr = outStr & TIF_2CharsFromLONG(tifImageDirFieldCount, tifReverseBytes)

	Return outStr
End Function
	
Public Function TIFwrite_CombineTIFfiles(
		ByVal outTIFfileName As String,
		ByRef inpTIFfileNames() As String,
		ByVal inpTIFfileCount As Integer) As Boolean

Dim tempTIFfileName As String
Dim tifReverseBytes As Boolean
Dim tifOffsetArray() As Long
Dim tifOffsetCount As Integer
Dim outFileNum As Long
Dim inpFileNum As Long
Dim inpFileSize As Long
Dim imgOffset As Long
Dim inpTIFversion As Integer
Dim inpTIFimageOffset As Long
Dim inpTIFfieldCount As Integer
Dim inpTIFimageLoopNum As Integer
Dim inpTIFfieldTag As Integer
Dim inpTIFfieldType As Byte
Dim inpTIFvalueCount As Integer
Dim inpTIFfieldValue As Long
Dim fileNum As Integer
Dim fieNum As Integer
Dim offsetArray(0) As Long
Dim sizeArray(0) As Integer
Dim chunkCount As Integer
Dim tifLastNextImageDirOffset As Long = 1
Dim outTIFfileOfs As Long

Dim retValue As Boolean
Dim inpTIFheader As Long

	'open output file
	On Error GoTo processFailed
	FileNum_OpenOUTPUT((outTIFfileName), outFileNum)
	FileNum_Close(outFileNum)
	FileNum_OpenBINARY((outTIFfileName), outFileNum)
	On Error GoTo 0

	'add tiff header to beginning of output file
	retValue = (TIFwrite_AddFileHeader((outTIFfileName), (False), (0), ( outFileNum)))
   
	'extract all pages from input file and add them to the output file
	For fileNum = 0 To (CInt(inpTIFfileCount) - 1)
		'get a page
		tempTIFfileName = (inpTIFfileNames(fileNum))
		retValue = (TIFread_GetImageOffsetArray((tempTIFfileName), tifOffsetArray, tifOffsetCount, (0), ( - 1)))
		If retValue = False Then GoTo processFailed
       
		'open input file
		On Error GoTo processFailed
		FileNum_OpenBINARY((tempTIFfileName), inpFileNum)
		inpFileSize = FileNum_GetFileSize(inpFileNum)
		On Error GoTo 0
       
		inpTIFimageOffset = 1
		retValue = (TIFfile_GetFileInfo((tempTIFfileName), tifReverseBytes, ((CLng(0))), ((CLng(0))), (inpFileNum)))
		If retValue = False Then GoTo processFailed
		For fieNum = 0 To tifOffsetCount - 1
			'get image directory list
			inpTIFimageOffset = (tifOffsetArray(fieNum))
			retValue = (TIFfile_ReadImageDir( (tempTIFfileName), (inpTIFimageOffset), inpTIFfieldCount, ((CLng(0))), (tifReverseBytes), (inpFileNum)))
			inpTIFimageOffset = inpTIFimageOffset + 2
           
			'add image directory to output file
			retValue = (TIFwrite_BeginImageDir((outTIFfileName), (inpTIFfieldCount), (False), (outFileNum)))
			For inpTIFimageLoopNum = 0 To (CInt(inpTIFfieldCount) - 1)
				retValue = (TIFfile_ReadField( (tempTIFfileName), inpTIFimageOffset, inpTIFfieldTag, inpTIFfieldType, inpTIFvalueCount, inpTIFfieldValue, (tifReverseBytes), (inpFileNum)))
				inpTIFimageOffset = inpTIFimageOffset + 12
			Next inpTIFimageLoopNum
           
			'add image end-of-directory tag to the output file
			retValue = (TIFwrite_EndImageDir( (outTIFfileName), (tifLastNextImageDirOffset + 12), (False), (outFileNum)))
		Next fieNum
       
		'close input file
		FileNum_Close(inpFileNum)
	Next fileNum
    
	'close output file
	FileNum_Close(outFileNum)
	TIFwrite_CombineTIFfiles = True
	Exit Function
   
processFailed: 
	FileNum_Close(outFileNum)
	FileNum_Close(inpFileNum)
End Function

''' <summary>
''' Appends the 4-byte next-directory offset that closes a directory; 0 marks the last one.
''' </summary>
Private Function TIFwrite_EndImageDir(
		ByVal tifFileName As String,
		ByVal tifNextImageDirOffset As Long,
		ByVal tifReverseBytes As Boolean,
		Optional ByVal openFileNumber As Long = - 1) As Boolean

Dim tempFileNum As Long
Dim tempStr As String
Dim outOfs As Long
Dim maxOfs As Long
		
	If (openFileNumber < 1) Then
		FileNum_OpenBINARY((tifFileName), tempFileNum)
	Else
		tempFileNum = openFileNumber
	End If
	
	outOfs = FileNum_GetFileSize(tempFileNum)    'begins at 0
	maxOfs = outOfs + 1
	
	'add next image directory offset at end of file
	tempStr = TIF_4CharsFromLONG(tifNextImageDirOffset, tifReverseBytes)
	FileNum_Binary_PutString((tempFileNum), ((CLng(maxOfs))), (tempStr))
	
	If (openFileNumber < 1) Then
		FileNum_Close(tempFileNum)
	End If
	
	TIFwrite_EndImageDir = True
End Function


''' <summary>
''' Appends to outStr in place and also returns it.
''' </summary>
Private Function TIF_BuildEndImageDirStr(
		ByRef outStr As String,
		ByVal tifNextImageDirOffset As Long,
		ByVal tifReverseBytes As Boolean) As String

	outStr = outStr & TIF_4CharsFromLONG(tifNextImageDirOffset, tifReverseBytes)

	Return outStr
End Function

''' <summary>
''' Writes a new file holding the header and the single directory of a one-strip Group 3 image.
''' StripOffsets points where the strip data is expected, and SBCpos returns the 1-based position of
''' the StripByteCounts value, written here as 0. Returns False only if the file cannot be opened.
''' </summary>
Public Function TIFwrite_AddHeader_Group3(
		ByVal tifFileName As String,
		ByVal imgWidth As Integer,
		ByVal imgHeight As Integer,
		ByVal imgDPIx As Integer,
		ByVal imgDPIy As Integer,
		ByVal imgBitDepth As Integer,
		ByRef SBCpos As Long,
		Optional ByVal imgCOMMENT As String = "",
		Optional ByVal EncodingIs2D As Boolean = False) As Boolean

Dim tifOpenFileNumber As Long
Dim imgFieldCount As Integer			'number of fields in image directory
Dim imgIsFullPage As Boolean			'True if top-level img, false if thumbnail
Dim imgIsBlackIsZero As Boolean		'0=white, 1=black (for 1-bit, or for grayscale array) (else false for WhiteIsZero)
Dim imgIsSubRange As Boolean			'True if sub-page range
Dim imgResolutionDataPos As Integer			'file position of the resolution data
Dim imgCompressionType As Integer	'compression type (3=CCITT Group3, 4=CCITT Group4)
Dim imgNumberInArray As Integer	'number of pages in array being output
Dim imgNumberInGroup As Integer        'number of pages in group being output
Dim tifHeaderOffset As Integer
Dim tifImageOffset As Integer
Dim imgDotsPerInchList() As Integer		'list of dots per inch for each imgDotsPerInchList entry
Dim imgDotsPerInchFactor() As Integer	'list of multipliers for each imgDotsPerInchList entry
Dim imgDataValue() As Integer
Dim tifReverseBytes As Boolean
Dim imgDataLocation As Integer
Dim imgFillOrder As Integer
Dim imgPageNumber() As Integer	'list of pageNumbers for each page in group
Dim imgOFDimage As Integer
Dim imgPageTotal As Integer
Dim imgOFDgroup As Integer
Dim imgPageCount As Integer
Dim imgCOMMENT_TIFFtag As Integer
Dim imgCOMMENT_minOFSET As Integer
Dim padLen As Integer

 'Prepare single-image section of TIF file
	On Error GoTo CleanUp
	FileNum_OpenOUTPUT((tifFileName), tifOpenFileNumber)
	FileNum_Close(tifOpenFileNumber)
	' Each write below appends at the current size, so every computed position assumes the binary
	' reopen starts from an empty file.
	FileNum_OpenBINARY((tifFileName), tifOpenFileNumber)
	' Only the open is routed to CleanUp; after On Error GoTo 0 a failure in a later write
	' propagates to the caller.
	On Error GoTo 0

	' Must match the AddField calls below: 16 fixed entries plus ImageDescription when a comment
	' is given.
	imgFieldCount = 16				'#fields in each image directory
	If (imgCOMMENT <> "") Then imgFieldCount = imgFieldCount + 1      'add field for "ImageDescription"
	imgIsFullPage = False				'page type = not full page
	imgIsBlackIsZero = False			'WhiteIsZero photometric interpretation
	imgIsSubRange = False         	'page is not a subrange
	imgResolutionDataPos = 9					'file position of the resolution data
	imgCompressionType = TIF_Compression_Group3

	' 1-based position 25 is just past the 8-byte header and the 16 bytes of resolution data; the
	' entry stores it as offset 24.
	imgCOMMENT_minOFSET = (9 + 16)

	'** one image, one strip

	'** Create list of multiplication factors associated with each dots-per-inch field.

	imgNumberInArray = 1
	imgNumberInGroup = 1

	ReDim imgDotsPerInchList(0)
	ReDim imgDotsPerInchFactor(0)
	imgDotsPerInchFactor(0) = 1
	tifHeaderOffset = 8                     'offset *To* 8-byte header

	' calculate offset for image data (header, resolution data, 16 fields, next-directory offset)
	tifImageOffset = 8 + 16 + 2 + (12 * 16) + 4
	' increment offset if comment is large
	If (Len(imgCOMMENT) > 0) Then
		' Without a comment the offset is 8 + 16 + 2 + 192 + 4 = 222. A comment adds its 12-byte
		' entry, plus its padded text, which the file header reserves whatever its length, then the
		' total is rounded up to a multiple of 4. Example: "Hello" gives padLen 6, padded to 8, and 222 + 12 + 8 = 242,
		' rounded to 244.
		padLen = (Len(imgCOMMENT) + 1)
		If (padLen) Mod 4 <> 0 Then
			padLen = padLen + (4 - (padLen) Mod 4)
		End If
		tifImageOffset = tifImageOffset + 12
		tifImageOffset = tifImageOffset + padLen
		If (tifImageOffset) Mod 4 <> 0 Then
			tifImageOffset = tifImageOffset + (4 - (tifImageOffset) Mod 4)
		End If
	End If

	' *image header
	Call TIFwrite_AddFileHeader(tifFileName, tifReverseBytes, tifHeaderOffset + 8 + padLen, tifOpenFileNumber)

	' *image directory
	Call TIFwrite_BeginImageDir(tifFileName, (imgFieldCount), (tifReverseBytes), (tifOpenFileNumber))

	' value types: 3=SHORT, 4=LONG, 5=RATIONAL
	ReDim imgDataValue(0)

	'** NEW SUBFILE TYPE (page of a multi-page image)
	imgDataValue(0) = 2
	' Entries follow in ascending tag order, 254 up to 297, as TIFF requires; new fields must keep
	' that order.
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_NewSubFileType), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** IMAGE WIDTH
	imgDataValue(0) = imgWidth
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ImageWidth), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** IMAGE HEIGHT
	imgDataValue(0) = imgHeight
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ImageHeight), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** IMAGE BIT DEPTH (BITMAP BPP)
	imgDataValue(0) = imgBitDepth
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_BitsPerSample), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for compression type
	imgDataValue(0) = imgCompressionType
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_Compression), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for photometric interpretation (WHITEISZERO)
	imgDataValue(0) = 0
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_PhotoInterpret), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for fill order (Most-Significant-bit first)
	imgDataValue(0) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_FillOrder), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' **Add field for "ImageDescription"
	If (Len(imgCOMMENT) > 0) Then
		imgCOMMENT_TIFFtag = TIF_FieldType_ImageDescription
		Call TIFwrite_AddField_String((tifFileName), (imgCOMMENT_TIFFtag), imgCOMMENT, imgCOMMENT_minOFSET,
		                              (tifReverseBytes), tifOpenFileNumber)

	End If

	' *Add field for StripOffset
	imgDataValue(0) = tifImageOffset
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_StripOffsets), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' *Add field for SamplesPerPixel
	imgDataValue(0) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_SamplesPerPixel), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** All data is stored in one strip....
	' *Add field for RowsPerStrip
	imgDataValue(0) = imgHeight
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_RowsPerStrip), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' *Add field for StripByteCounts (postponed until after data is written to file)
	SBCpos = FileNum_GetFileSize(tifOpenFileNumber) + 8 + 1
	' Placeholder byte count, meant to be overwritten at SBCpos.
	imgDataValue(0) = 0
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_StripByteCounts), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** DOTS-PER-INCH INFO (X AND Y DIR WITH DIVISOR)
	imgDotsPerInchList(0) = imgDPIx
	' Each rational is 8 bytes, numerator then denominator, here dpi over 1, e.g. 300 / 1; the X
	' and Y values get data positions 9 and 17.
	Call TIFwrite_AddField_Rational((tifFileName), (TIF_FieldType_XResolution), 5,
	                                imgDotsPerInchList,
	                                imgDotsPerInchFactor, imgResolutionDataPos, 1, tifReverseBytes, tifOpenFileNumber)

	imgDotsPerInchList(0) = imgDPIy
	Call TIFwrite_AddField_Rational((tifFileName), (TIF_FieldType_YResolution), 5,
	                                imgDotsPerInchList,
	                                imgDotsPerInchFactor, imgResolutionDataPos + 8, 1, tifReverseBytes, tifOpenFileNumber)

	If (EncodingIs2D = False) Then
		' T4Options bit 2 requests fill bits before each EOL; 5 also sets bit 0 for 2D coding.
		imgDataValue(0) = 4
	Else
		imgDataValue(0) = 5
	End If
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_T4Options), 4, imgDataValue, (0),
	                               1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for ResolutionUnit (2=inches)
	imgDataValue(0) = 2
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ResolutionUnit), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for PageNumber
	ReDim imgPageNumber(1)
	' Page 0 of 1 total; TIFF page numbers count from 0.
	imgPageNumber(0) = 0
	imgPageNumber(1) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_PageNumber), 3, imgPageNumber,
	                               (0), 2, tifReverseBytes, tifOpenFileNumber)

	'** End the image directory
	Call TIFwrite_EndImageDir(tifFileName, (0), (tifReverseBytes), (tifOpenFileNumber))

	FileNum_Close(tifOpenFileNumber)

	TIFwrite_AddHeader_Group3 = True
	Exit Function

CleanUp: 
	FileNum_Close(tifOpenFileNumber)
	TIFwrite_AddHeader_Group3 = False
	Exit Function

End Function
	

''' <summary>
''' Same layout as TIFwrite_AddHeader_Group3, with compression 4 and a T6Options entry in place of
''' T4Options.
''' </summary>
Public Function TIFwrite_AddHeader_Group4(
		ByVal tifFileName As String,
		ByVal imgWidth As Integer,
		ByVal imgHeight As Integer,
		ByVal imgDPIx As Integer,
		ByVal imgDPIy As Integer,
		ByVal imgBitDepth As Integer,
		ByRef SBCpos As Long,
		Optional ByVal imgCOMMENT As String = "") As Boolean

Dim tifOpenFileNumber As Long
Dim imgFieldCount As Integer			'number of fields in image directory
Dim imgIsFullPage As Boolean			'True if top-level img, false if thumbnail
Dim imgIsBlackIsZero As Boolean		'0=white, 1=black (for 1-bit, or for grayscale array) (else false for WhiteIsZero)
Dim imgIsSubRange As Boolean			'True if sub-page range
Dim imgResolutionDataPos As Integer			'file position of the resolution data
Dim imgCompressionType As Integer        'compression type (3=CCITT Group3, 4=CCITT Group4)
Dim imgNumberInArray As Integer	'number of pages in array being output
Dim imgNumberInGroup As Integer        'number of pages in group being output
Dim tifHeaderOffset As Integer
Dim tifImageOffset As Integer
Dim imgDotsPerInchList() As Integer		'list of dots per inch for each imgDotsPerInchList entry
Dim imgDotsPerInchFactor() As Integer	'list of multipliers for each imgDotsPerInchList entry
Dim imgDataValue() As Integer
Dim tifReverseBytes As Boolean
Dim imgDataLocation As Integer
Dim imgFillOrder As Integer
Dim imgPageNumber() As Integer	'list of pageNumbers for each page in group
Dim imgOFDimage As Integer
Dim imgPageTotal As Integer
Dim imgOFDgroup As Integer
Dim imgPageCount As Integer
Dim tempOFD As String
Dim imgCOMMENT_TIFFtag As Integer
Dim imgCOMMENT_minOFSET As Integer
Dim padLen As Integer
Dim imgFormat As Integer			'T6Options value

Dim retValue As Boolean

Dim blankStr As String = ""

' Prepare single-image section of TIF file
	On Error GoTo CleanUp
	FileNum_OpenOUTPUT((tifFileName), tifOpenFileNumber)
	FileNum_Close(tifOpenFileNumber)
	FileNum_OpenBINARY((tifFileName), tifOpenFileNumber)
	On Error GoTo 0

	imgFieldCount = 16				'#fields in each image directory
	If (imgCOMMENT <> "") Then imgFieldCount = imgFieldCount + 1      'add field for "ImageDescription"
	' T6Options value 2 sets bit 1, which allows uncompressed mode.
	imgFormat = 2					'T6Options value
	imgIsFullPage = False				'page type = not full page
	imgIsBlackIsZero = False			'WhiteIsZero photometric interpretation
	imgIsSubRange = False         	'page is not a subrange
	imgResolutionDataPos = 9					'file position of the resolution data
	imgCompressionType = TIF_Compression_Group4

	imgCOMMENT_minOFSET = (9 + 16)

	' ** one image, one strip

	' ** Create list of multiplication factors associated with each dots-per-inch field.

	imgNumberInArray = 1
	imgNumberInGroup = 1
   
	ReDim imgDotsPerInchList(0)
	ReDim imgDotsPerInchFactor(0)
	imgDotsPerInchFactor(0) = 1
	tifHeaderOffset = 8                     'offset *To* 8-byte header
   
	' calculate offset for image data (header, resolution data, 16 fields, next-directory offset)
	tifImageOffset = 8 + 16 + 2 + (12 * 16) + 4
	' increment offset if comment is large
	If (Len(imgCOMMENT) > 0) Then
		' Same arithmetic as the Group 3 writer; both must agree with the entries actually
		' written.
		padLen = (Len(imgCOMMENT) + 1)
		If (padLen) Mod 4 <> 0 Then
			padLen = padLen + (4 - (padLen) Mod 4)
		End If
		tifImageOffset = tifImageOffset + 12
		tifImageOffset = tifImageOffset + padLen
		If (tifImageOffset) Mod 4 <> 0 Then
			tifImageOffset = tifImageOffset + (4 - (tifImageOffset) Mod 4)
		End If
	End If

	'*image header
	Call TIFwrite_AddFileHeader(tifFileName, tifReverseBytes, tifHeaderOffset + 8 + padLen, tifOpenFileNumber)

	'*image directory
	Call TIFwrite_BeginImageDir(tifFileName, (imgFieldCount), (tifReverseBytes), (tifOpenFileNumber))

	' value types: 3=SHORT, 4=LONG, 5=RATIONAL
	ReDim imgDataValue(0)

	' ** NEW SUBFILE TYPE (page of a multi-page image)
	imgDataValue(0) = 2
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_NewSubFileType), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** IMAGE WIDTH
	imgDataValue(0) = imgWidth
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ImageWidth), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** IMAGE HEIGHT
	imgDataValue(0) = imgHeight
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ImageHeight), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** IMAGE BIT DEPTH (BITMAP BPP)
	imgDataValue(0) = imgBitDepth
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_BitsPerSample), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** Add field for compression type
	imgDataValue(0) = imgCompressionType
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_Compression), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** Add field for photometric interpretation (WHITEISZERO)
	imgDataValue(0) = 0
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_PhotoInterpret), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** Add field for fill order (Most-Significant-bit first)
	imgDataValue(0) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_FillOrder), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' **Add field for "ImageDescription"
	If (Len(imgCOMMENT) > 0) Then
		imgCOMMENT_TIFFtag = TIF_FieldType_ImageDescription
		Call TIFwrite_AddField_String((tifFileName), (imgCOMMENT_TIFFtag), imgCOMMENT, imgCOMMENT_minOFSET,
		                              (tifReverseBytes), tifOpenFileNumber)

	End If

	'*Add field for StripOffset
	imgDataValue(0) = tifImageOffset
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_StripOffsets), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'*Add field for SamplesPerPixel
	imgDataValue(0) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_SamplesPerPixel), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** All data is stored in one strip....
	'*Add field for RowsPerStrip
	imgDataValue(0) = imgHeight
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_RowsPerStrip), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'*Add field for StripByteCounts (postponed until after data is written to file)
	SBCpos = FileNum_GetFileSize(tifOpenFileNumber) + 8 + 1
	imgDataValue(0) = 0
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_StripByteCounts), 4, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	' ** DOTS-PER-INCH INFO (X AND Y DIR WITH DIVISOR)
	imgDotsPerInchList(0) = imgDPIx
	Call TIFwrite_AddField_Rational((tifFileName), (TIF_FieldType_XResolution), 5,
	                                imgDotsPerInchList,
	                                imgDotsPerInchFactor, imgResolutionDataPos, 1, tifReverseBytes, tifOpenFileNumber)

	imgDotsPerInchList(0) = imgDPIy
	Call TIFwrite_AddField_Rational((tifFileName), (TIF_FieldType_YResolution), 5,
	                                imgDotsPerInchList,
	                                imgDotsPerInchFactor, imgResolutionDataPos + 8, 1, tifReverseBytes, tifOpenFileNumber)

	imgDataValue(0) = imgFormat
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_T6Options), 4, imgDataValue, (0),
	                               1, tifReverseBytes, tifOpenFileNumber)

	' ** Add field for ResolutionUnit (2=inches)
	imgDataValue(0) = 2
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_ResolutionUnit), 3, imgDataValue,
	                               (0), 1, tifReverseBytes, tifOpenFileNumber)

	'** Add field for PageNumber
	ReDim imgPageNumber(1)
	imgPageNumber(0) = 0
	imgPageNumber(1) = 1
	Call TIFwrite_AddField_Integer((tifFileName), (TIF_FieldType_PageNumber), 3, imgPageNumber,
	                               (0), 2, tifReverseBytes, tifOpenFileNumber)

	'** End the image directory
	Call TIFwrite_EndImageDir(tifFileName, (0), (tifReverseBytes), (tifOpenFileNumber))

	FileNum_Close(tifOpenFileNumber)

	TIFwrite_AddHeader_Group4 = True
	Exit Function

CleanUp: 
	FileNum_Close(tifOpenFileNumber)
	TIFwrite_AddHeader_Group4 = False

	Exit Function

End Function
	
End Module
