Imports System.IO

Partial Module modFileAPI

   ''' <summary>
   ''' Size of SECURITY_ATTRIBUTES with 4-byte pointers: nLength, the descriptor pointer and
   ''' bInheritHandle, at 4 bytes each.
   ''' </summary>
   Private Const SECURITY_ATTRIBUTES_UDTsize As Integer = 12

   ''' <summary>
   ''' In-memory files, indexed by the number that FileMem_OpenFile hands out, as
   ''' FileNum_OpenBINARY_ReadOnly uses it.
   ''' </summary>
   Private FileAPI_MemFiles(FileAPI_MemCount - 1) As FileAPI_MemFile

   ''' <summary>
   ''' Code page 1252 maps every character to exactly one byte, so theByteCount from Len matches the
   ''' returned array's length. theString must not be Nothing: Len gives 0 for it, but GetBytes
   ''' throws.
   ''' </summary>
   Private Sub PVT_FileAPI_StringToByteArray(ByVal theString As String, ByRef theByteArray() As Byte,
                                              ByRef theByteCount As Integer)
      'NOTE theByteArray should be dimensioned when this is called

      theByteCount = Len(theString)
      ReDim theByteArray(theByteCount - 1)
      Dim win1252 As System.Text.Encoding =
         System.Text.Encoding.GetEncoding(1252) 'handles both Ascii and high-ascii chars
      theByteArray = win1252.GetBytes(theString)

   End Sub

   ''' <summary>
   ''' Builds a Win32 SECURITY_ATTRIBUTES block as raw bytes. It is all zero apart from nLength,
   ''' which Win32 requires to hold the structure size.
   ''' </summary>
   Private Sub UDT_InitSECURITY_ATTRIBUTES(ByRef udtBytes() As Byte)
      ReDim udtBytes(SECURITY_ATTRIBUTES_UDTsize - 1)
      ' Writing only the low byte of nLength is enough, because the value is below 256 and the
      ' layout is little-endian.
      udtBytes(0) = SECURITY_ATTRIBUTES_UDTsize
   End Sub

   '==============================================================
   'BINARY COMPATIBLE FILE FUNCTIONS

   Public Function FileNum_Binary_GetLineString(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByRef retString As String) As Boolean
      'Returns true if successful.  Reads line from file with number theFileNumber and current file offset fileOffset.  Places string into retString.
      'FileOffset IS 1-based, unlike VB6 Input() command
      'EOLstring is assumed to be the VBCrLf
      '** RTBtoRTF suggests that the end of line is denoted by ChrW$(0)

      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based

      ' File numbers start at 1. Number 0, or an offset still below 1 after the shift, leaves TF
      ' False.
      If theFileNumber > 0 And fileOffset > -1 Then
         TF = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, -1, ControlChars.CrLf, retString)
      End If

      ' Err.Raise throws, so these wrappers only ever return True and failure reaches the caller
      ' as an exception.
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return TF

   End Function

   Public Function FileNum_Input_GetLineString(ByVal theFileNumber As Long,
                                               ByVal fileOffset As Long,
                                               ByRef retString As String,
                                               Optional ByVal inpFileLen As Long = -1) As Boolean
      'Returns true if successful.  Reads line from file with number theFileNumber and current file offset fileOffset.  Places string into retString.
      'FileOffset IS 1-based, unlike VB6 Input() command
      'EOLstring is assumed to be the VBCrLf
      '** RTBtoRTF suggests that the end of line is denoted by ChrW$(0)

      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based

      If theFileNumber > 0 And fileOffset > -1 Then
         TF = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, inpFileLen, ControlChars.CrLf, retString)
      End If

      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return TF

   End Function

   ''' <summary>
   ''' Reads one line from a FileStream in blocks of up to 4000 bytes, decoding each block with
   ''' Encoding.Default. A negative inpFoffset means the current stream position, and an inpFLen
   ''' below 1 means the whole stream length.
   ''' </summary>
   Private Function FileStream_ReadLineFromBinaryFile(ByRef theFileStream As FileStream,
                                          ByVal inpFoffset As Long, ByVal inpFLen As Long,
                                          ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
      'inpFoffset and inpFlen are 0-based.
      'Returns true if successful.  Reads line starting with zero-based offset and stopping at first EOLstring found.  
      'retLineStr will not include the EOLstring.
      'Will stop reading at inpFoffset + inpFLen if no EOLstring is encountered
      'Assumes that EOLstring does not span two or more blocks
      'EOLstring is assumed to be the VBCrLf
      '** RTBtoRTF suggests that the end of line is denoted by ChrW$(0)

      retLineStr = ""
      If inpFoffset < 0 Then inpFoffset = FileStream_GetCurrentOffset(theFileStream)
      If inpFLen < 1 Then inpFLen = theFileStream.Length

      Dim EOLlen As Integer = Len(EOLstring)
      ' EOLfound is never set False, so the function returns True whether or not an EOL was found.
      Dim EOLfound As Boolean = True
      Dim posnOfEOLstring As Integer

      Dim idxOfBytes As Long = inpFoffset
      Dim bytes(0) As Byte
      Dim diskStr As String = ""
      Dim maxBytesToRead As Integer = 4000

      Do
         ' inpFLen is compared with the absolute position in idxOfBytes, not added to inpFoffset,
         ' so it acts as a stop position.
         If idxOfBytes > inpFLen Then Exit Do
         ' Shrinks the block to the bytes left in the stream; it is never grown back afterwards.
         If maxBytesToRead > (theFileStream.Length - idxOfBytes) Then maxBytesToRead = theFileStream.Length - idxOfBytes
         ReDim bytes(maxBytesToRead - 1)
         theFileStream.Position = idxOfBytes
         theFileStream.Read(bytes, 0, bytes.Length)
         diskStr = System.Text.Encoding.Default.GetString(bytes)
         posnOfEOLstring = InStr(1, diskStr, EOLstring, CompareMethod.Binary)

         If posnOfEOLstring > 1 Then
            retLineStr &= Left(diskStr, posnOfEOLstring - 1)
            Exit Do
         End If
         If posnOfEOLstring = 1 Then
            retLineStr &= ""
            Exit Do
         End If
         ' Without an EOL the next block starts EOLlen-1 bytes early, so an EOL split across two
         ' blocks is found whole in the next one. With CrLf, 3999 characters are kept and the read
         ' moves on by 3999.
         If idxOfBytes + maxBytesToRead >= theFileStream.Length Then
            retLineStr &= diskStr
            Exit Do
         End If
         retLineStr &= Left(diskStr, maxBytesToRead - EOLlen + 1)
         idxOfBytes += maxBytesToRead - EOLlen + 1

      Loop

      ' Leaves the stream just past the EOL, counting one byte per character. From offset 10, a
      ' line "ABC" ended by CrLf leaves Position at 15.
      theFileStream.Position = inpFoffset + Len(retLineStr) + EOLlen

      Return EOLfound

   End Function

   Public Function FileNum_ReadLineFromBinaryFile(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal inpFLen As Long,
                                     ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
      'fileOffset and inpFlen are 1-based.
      'Returns true if successful.  Reads line starting with offset and stopping at first EOLstring found.  retLineStr will not include the EOLstring.
      'Will stop reading at inpFoffset + inpFLen if no EOLstring is encountered
      'Assumes that EOLstring does not span two or more blocks
      'EOLstring is assumed to be the VBCrLf
      '** RTBtoRTF suggests that the end of line is denoted by ChrW$(0)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based

      ' fileOffset is shifted to 0-based, but unlike the other wrappers there is no current-offset
      ' substitution and no range check here. inpFLen is passed on as given.
      TF = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, inpFLen, EOLstring, retLineStr)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_ReadLineFromBinaryFile.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Binary_PutByte(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal outByte As Byte) As Boolean
      'Returns true if sucessful.  Writes outByte at File No. theFileNumber at the current file offset fileOffset.
      'FileOffset is 1-based
      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_PutByte(theFileNumber, fileOffset, outByte)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutByte.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Binary_GetByte(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByRef retByte As Byte) As Boolean
      'Returns true if successful.  Reads byte from file with number theFileNumber and current file offset fileOffset.  Places string into retString.
      'FileOffset IS 1-based, unlike VB6 Input() command
      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_GetByte(theFileNumber, fileOffset, retByte)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetByte.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Binary_GetINT32(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByRef retInteger As Integer) As Boolean
      'Returns true if successful.  Reads Long from file with number theFileNumber and current file offset fileOffset.  Places string into retString.
      'FileOffset IS 1-based, unlike VB6 Input() command
      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_GetINT32(theFileNumber, fileOffset, retInteger)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetINT32.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   ''' <summary>
   ''' Searches in 20000-byte blocks from the 1-based startPos and returns a 1-based position. An
   ''' empty strToFind matches at once, since InStr returns the start position for an empty search
   ''' string.
   ''' </summary>
   Public Function FileNum_FindString(ByVal theFileNumber As Long, ByVal strToFind As String, Optional ByVal startPos As Long = 1,
                                      Optional ByVal compareType As CompareMethod = CompareMethod.Binary) As Long
      'Returns 1-based position where the strToFind was found in file. -1 if not found

      Dim strLen As Integer = strToFind.Length
      Dim fSize As Long = FileNum_GetFileSize(theFileNumber)
      Dim curPos As Long = startPos
      Dim bytesToRead As Integer = 20000
      Dim maxBytes As Integer = bytesToRead
      Dim readBytes(bytesToRead - 1) As Byte
      Dim readStr As String = ""
      Dim strLoc As Integer = 0

      Do
         If curPos > fSize Then Exit Do
         ' maxBytes drops below bytesToRead only for the final short block, so the loop stops
         ' after searching it.
         If maxBytes < bytesToRead Then Exit Do

         If fSize - curPos + 1 < bytesToRead Then
            maxBytes = fSize - curPos + 1
            ReDim readBytes(maxBytes - 1)
         End If
         FileNum_Binary_GetBytes(theFileNumber, curPos, maxBytes, readBytes)
         ' The position arithmetic counts one character per byte of the block.
         readStr = ArrayB_GetString(readBytes, 0, readBytes.Length)
         strLoc = InStr(1, readStr, strToFind, compareType)
         ' InStr is 1-based, so a match at the first character of the block returns curPos itself.
         If strLoc > 0 Then Return curPos + strLoc - 1
         ' Blocks overlap by strLen-1 characters so that a match across a block boundary is still
         ' found. For a 5-character string the next block starts 19996 bytes later.
         curPos += readBytes.Length - (strLen - 1)
      Loop
      Return -1

   End Function

   Public Function FileNum_IsEOF(ByVal theFileNumber As Long) As Boolean
      If theFileNumber < 1 Then
         Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  FileNum=" & theFileNumber)
         Return False
      Else
         Return FileAPI_IsEOF(theFileNumber)
      End If
      'Check if at end of file.  Returns True if at EOF
   End Function

   Public Function FileStream_IsEOF(ByVal theFileStream As FileStream) As Boolean
      If IsNothing(theFileStream) Then
         Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  StreamName=")
         Return False
      Else
         ' A position past the end also counts as end of file.
         Return theFileStream.Position >= theFileStream.Length
      End If
      'Check if at end of file.  Returns True if at EOF
   End Function

   Public Function FileStream_SetFileSize(ByVal theFileStream As FileStream, ByVal fileLength As Long) As Boolean
      'Returns true if successfully completes the operation
      Dim TF As Boolean

      Try
         ' SetLength truncates or extends the stream; any failure is turned into an Err.Raise.
         theFileStream.SetLength(fileLength)
         TF = True
      Catch ex As Exception
         TF = False
         Err.Raise(vbObjectError + 513, "Error in FileNum_SetFileSize.  StreamName=" & theFileStream.Name & " NewSize=" & fileLength)
      End Try
      Return TF
   End Function

   ''' <summary>
   ''' GetInvalidFileNameChars includes the path separators and ':', so any name with a folder part
   ''' is reported invalid. A Nothing name returns False, since InStr returns 0 for it.
   ''' </summary>
   Public Function FileName_HasInvalidChars(ByVal inpFN As String) As Boolean
      'Checks if inpFN has any invalid path or file name characters
      'Returns true if invalid chars are detected -- otherwise returns FALSE
      Dim theLoc As Integer
      Dim i As Integer
      Dim invalidChars(0) As Char

      invalidChars = System.IO.Path.GetInvalidFileNameChars
      For i = 0 To invalidChars.Length - 1
         theLoc = InStr(1, inpFN, invalidChars(i), CompareMethod.Binary)
         If theLoc <> 0 Then Return True
      Next

      invalidChars = System.IO.Path.GetInvalidPathChars
      For i = 0 To invalidChars.Length - 1
         theLoc = InStr(1, inpFN, invalidChars(i), CompareMethod.Binary)
         If theLoc <> 0 Then Return True
      Next

      Return False

   End Function

   ''' <summary>
   ''' FileShare.ReadWrite lets others read and write the file meanwhile. On any exception False is
   ''' returned and retFileStream is left unchanged.
   ''' </summary>
   Public Function FileStream_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileStream As FileStream) As Boolean
      'opens a FileStream for reading only.  DOES NOT LOCK FILE
      'Returns the filestream in retFileStream.  Returns ture if successful.
      Dim ST As Boolean = False

      Try
         retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
         ST = True
      Catch ex As Exception
      End Try
      Return ST

   End Function
   ''' <summary>
   ''' No FileShare is given, so this constructor shares Read only: others may read the file but not
   ''' write it while this stream is open.
   ''' </summary>
   Public Function FileStream_OpenBINARY(ByVal theFileName As String, ByRef retFileStream As FileStream) As Boolean
      'opens a FileStream for reading and writing.  DOES NOT LOCK FILE
      Dim ST As Boolean = False

      Try
         retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.ReadWrite)
         ST = True
      Catch ex As Exception
      End Try
      Return ST

   End Function

   ''' <summary>
   ''' FileShare.None makes any other open of the file fail while this stream is open.
   ''' </summary>
   Public Function FileStream_OpenBINARY_LockALL(ByVal theFileName As String, ByRef retFileStream As FileStream) As Boolean
      'opens a FileStream for reading and writing.  LOCKS FILE

      Dim ST As Boolean = False

      Try
         retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
         ST = True
      Catch ex As Exception
      End Try
      Return ST

   End Function

   'OPEN/CLOSE VB files
   Public Function FileNum_OpenBINARY(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile(theFileName, False)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary.  FileName=" & theFileName)
      Return RetVal

   End Function

   ''' <summary>
   ''' Unlike the other open functions this one does not raise; a number of 0 or below is reported
   ''' only through the False result.
   ''' </summary>
   Public Function FileNum_OpenBINARY_InMemory(ByVal theFileName As String, ByRef retFileNumber As Long, ByVal maxBytes As UInt32) As Boolean
      Dim retVal As Boolean
      retFileNumber = FileMem_OpenFile(theFileName, maxBytes)
      retVal = (retFileNumber > 0)

      Return retVal

   End Function

   Public Function FileNum_OpenBINARY_LockAll(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile_LockAll(theFileName, False)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary_LockAll.  FileName=" & theFileName)
      Return RetVal

   End Function

   ''' <summary>
   ''' Non-empty files shorter than maxBytesToLoadInRAM are copied into an in-memory entry and the
   ''' disk handle is closed. The returned number then indexes FileAPI_MemFiles instead of an open
   ''' file. Empty or larger files stay on disk.
   ''' </summary>
   Public Function FileNum_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileNumber As Long,
                                               Optional ByVal maxBytesToLoadInRAM As Integer = 100000) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary_ReadOnly.  FileName=" & theFileName)

      Dim fileLen As Long = FileNum_GetFileSize(retFileNumber)
      If fileLen < maxBytesToLoadInRAM And fileLen > 0 Then
         ' The narrowing to Integer cannot overflow, since fileLen is below the Integer
         ' maxBytesToLoadInRAM.
         Dim fileLenInt As Integer = fileLen
         Dim mem_FN As String = "MEM:\" & theFileName
         Dim mem_FileNum As Long = 0
         FileNum_OpenBINARY_InMemory(mem_FN, mem_FileNum, fileLenInt)
         ReDim FileAPI_MemFiles(mem_FileNum).fileBytes(fileLenInt - 1)
         ' The whole file is read through the disk handle from offset 1, which must happen before
         ' that handle is closed on the next line.
         FileNum_Binary_GetBytes(retFileNumber, 1, fileLenInt, FileAPI_MemFiles(mem_FileNum).fileBytes)
         FileAPI_MemFiles(mem_FileNum).fileLength = fileLenInt
         FileNum_Close(retFileNumber)
         ' From here on the caller holds the in-memory number.
         retFileNumber = mem_FileNum
      Else
         fileLen = fileLen
      End If

      If FileAPI_OpenFileCount > 40 Then FileAPI_OpenFileCount = FileAPI_OpenFileCount

      Return RetVal

   End Function

   Public Function FileNum_OpenOUTPUT_APPEND(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile(theFileName, False)
      TF = (retFileNumber > 0)
      Dim fileLen As Long = FileAPI_GetFileSize(retFileNumber)
      ' Positions at the 1-based offset just past the last byte, e.g. 11 for a 10-byte file.
      Dim offsetSet As Boolean = FileNum_SetCurrentOffset(retFileNumber, fileLen + 1)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput_Append.  FileName=" & theFileName)
      Return RetVal

   End Function

   Public Function FileNum_OpenOUTPUT(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile(theFileName, True)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput.  FileName=" & theFileName)
      Return RetVal

   End Function

   Public Function FileNum_OpenOUTPUT_LockAll(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile_LockAll(theFileName, True)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput_LockAll.  FileName=" & theFileName)
      Return RetVal

   End Function

   Public Function FileNum_OpenINPUT(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
      Dim TF As Boolean = False
      retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)
      TF = (retFileNumber > 0)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_OpenInput.  FileName=" & theFileName)
      Return RetVal

   End Function

   Public Function FileNum_Binary_GetBytes(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal readNumBytes As Integer,
                                     ByRef byteArray() As Byte) As Boolean
      'FileOffset is 1-based
      If fileOffset < 0 AndAlso theFileNumber > -1 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_GetBytes(theFileNumber, fileOffset, readNumBytes, byteArray)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetBytes.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   ''' <summary>
   ''' Splits [startIdx, startIdx+numItems-1] into up to numRangesToMake contiguous ranges.
   ''' retNumRanges is the number of ranges made, and the counts add up to numItems. numRangesToMake
   ''' must be at least 1, because the integer division below throws on zero. With numItems 0, one
   ''' range with count 0 is returned.
   ''' </summary>
   Public Sub RangeOfInts_To_Ranges(ByVal startIdx As Integer, ByVal numItems As Integer,
                              ByVal numRangesToMake As Integer,
                              ByRef retRangeStarts() As Integer, ByRef retRangeEnds() As Integer,
                              ByRef retRangeCounts() As Integer, ByRef retNumRanges As Integer)
      'Divides the range [startIdx,startIdx+NumItems-1] into the regions [retRangeStarts(i),retRangeEnds(i)];
      'such that, the COUNT of the region is given by retRangeCounts and retNumRanges=SUM(RetRangeCounts)
      Dim EndIdx As Integer = startIdx + numItems - 1

      Dim inpFN(numRangesToMake - 1) As String
      Dim kk As Integer
      Dim numPerRange As Double = numItems / numRangesToMake
      Dim numPerRange_var_int As Integer = numItems \ numRangesToMake
      Dim numPerRange_int As Integer
      ' Rounds the share per range up. With startIdx 1, 100 items over 3 ranges give 34 per range:
      ' starts 1, 35, 69, ends 34, 68, 100 and counts 34, 34, 32.
      If numPerRange > numPerRange_var_int Then
         numPerRange_int = numPerRange_var_int + 1
      Else
         numPerRange_int = numPerRange_var_int
      End If

      ' Splitting only happens when each part would hold at least numRangesToMake squared items,
      ' that is when numItems >= numRangesToMake cubed. 20 items in 3 ranges stay one range, while
      ' 100 items in 3 ranges are split.
      If numPerRange < (numRangesToMake * numRangesToMake) Then
         numRangesToMake = 1
      End If

      If numRangesToMake = 1 Then
         ReDim retRangeStarts(0)
         ReDim retRangeEnds(0)
         ReDim retRangeCounts(0)
         retRangeStarts(0) = startIdx
         retRangeEnds(0) = EndIdx
         retRangeCounts(0) = numItems
         retNumRanges = 1
      Else
         ReDim retRangeStarts(numRangesToMake - 1)
         ReDim retRangeEnds(numRangesToMake - 1)
         ReDim retRangeCounts(numRangesToMake - 1)
         For kk = 0 To numRangesToMake - 1
            inpFN(kk) = TempFile_GetTempFile()
            retRangeStarts(kk) = startIdx + (numPerRange_int * kk)
            retRangeEnds(kk) = retRangeStarts(kk) + numPerRange_int - 1
            ' A start past EndIdx ends the loop early, but the arrays keep their allocated length,
            ' so callers must iterate up to retNumRanges, not the array bounds.
            If retRangeStarts(kk) > EndIdx Then
               numRangesToMake = kk
               Exit For
            End If
            ' Only the last range is clamped, so it can be shorter than the others.
            If retRangeEnds(kk) > EndIdx Then retRangeEnds(kk) = EndIdx
            retRangeCounts(kk) = retRangeEnds(kk) - retRangeStarts(kk) + 1
         Next
      End If
      retNumRanges = numRangesToMake

   End Sub

   Public Sub ArrayB_InvertBits(ByRef mainArray() As Byte)
      Dim ii As Integer
      For ii = 0 To mainArray.Length - 1
         ' Not on a Byte gives its bitwise complement, e.g. &H0F becomes &HF0. The array is
         ' changed in place.
         mainArray(ii) = Not mainArray(ii)
      Next
   End Sub

   ''' <summary>
   ''' Expands one colour-table index per input byte into BytesPerIndex bytes per pixel and replaces
   ''' inpBytes with the result. clrTblBPP is taken in whole bytes: 24 gives 3 bytes, and index 5
   ''' copies clrTblBytes(15) to clrTblBytes(17). The table must hold (highest index + 1) *
   ''' BytesPerIndex bytes, and inpBytes may hold at most imgWidth * imgHeight indices. Pixels not
   ''' covered stay zero.
   ''' </summary>
   Public Sub ArrayB_IndexedColorsToRasterBytes(ByRef inpBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer,
                                           ByVal clrTblBPP As Integer, ByRef clrTblBytes() As Byte)
      Dim BytesPerIndex As Integer = clrTblBPP \ 8
      Dim chunkSize As Integer = BytesPerIndex * imgWidth
      Dim retBytes((chunkSize * imgHeight) - 1) As Byte
      Dim ii As Integer
      Dim lastIdx As Integer = 0
      Dim clrTblIdx As Integer
      For ii = 0 To inpBytes.Length - 1
         clrTblIdx = inpBytes(ii) * BytesPerIndex
         Array.Copy(clrTblBytes, clrTblIdx, retBytes, lastIdx, BytesPerIndex)
         lastIdx += BytesPerIndex
      Next
      inpBytes = retBytes
   End Sub

   ''' <summary>
   ''' The stream's Position is saved and restored, so callers keep their place in theStream.
   ''' </summary>
   Public Function FileNum_Binary_PutStreamBytes(ByVal theFileNumber As Long,
                                              ByVal fileOffset As Long, ByVal theStream As IO.Stream,
                                              ByVal streamPos As Long, ByVal numBytesToWrite As Integer) As Boolean
      'Load stream segment into an array and call other PutBytes method:
      'Returns true if successful.  Reads bytes from position streamPos in theStream and copies to FileNum theFileNumber, byte offset fileOffset.
      Dim savedStreamPos As Long

      savedStreamPos = theStream.Position
      theStream.Position = streamPos
      Dim byteArray(numBytesToWrite - 1) As Byte
      ' Stream.Read may return fewer bytes than asked; the unread tail of byteArray stays zero and
      ' is still written.
      theStream.Read(byteArray, 0, byteArray.Length)
      theStream.Position = savedStreamPos
      Return FileNum_Binary_PutBytes(theFileNumber, fileOffset, byteArray)

   End Function

   Public Function FileNum_Binary_PutBytes(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long,
                                     ByRef byteArray() As Byte) As Boolean
      'Returns true if successful.  Writes bytes from byteArray to File No. theFileNumber at the
      'current file offset fileOffset.
      'NOTE: Contents of byteArray are overwritten
      'FileOffset is 1-based

      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      Dim numBytes As Integer = -1

      ' UBound - LBound + 1 equals the length of a zero-based .NET array. A Nothing array throws
      ' here.
      numBytes = UBound(byteArray) - LBound(byteArray) + 1

      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_PutBytes(theFileNumber, fileOffset, numBytes, byteArray)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutBytes.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   ''' <summary>
   ''' FileInfo caches its values when first read, so the comparison reflects when each object was
   ''' loaded unless Refresh was called. Length throws FileNotFoundException for a file that does
   ''' not exist.
   ''' </summary>
   Public Function FileInfo_Compare(ByVal fi1 As IO.FileInfo, ByVal fi2 As IO.FileInfo) As Boolean
      'Compares file and path strings; Creation date; LastWriteTime; Length, Attributes
      If IsNothing(fi2) OrElse IsNothing(fi1) Then Return False

      Dim TF As Boolean = True

      ' Under the default Option Compare Binary, names that differ only in case count as different
      ' files.
      If fi1.FullName <> fi2.FullName Then Return False
      If fi1.CreationTime <> fi2.CreationTime Then Return False
      If fi1.LastWriteTime <> fi2.LastWriteTime Then Return False
      If fi1.Length <> fi2.Length Then Return False
      If fi1.Attributes <> fi2.Attributes Then Return False

      Return TF

   End Function

   Public Function FileNum_Binary_PutString(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal theString As System.Text.StringBuilder) As Boolean
      'Returns true if successful.  Writes theString to theFileNumber at the current file offset fileOffset.
      'FileOffset is 1-based
      If theFileNumber > -1 AndAlso fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based

      If theFileNumber > 0 And fileOffset > -1 Then
         Dim byteArr(0) As Byte
         Dim d_EncodingStr As Integer = 0
         ' The byte count comes from the array ArrayB_FromStringBuilder produces, not from the
         ' character count.
         ArrayB_FromStringBuilder(theString, byteArr, d_EncodingStr)
         TF = FileAPI_PutBytes(theFileNumber, fileOffset, byteArr.Length, byteArr)
      End If

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Binary_PutString(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal theString As String) As Boolean
      'Returns true if successful.  Writes theString to theFileNumber at the current file offset fileOffset.
      'FileOffset is 1-based
      If theFileNumber > -1 AndAlso fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_PutString(theFileNumber, fileOffset, theString)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Output_PrintString(ByVal theFileNumber As Integer,
                                     ByVal fileOffset As Long, ByVal theString As String) As Boolean
      'FileOffset is 1-based
      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      ' CrLf is appended, so each call writes one line.
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_PutString(theFileNumber, fileOffset, theString & vbCrLf)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Output_PrintString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   Public Function FileNum_Binary_GetString(ByVal theFileNumber As Long,
                                     ByVal fileOffset As Long, ByVal readNumBytes As Integer,
                                     ByRef retString As String) As Boolean
      'FileOffset is 1-based
      If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
      Dim TF As Boolean = False
      fileOffset -= 1    'fileOffset is 1-based
      If theFileNumber > 0 And fileOffset > -1 Then TF = FileAPI_GetString(theFileNumber, fileOffset, readNumBytes, retString)

      Dim RetVal As Boolean = TF
      If TF = False Then Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
      Return RetVal

   End Function

   ''' <summary>
   ''' The close result is ignored, so closing a bad number neither raises nor reports failure.
   ''' </summary>
   Public Sub FileNum_Close(ByVal theFileNumber As Long)
      Dim RetVal As Boolean = False
      RetVal = FileAPI_CloseFile(theFileNumber)
      If theFileNumber < 1 Or RetVal = False Then
      End If
   End Sub

End Module
