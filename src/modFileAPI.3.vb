' Wraps file, stream, registry and drive operations behind small functions that mostly report
' failure as False, -1 or an empty string, while the offset and size helpers for file numbers and
' FileStreams raise a VB error with code vbObjectError + 513 instead. FileNum_GetCurrentOffset,
' FileNum_SetCurrentOffset and the public Stream_ put and get functions use 1-based offsets and
' subtract one before reaching the 0-based FileAPI_ calls or stream positions. Shell type names
' are fetched into a raw byte buffer sized by SHFILEINFO_UDTsize and decoded field by field.
' Wildcard deletion lists matches with Dir_GetFileArray and removes each with FileAPI_DeleteFile,
' and the associated program is found by trying several registry keys in a fixed order.
Option Strict On
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Runtime.InteropServices


Partial Module modFileAPI

#Region "File IO"

	''' <summary>
	''' Count reported by FileAPI_GetOpenFileCount and FileNum_GetOpenFileCount.
	''' </summary>
	Private FileAPI_OpenFileCount As Integer

	Private Const SHFILEINFO_UDTsize As Integer = 352  'hIcon = 1st Long (4 bytes), iIcon = 2nd, dwAttributes = 3rd, szDisplayName = 260 char string, szTypeName = 80 char string
	''' <summary>
	''' Twenty bytes, five 4-byte fields; UDT_InitOVERLAPPED sizes its buffer from this.
	''' </summary>
	Private Const OVERLAPPED_UDTsize As Integer = 4 * 5

	''' <summary>
	''' A failed assignment to Position is turned into a raised VB error, so the caller sees an
	''' exception rather than a False result.
	''' </summary>
	Public Function FileStream_SetCurrentOffset(theFileStream As System.IO.FileStream, newOffset As Long) As Boolean
		Try
			theFileStream.Position = newOffset
			Return True
		Catch ex As Exception
			Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset.  StreamName=" & theFileStream.Name)
			Return False
		End Try
	End Function

	''' <summary>
	''' File numbers below 1 are rejected with a raised error before FileAPI_GetFileSize is called.
	''' </summary>
	Public Function FileNum_GetFileSize(theFileNumber As Long) As Long

		Dim retValue As Long = -1

		If theFileNumber < 1 Then
			Err.Raise(vbObjectError + 513, , "Error in FileNum_GetFileSize.  FileNum=" & theFileNumber)
			Return -1
		End If

		retValue = FileAPI_GetFileSize(theFileNumber)

		Return retValue

	End Function

	''' <summary>
	''' Rounds the byte count up to a whole number of clusters, where a cluster is bytes per sector
	''' times sectors per cluster. For example, 512-byte sectors with 8 sectors per cluster give
	''' 4096; a 5000-byte file has remainder 904, so 3192 is added and 8192 is returned. If
	''' GetDiskFreeSpace leaves the counts at zero, clusterSize is 0 and the size comes back
	''' unchanged, as it does for exact multiples.
	''' </summary>
	Public Function FileAPI_GetFileSizeOnDisk(theFileSize As Long, driveLetter As String) As Long

		' Find out the size of a cluster
		driveLetter = UCase(Left(driveLetter, 1)) & ":\"

		Dim secPerCluster As Integer
		Dim bytesPerSector As Integer
		Dim freeClusters As Integer
		Dim totalClusters As Integer

		GetDiskFreeSpace(driveLetter, secPerCluster, bytesPerSector, freeClusters, totalClusters)
		Dim clusterSize As Integer = bytesPerSector * secPerCluster

		' Increase the file size to the number of clusters.

		If clusterSize > 0 AndAlso (theFileSize Mod clusterSize) <> 0 Then
			theFileSize += clusterSize - (theFileSize Mod clusterSize)
		End If

		Return theFileSize

	End Function


	''' <summary>
	''' The name gets a trailing NUL, and the buffer is grown to the full structure size before the
	''' shell call fills it. The value returned is the text decoded from the 80-byte type-name
	''' field, because retDispName is passed in the last, ByRef, position of UDT_GetSHFILEINFO_Info.
	''' </summary>
	Public Function FileAPI_GetFileType(theFileName As String) As String

		theFileName &= vbNullChar
		Dim udtBytes As Byte() = New Byte(0) {}
		UDT_InitSHFILEINFO(udtBytes)
		Dim Flags As Integer = &H410
		Dim hImg As IntPtr = SHGetFileInfo_NoUDT(theFileName, 0, udtBytes, SHFILEINFO_UDTsize, Flags)

		Dim retDispName As String = ""
		Dim retIcon As Integer = 0
		Dim retIconIdx As Integer = 0
		Dim retAttribs As Integer = 0
		UDT_GetSHFILEINFO_Info(udtBytes, retIcon, retIconIdx, retAttribs, "", retDispName)
		Return retDispName

	End Function

	''' <summary>
	''' Errors from reading Position are raised as a VB error carrying the stream's name.
	''' </summary>
	Public Function FileStream_GetCurrentOffset(theFileStream As System.IO.FileStream) As Long

		Dim RetValue As Long
		Try
			RetValue = theFileStream.Position
		Catch ex As Exception
			Err.Raise(vbObjectError + 513, , "Error in FileStream_GetCurrentOffset.  StreamName=" & theFileStream.Name)
			RetValue = -1
		End Try
		Return RetValue

	End Function

	''' <summary>
	''' FileAPI_GetCurrentOffset gives a 0-based position and one is added to make it 1-based. A
	''' file number below 1, or a result that is still negative after adding one, raises an error.
	''' </summary>
	Public Function FileNum_GetCurrentOffset(theFileNumber As Long) As Long

		Dim retValue As Long
		Dim fileOffset As Long = -1

		' 7/8/2005
		If theFileNumber > 0 Then
			fileOffset = FileAPI_GetCurrentOffset(theFileNumber)
			fileOffset += 1
		End If
		retValue = fileOffset

		If theFileNumber < 1 Or fileOffset < 0 Then
			Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset.  FileNum=" & theFileNumber)
		End If

		Return retValue

	End Function


	''' <summary>
	''' The 1-based offset is reduced by one before FileAPI_SetFileOffset, so offset 1 seeks to byte
	''' 0. A False result from that call is raised as an error.
	''' </summary>
	Public Function FileNum_SetCurrentOffset(theFileNumber As Long, newOffset As Long) As Boolean

		Dim retValue As Boolean
		Dim retBoolean As Boolean = False
		newOffset -= 1

		retBoolean = FileAPI_SetFileOffset(theFileNumber, newOffset)

		retValue = retBoolean

		If retBoolean = False Then
			Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset.  FileNum=" & theFileNumber)
		End If

		Return retValue

	End Function

	Public Function FileAPI_GetOpenFileCount() As Integer
		Return FileAPI_OpenFileCount
	End Function

	Public Function FileNum_GetOpenFileCount() As Integer
		Return FileAPI_GetOpenFileCount()
	End Function


	''' <summary>
	''' Returns True at once when the file is already absent. Exceptions from the existence check
	''' and the delete are swallowed, and the result is simply whether the file is gone afterwards.
	''' </summary>
	Public Function FileAPI_DeleteFile(theFileName As String) As Boolean
		Try
			If IO.File.Exists(theFileName) = False Then Return True
		Catch ex As Exception
		End Try

		Try
			IO.File.Delete(theFileName)
		Catch ex As Exception
		End Try

		Return Not IO.File.Exists(theFileName)
	End Function

	''' <summary>
	''' Picks the largest binary unit the size fits under, then sets the number of decimals by
	''' magnitude: two below 10, one below 100, none above. For example, 1536 bytes is 1.5 KB and
	''' gives "1.50 KB", while 150000 bytes is about 146.48 KB and gives "146 KB". Sizes under 1024
	''' are formatted straight away as whole bytes, which is why the second block runs only when
	''' stringFileSize is still empty.
	''' </summary>
	Public Function FileAPI_GetFileSizeString(theFileSize As Long) As String

		Dim stringFileSize As String = ""
		Dim tmpFileSize As Double = 0
		Dim tmpStr As String = ""

		If theFileSize < 1024 Then
			' Bytes....
			tmpFileSize = theFileSize
			tmpStr = " bytes"
			stringFileSize = Format(tmpFileSize, "###,##0") & " bytes"
		ElseIf theFileSize < 1048576 Then
			' Kilobytes....
			' 1048576 = 1024 * 1024
			tmpFileSize = theFileSize / 1024
			tmpStr = " KB"
		ElseIf theFileSize < 1073741824 Then
			' MegaBytes....
			' 1073741824 = 1024 * 1024 * 1024
			tmpFileSize = theFileSize / 1048576
			tmpStr = " MB"
		ElseIf theFileSize < 1099511627776 Then
			' GigaBytes....
			' 1099511627776 = 1024 * 1024 * 1024 * 1024
			tmpFileSize = theFileSize / 1073741824
			tmpStr = " GB"
		ElseIf theFileSize < 1125899906842624 Then
			' TeraBytes....
			' 1125899906842624 = 1024 * 1024 * 1024 * 1024 * 1024
			tmpFileSize = theFileSize / 1099511627776
			tmpStr = " TB"
		End If

		If stringFileSize = "" Then
			If tmpFileSize < 10 Then
				stringFileSize = Format(tmpFileSize, "###,##0.00") & tmpStr
			ElseIf tmpFileSize < 100 Then
				stringFileSize = Format(tmpFileSize, "###,##0.0") & tmpStr
			Else
				stringFileSize = Format(tmpFileSize, "###,##0") & tmpStr
			End If
		End If

		Return stringFileSize

	End Function

	''' <summary>
	''' ByRef is needed because ReDim replaces the caller's array with a new zero-filled one of
	''' SHFILEINFO_UDTsize bytes.
	''' </summary>
	Private Sub UDT_InitSHFILEINFO(ByRef udtBytes As Byte())
		ReDim udtBytes(SHFILEINFO_UDTsize - 1)
	End Sub

	''' <summary>
	''' The first three 4-byte fields are decoded with FileAPI_4BytesToLONG. The two strings are
	''' read one byte at a time: a 260-byte field starting at offset SECURITY_ATTRIBUTES_UDTsize,
	''' then the 80 bytes after it. Each read stops at the first zero byte, and Chr maps every byte
	''' to one character.
	''' </summary>
	Private Sub UDT_GetSHFILEINFO_Info(ByRef udtBytes As Byte(),
	ByRef hIcon As Integer, ByRef idxIcon As Integer, ByRef fAttribs As Integer, retDispName As String, ByRef retDispType As String)
		hIcon = FileAPI_4BytesToLONG(udtBytes(0), udtBytes(1), udtBytes(2), udtBytes(3), 0, False)
		idxIcon = FileAPI_4BytesToLONG(udtBytes(4), udtBytes(5), udtBytes(6), udtBytes(7), 0, False)
		fAttribs = FileAPI_4BytesToLONG(udtBytes(8), udtBytes(9), udtBytes(10), udtBytes(11), 0, False)

		Dim i As Integer
		Dim tmp As String = ""

		For i = SECURITY_ATTRIBUTES_UDTsize To SECURITY_ATTRIBUTES_UDTsize + 260 - 1
			If udtBytes(i) = 0 Then Exit For
			tmp &= Chr(udtBytes(i))
		Next
		retDispName = tmp

		tmp = ""
		For i = SECURITY_ATTRIBUTES_UDTsize + 260 To SECURITY_ATTRIBUTES_UDTsize + 260 + 79
			If udtBytes(i) = 0 Then Exit For
			tmp &= Chr(udtBytes(i))
		Next
		retDispType = tmp

	End Sub

	''' <summary>
	''' A negative offset means the current position, converted to 1-based first so the shared
	''' decrement works; position 10 becomes 11 and then 10 again. Offset 0 ends up at -1 and
	''' returns False without writing. The string is encoded with the platform's default encoding,
	''' and Capacity is grown by the byte count when the write would pass it.
	''' </summary>
	Public Function Stream_Binary_PutString(ByRef theStream As System.IO.MemoryStream, fileOffset As Long, theString As String) As Boolean

		If fileOffset < 0 Then
			fileOffset = theStream.Position + 1
		End If
		fileOffset -= 1

		Dim bytArr As Byte()

		bytArr = System.Text.Encoding.Default.GetBytes(theString)

		If fileOffset > -1 Then
			If bytArr.Length + fileOffset > theStream.Capacity Then
				theStream.Capacity += bytArr.Length
			End If
			theStream.Position = fileOffset
			theStream.Write(bytArr, 0, bytArr.Length)
			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Uses the same 1-based offset convention as Stream_Binary_PutString, then reads up to the
	''' next vbCrLf. Passing -1 as the length makes the reader scan to the end of the stream.
	''' </summary>
	Public Function Stream_Input_GetLineString(ByRef theStream As System.IO.MemoryStream, fileOffset As Long, ByRef retString As String) As Boolean

		If fileOffset < 0 Then
			fileOffset = theStream.Position + 1
		End If

		Dim retBoolean As Boolean = False
		fileOffset -= 1

		If fileOffset > -1 Then
			retBoolean = Stream_ReadLineFromBinaryFile(theStream, fileOffset, -1, vbCrLf, retString)
		End If

		Return retBoolean

	End Function

	''' <summary>
	''' Reads 4000-byte blocks from inpFoffset, decodes each, and looks for EOLstring. An EOL at
	''' position 1 means an empty line. When a block has no EOL and is not the last, EOLlen - 1
	''' trailing characters are held back and the pointer advances by blockSize - EOLlen + 1. With
	''' vbCrLf that is 3999, so a pair split across two blocks is found in the next block. The
	''' function always returns True.
	''' </summary>
	Private Function Stream_ReadLineFromBinaryFile(ByRef theStream As System.IO.MemoryStream,
  inpFoffset As Long, inpFLen As Long, EOLstring As String, ByRef retLineStr As String) As Boolean

		retLineStr = ""
		Dim retValue As Boolean = True
		Dim tmpFilePtr As Long
		Dim EOLlen As Integer = Len(EOLstring)
		Dim workBuf As Byte()
		Dim tmpPtr As Integer
		Dim tmpStr As String = ""

		Dim blockSize As Integer = 4000
		ReDim workBuf(0)

		If inpFoffset < 0 Then
			inpFoffset = theStream.Position
		End If
		If inpFLen < 1 Then
			inpFLen = theStream.Length
		End If

		tmpFilePtr = inpFoffset
		' Once the pointer reaches the length, blockSize drops to 0, the empty read finds no EOL,
		' and the end-of-data branch exits.
		Do While tmpFilePtr <= inpFLen
			' The last block is shortened to what remains of the data.
			If blockSize > inpFLen - tmpFilePtr Then
				blockSize = CInt(inpFLen - tmpFilePtr)
			End If

			ReDim workBuf(blockSize - 1)
			theStream.Position = tmpFilePtr
			theStream.Read(workBuf, 0, workBuf.Length)
			tmpStr = System.Text.Encoding.Default.GetString(workBuf)
			tmpPtr = InStr(1, tmpStr, EOLstring, CompareMethod.Binary)
			If tmpPtr > 1 Then
				' Found a Line-Feed!
				retLineStr = retLineStr & Left(tmpStr, tmpPtr - 1)
				Exit Do
			ElseIf tmpPtr = 1 Then
				' Found the EOL at the beginning of the string!
				retLineStr = retLineStr
				Exit Do
			Else
				If tmpFilePtr + blockSize >= inpFLen Then
					retLineStr = retLineStr & tmpStr
					Exit Do
				End If
				retLineStr = retLineStr & Left(tmpStr, blockSize - EOLlen + 1)
				tmpFilePtr += blockSize - EOLlen + 1
			End If

		Loop
		' Leaves the stream just past the line and its EOL. Len counts characters, so this equals
		' the byte position only while each byte decoded to one character.
		theStream.Position = inpFoffset + Len(retLineStr) + EOLlen

		Return retValue

	End Function


	Private Sub UDT_InitOVERLAPPED(ByRef udtBytes As Byte())
		ReDim udtBytes(OVERLAPPED_UDTsize - 1)
	End Sub


	''' <summary>
	''' Files of different lengths return False without being read, and two empty files return True.
	''' Otherwise both are read in 128000-byte chunks, with the final chunk's buffers shrunk to what
	''' remains, and the first differing byte ends the comparison. If the first file cannot be
	''' opened, the exception reaches the caller. If the second fails, Finally disposes the first,
	''' and disposing an already closed FileStream again has no effect.
	''' </summary>
	Public Function File_CompareWithFile(inpFileName1 As String, inpFileName2 As String) As Boolean

		Dim retValue As Boolean = True
		Dim fsr1 As New FileStream(inpFileName1, FileMode.Open, FileAccess.Read)
		Dim fsr2 As FileStream = Nothing
		Try
		fsr2 = New FileStream(inpFileName2, FileMode.Open, FileAccess.Read)

		Dim bufferSize As Integer = 128000
		Dim arr1 As Byte() = New Byte(bufferSize - 1) {}
		Dim arr2 As Byte() = New Byte(bufferSize - 1) {}
		Dim tmpPos As Long = 0

		If fsr1.Length <> fsr2.Length Then
			fsr1.Close()
			fsr1.Dispose()
			fsr2.Close()
			fsr2.Dispose()
			Return False
		End If

		Dim divCount As Integer = 0
		Do While fsr1.Position < fsr1.Length
			divCount += 1
			If divCount > 1000 Then
				divCount = 0
			End If

			If fsr1.Position + bufferSize >= fsr1.Length Then
				' don't add the full bufferSize to the current offset, because it'll go past the EOF
				bufferSize = CInt(fsr1.Length - fsr1.Position)
				arr1 = New Byte(bufferSize - 1) {}
				arr2 = New Byte(bufferSize - 1) {}
			End If

			fsr1.Read(arr1, 0, bufferSize)
			fsr2.Read(arr2, 0, bufferSize)

			For i As Integer = 0 To bufferSize - 1

				If arr1(i) <> arr2(i) Then
					retValue = False
					Exit Do
				End If

			Next
		Loop

		fsr1.Close()
		fsr1.Dispose()
		fsr2.Close()
		fsr2.Dispose()

		Return retValue

		Finally
			fsr1.Dispose()
			If fsr2 IsNot Nothing Then fsr2.Dispose()
		End Try

	End Function

	''' <summary>
	''' Formats the UTC last-write time as month-day-year with two-digit month and day; month 3, day
	''' 7 give "03-07-" followed by the year. Any exception yields "".
	''' </summary>
	Public Function File_GetDateModified(theFileName As String) As String
		Dim retValue As String = ""
		Try
			Dim theFileInfo As New IO.FileInfo(theFileName)
			Dim dateLastMod As DateTime = theFileInfo.LastWriteTimeUtc
			retValue = Format(dateLastMod.Month, "00") & "-" & Format(dateLastMod.Day, "00") & "-" & dateLastMod.Year
		Catch ex As Exception
		End Try
		Return retValue
	End Function

	''' <summary>
	''' Gives the UTC last-write time as two-digit hours, minutes and seconds in 24-hour form, or ""
	''' on any exception.
	''' </summary>
	Public Function File_GetTimeModified(theFileName As String) As String
		Dim retValue As String = ""
		Try
			Dim theFileInfo As New IO.FileInfo(theFileName)
			Dim dateLastMod As DateTime = theFileInfo.LastWriteTimeUtc
			retValue = Format(dateLastMod.Hour, "00") & ":" & Format(dateLastMod.Minute, "00") & ":" & Format(dateLastMod.Second, "00")
		Catch ex As Exception
		End Try
		Return retValue
	End Function

	''' <summary>
	''' FileInfo.Length throws for a missing file, so that case and any other exception return -1.
	''' </summary>
	Public Function File_GetSize(theFileName As String) As Long

		' Get the file size.
		Try
			Dim theFileInfo As New IO.FileInfo(theFileName)
			Return theFileInfo.Length
		Catch ex As Exception
		End Try
		Return -1

	End Function

	''' <summary>
	''' Each output is set by masking one FileAttributes bit. On an exception the function returns
	''' False, and outputs not yet assigned keep the caller's values.
	''' </summary>
	Public Function File_GetAttributes(theFileName As String, ByRef attrArchive As Boolean, ByRef attrReadOnly As Boolean, ByRef attrSystem As Boolean, ByRef attrHidden As Boolean, ByRef attrDirectory As Boolean) As Boolean

		Try
			Dim theFileInfo As New IO.FileInfo(theFileName)
			Dim combinedAttributes As IO.FileAttributes = theFileInfo.Attributes
			attrArchive = CBool((combinedAttributes And IO.FileAttributes.Archive) = IO.FileAttributes.Archive)
			attrReadOnly = CBool((combinedAttributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly)
			attrHidden = CBool((combinedAttributes And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden)
			attrSystem = CBool((combinedAttributes And IO.FileAttributes.System) = IO.FileAttributes.System)
			attrDirectory = CBool((combinedAttributes And IO.FileAttributes.Directory) = IO.FileAttributes.Directory)
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function
	''' <summary>
	''' Returns FileInfo.FullName, the absolute form of the path, for an existing file, and ""
	''' otherwise.
	''' </summary>
	Public Function File_GetLongFileName(theFileName As String) As String

		Dim retValue As String
		If File.Exists(theFileName) = True Then
			Dim tmpFi As New IO.FileInfo(theFileName)
			retValue = tmpFi.FullName
			tmpFi = Nothing

		Else
			retValue = ""

		End If

		Return retValue

	End Function

	''' <summary>
	''' Reduces a registry command line to an executable path. For "\"C:\Apps\x.exe\" \"%1\"",
	''' removing %1 and trimming leaves a leading quote, and the text up to the next quote gives
	''' C:\Apps\x.exe. Anything from the first "/" after position 1 is also cut, so "C:\Apps\x.exe
	''' /open" becomes C:\Apps\x.exe.
	''' </summary>
	Private Function File_GetAssociatedProgram_CleanFileName(theFileName As String) As String
		theFileName = Trim(Replace(theFileName, "%1", ""))
		Dim startPtr As Integer
		If theFileName.StartsWith("""") = True Then
			startPtr = InStr(2, theFileName, """")
			If startPtr > 0 Then
				theFileName = Trim(Mid(theFileName, 2, startPtr - 2))
			End If
		End If
		startPtr = InStr(1, theFileName, "/")
		If startPtr > 1 Then
			theFileName = Left(theFileName, startPtr - 1)
		End If
		theFileName = Trim(theFileName)
		Return theFileName
	End Function

	''' <summary>
	''' The extension is taken from the last dot after the last backslash and keeps its dot; a name
	''' with no dot returns "". Four registry sources are tried in order, and a candidate is kept
	''' only if its cleaned path exists as a file. A failed candidate sets actionProgram to Nothing,
	''' and if no key was found at all it stays "", so callers can get either value when no program
	''' is found.
	''' </summary>
	Public Function File_GetAssociatedProgram(theFileName As String) As String
		Dim originalFileName As String = theFileName
		Dim fileExt As String = ""

		' Get the file extension.
		Dim tmpPtr As Integer = InStrRev(theFileName, "\")
		theFileName = Mid(theFileName, tmpPtr + 1)

		tmpPtr = InStrRev(theFileName, ".")
		If tmpPtr < 1 Then Return ""
		fileExt = Mid(theFileName, tmpPtr)

		Dim retValue As String = ""
		Dim extClass As String = ""
		Dim regOb As Object = Nothing
		Dim regName As String = ""
		Dim actionProgram As String = ""

		' First check this registry key.
		' HKEY_CURRENT_USER\Software\Classes\txt_auto_file\shell\open\command

		' Second, check if there is a user-level action for the specific file.
		' HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.txt

		regOb = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\" & Mid(fileExt, 2) & "_auto_file\shell\open\command", "", "")
		' Registry.GetValue returns Nothing when the key is missing. When the key exists without
		' the value, it returns the "" default, which File.Exists rejects.
		If IsNothing(regOb) = False Then
			actionProgram = regOb.ToString
			actionProgram = File_GetAssociatedProgram_CleanFileName(actionProgram)
			If File.Exists(actionProgram) = False Then
				regOb = Nothing
				actionProgram = Nothing
			End If
		End If

		' The per-user FileExts Application value is read only when no candidate has survived so far.
		If IsNothing(regOb) = True Then
			regOb = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & fileExt, "Application", "")
			If IsNothing(regOb) = False Then
				actionProgram = regOb.ToString
				actionProgram = File_GetAssociatedProgram_CleanFileName(actionProgram)
				If File.Exists(actionProgram) = False Then
					regOb = Nothing
					actionProgram = Nothing
				End If
			End If
		End If

		If IsNothing(regOb) = True Then
			regOb = Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & Mid(fileExt, 2) & "_auto_file\shell\open\command", "", "")
			If IsNothing(regOb) = False Then
				actionProgram = regOb.ToString
				actionProgram = File_GetAssociatedProgram_CleanFileName(actionProgram)
				If File.Exists(actionProgram) = False Then
					regOb = Nothing
					actionProgram = Nothing
				End If
			End If
		End If

		' Last resort: the extension's default value under HKEY_CLASSES_ROOT names a class, and
		' that class's shell\open\command is read and cleaned.
		If IsNothing(regOb) = True Then
			regOb = Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & fileExt, "", "")
			If IsNothing(regOb) = False Then
				extClass = regOb.ToString
				regOb = Nothing
				regOb = Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & extClass & "\shell\open\command", "", "")
				If IsNothing(regOb) = False Then
					' Command = "L:\Program Files\WinRAR\WinRAR.exe" "%1"
					actionProgram = regOb.ToString
					actionProgram = File_GetAssociatedProgram_CleanFileName(actionProgram)
					If File.Exists(actionProgram) = False Then
						regOb = Nothing
						actionProgram = Nothing
					End If
				End If
			End If
		End If

		retValue = actionProgram

		Return actionProgram

	End Function

	''' <summary>
	''' Only sets bits. A False argument leaves that attribute as it already was rather than
	''' clearing it.
	''' </summary>
	Public Function File_SetAttributes(theFileName As String, attrArchive As Boolean, attrReadOnly As Boolean, attrSystem As Boolean, attrHidden As Boolean) As Boolean

		Try
			Dim theFileInfo As New IO.FileInfo(theFileName)
			Dim attr As IO.FileAttributes = theFileInfo.Attributes
			If attrArchive = True Then
				attr = attr Or IO.FileAttributes.Archive
			End If
			If attrReadOnly = True Then
				attr = attr Or IO.FileAttributes.ReadOnly
			End If
			If attrHidden = True Then
				attr = attr Or IO.FileAttributes.Hidden
			End If
			If attrSystem = True Then
				attr = attr Or IO.FileAttributes.System
			End If
			theFileInfo.Attributes = attr
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Returns -1 for an empty directory name, and an empty pattern becomes "*.*". The pattern may
	''' hold several masks separated by ";", each trimmed and searched in turn. Bare file names, not
	''' paths, are passed to StringArraySorted_AddItem. The value returned is whatever fileCount
	''' holds after those calls, except that an exception from any GetFiles call returns 0.
	''' </summary>
	Public Function Dir_GetFileArray(theDirName As String, searchPattern As String, ByRef retFileNameArray As String(),
  Optional attribArchive As Boolean = True, Optional attribHidden As Boolean = True, Optional attribReadOnly As Boolean = True,
  Optional attribSystem As Boolean = True) As Integer

		ReDim retFileNameArray(0)
		Dim fileCount As Integer = 0

		If Len(theDirName) = 0 Then
			Return -1
		End If
		If Len(searchPattern) = 0 Then
			searchPattern = "*.*"
		End If
		If Right(theDirName, 1) <> "\" Then
			theDirName &= "\"
		End If


		Dim i As Integer
		' # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # #
		' Check each pattern that is separated by a semi-colon.
		' # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # # #
		Dim searchPatArray As String() = Split(searchPattern, ";")
		Dim j As Integer = 0
		Dim tmpDirInfo As IO.DirectoryInfo
		Dim tmpFileInfoArr As IO.FileInfo() = New IO.FileInfo(0) {}
		For j = 0 To searchPatArray.Length - 1
			searchPatArray(j) = Trim(searchPatArray(j))
			Try
				tmpDirInfo = New IO.DirectoryInfo(theDirName)
				tmpFileInfoArr = tmpDirInfo.GetFiles(searchPatArray(j))
			Catch ex As Exception
				Return 0
			End Try
			For i = 0 To tmpFileInfoArr.Length - 1
				StringArraySorted_AddItem(retFileNameArray, fileCount, tmpFileInfoArr(i).Name, False)
			Next

		Next
		Return fileCount


	End Function

	''' <summary>
	''' Moves the file to the Recycle Bin, showing only error dialogs. A user cancel raises nothing,
	''' so it still returns True, and any exception returns False.
	''' </summary>
	Public Function File_Recycle(theFileName As String) As Boolean
		Try
			My.Computer.FileSystem.DeleteFile(theFileName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Tries every name even after a failure, and returns True only if each delete succeeded.
	''' </summary>
	Public Function File_Delete(theFileNames As IEnumerable(Of String)) As Boolean
		'  4/15/2023
		' Delete the files.
		Dim retValue As Boolean = True
		For Each tmpFileNameX As String In theFileNames
			Dim success As Boolean = File_Delete(tmpFileNameX)
			If success = False Then
				retValue = False
			End If
		Next
		Return retValue
	End Function

	''' <summary>
	''' A name without "*" is deleted directly, and an absent file counts as success. If that path
	''' throws, the name falls through to the wildcard path below. For "C:\Temp\*.log" the parent is
	''' "C:\Temp" and the pattern is "*.log". Each match is removed with FileAPI_DeleteFile, and
	''' after each success the loop sleeps in 300 ms steps until the file no longer exists. A name
	''' with no backslash returns False.
	''' </summary>
	Public Function File_Delete(theFileName As String) As Boolean

		' 4/15/2023 
		' Delete the file.
		' It sleeps for several ms to give the OS a chance to delete the file.

		If InStr(1, theFileName, "*") = 0 Then
			Try
				If IO.File.Exists(theFileName) = True Then
					IO.File.Delete(theFileName)
					Return Not IO.File.Exists(theFileName)
				Else
					Return True
				End If
			Catch ex As Exception
			End Try
		End If

		Dim theParentDirName As String
		Dim theShortFileName As String
		Dim tmpPtr As Integer

		tmpPtr = InStrRev(theFileName, "\")
		If tmpPtr = 0 Then Return False

		theParentDirName = Left(theFileName, tmpPtr - 1)
		theShortFileName = Mid(theFileName, tmpPtr + 1)

		Dim targetFileNameArray As String() = New String(0) {}
		Dim targetFileNameArrayCount As Integer = Dir_GetFileArray(theParentDirName, theShortFileName, targetFileNameArray)

		Dim retSuccess As Boolean = True
		Dim fileDeleteSuccess As Boolean
		For i As Integer = 0 To targetFileNameArrayCount - 1
			fileDeleteSuccess = FileAPI_DeleteFile(theParentDirName & "\" & targetFileNameArray(i))
			If fileDeleteSuccess = False Then
				retSuccess = False
			Else
				Do
					Thread.Sleep(300)
				Loop While System.IO.File.Exists(theParentDirName & "\" & targetFileNameArray(i))
			End If
		Next

		Return retSuccess

	End Function

	''' <summary>
	''' Uses the same test as FileNum_GetCurrentOffset but returns a Boolean instead of raising. The
	''' number counts as open unless it is below 1 or the offset from FileAPI_GetCurrentOffset plus
	''' one is negative.
	''' </summary>
	Public Function FileNum_IsFileNumOpen(theFileNumber As Integer) As Boolean

		Dim fileOffset As Long = -1

		' 7/8/2005
		If theFileNumber > 0 Then
			fileOffset = FileAPI_GetCurrentOffset(theFileNumber)
			fileOffset += 1
		End If

		If theFileNumber < 1 Or fileOffset < 0 Then
			Return False
		Else
			Return True
		End If

	End Function

	''' <summary>
	''' Collects the single letters of CD-ROM and removable drives. The array is first sized one
	''' larger than the drive list, then trimmed to drvCount. With no matches it holds one empty
	''' element and drvCount is 0. A drive whose DriveInfo throws is skipped, and the function
	''' always returns True.
	''' </summary>
	Public Function Drives_GetAllRemovableDriveLetters(ByRef drvLetters As String(), ByRef drvCount As Integer) As Boolean

		Dim tmpDrvLettersCollection As String() = System.IO.Directory.GetLogicalDrives()
		ReDim drvLetters(tmpDrvLettersCollection.Length)
		drvCount = 0
		Dim tmpStr As String = ""

		For i As Integer = 0 To tmpDrvLettersCollection.Length - 1
			tmpStr = Left(tmpDrvLettersCollection(i), 1)
			Try
				Dim tmpDriveInfo As New DriveInfo(tmpStr)
				Select Case tmpDriveInfo.DriveType
					Case DriveType.CDRom
						drvLetters(drvCount) = tmpStr
						drvCount += 1
					Case DriveType.Fixed
					Case DriveType.Removable
						drvLetters(drvCount) = tmpStr
						drvCount += 1
					Case DriveType.Ram
					Case DriveType.Network
					Case DriveType.NoRootDirectory
					Case DriveType.Unknown
				End Select
			Catch ex As Exception
			End Try
		Next

		If drvCount > 0 Then
			ReDim Preserve drvLetters(drvCount - 1)
		Else
			ReDim drvLetters(0)
		End If

		Return True

	End Function


	''' <summary>
	''' Both outputs start at -1 and stay there if DriveInfo throws, for example when the drive is
	''' not ready. AvailableFreeSpace is the space available to the current user.
	''' </summary>
	Public Function Drive_GetSizeInfo(drvLetter As String, ByRef drvTotalBytes As Long, ByRef drvFreeBytes As Long) As Boolean

		' Try to get the hard drive size.
		drvTotalBytes = -1
		drvFreeBytes = -1

		Dim retValBln As Boolean = True
		Try
			Dim tmpDriveInfo As New DriveInfo(Left(drvLetter, 1))
			drvTotalBytes = tmpDriveInfo.TotalSize
			drvFreeBytes = tmpDriveInfo.AvailableFreeSpace
		Catch ex As Exception
			retValBln = False
		End Try

		Return retValBln

	End Function

	''' <summary>
	''' Works like Drives_GetAllRemovableDriveLetters, but only fixed drives are collected.
	''' </summary>
	Public Function Drives_GetAllFixedDriveLetters(ByRef drvLetters As String(), ByRef drvCount As Integer) As Boolean

		Dim tmpDrvLettersCollection As String() = System.IO.Directory.GetLogicalDrives()
		ReDim drvLetters(tmpDrvLettersCollection.Length)
		drvCount = 0
		Dim tmpStr As String = ""

		For i As Integer = 0 To tmpDrvLettersCollection.Length - 1
			tmpStr = Left(tmpDrvLettersCollection(i), 1)
			Try
				Dim tmpDriveInfo As New DriveInfo(tmpStr)
				Select Case tmpDriveInfo.DriveType
					Case DriveType.CDRom
					Case DriveType.Fixed
						drvLetters(drvCount) = tmpStr
						drvCount += 1
					Case DriveType.Removable
					Case DriveType.Ram
					Case DriveType.Network
					Case DriveType.NoRootDirectory
					Case DriveType.Unknown
				End Select
			Catch ex As Exception
			End Try
		Next

		If drvCount > 0 Then
			ReDim Preserve drvLetters(drvCount - 1)
		Else
			ReDim drvLetters(0)
		End If

		Return True

	End Function

#End Region


End Module
