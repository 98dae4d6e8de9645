' Provides file, directory and stream helpers, plus PDF-style stream filters: Ascii85 and
' ASCII-hex encoding, predictor de-differencing, AES-CBC and RC4 encryption. Each string-level
' filter turns its input into bytes with ArrayB_FromString and calls the matching byte routine. It
' then turns the result back into a string, through ArrayB_GetString or code page 1252, or returns
' it as a byte array. The Ascii85 routines work in 4-byte and 5-digit groups through the private
' 4to5 and 5to4 helpers, and the decoder strips the "~>" marker that the encoder appends. The AES
' encrypt routines put a random 16-byte IV ahead of the ciphertext, and the decrypt routines read
' it back from those first 16 bytes.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Module modFileAPI

 Private Const SHGFI_ICON As Integer = &H100
 Private Const SHGFI_USEFILEATTRIBUTES As Integer = &H10

 ''' <summary>
 ''' Copies copyLen bytes from inpStreamPos to outStreamPos in blocks of at most 32000 bytes,
 ''' seeking both streams before every block. A copyLen of zero or less skips the loop and leaves
 ''' both streams at the given positions.
 ''' </summary>
 Public Sub Stream_CopyToStream(ByRef inpStream As Stream, ByVal inpStreamPos As Long, ByRef outStream As Stream, _
                     ByVal outStreamPos As Long, ByVal copyLen As Long)
  Dim lp1 As Long 'loop pointer
  Dim numBytesToRead As Integer
  Dim copyEndPos As Long
  Dim bBuff() As Byte
  Dim blockSize As Integer
  Dim cont As Boolean

  inpStream.Position = inpStreamPos
  outStream.Position = outStreamPos
  copyEndPos = inpStreamPos + copyLen

  ReDim bBuff(0)
  blockSize = 32000
  cont = True
  Do While inpStreamPos < copyEndPos
   inpStream.Position = inpStreamPos
   outStream.Position = outStreamPos
   ' True when at most blockSize bytes remain. For example, copyLen 70000 reads 32000, 32000 and
   ' then 6000, and exactly 32000 left still takes this branch.
   If (copyEndPos - inpStreamPos - 1) < blockSize Then
     numBytesToRead = CInt(copyEndPos - inpStreamPos)
   Else
     numBytesToRead = blockSize
   End If
   ' The buffer is sized to exactly this block, so Write sends only the bytes of this block.
   ReDim bBuff(numBytesToRead - 1)
   inpStream.Read(bBuff, 0, numBytesToRead)
   outStream.Write(bBuff, 0, numBytesToRead)
   outStreamPos = outStreamPos + numBytesToRead
   inpStreamPos = inpStreamPos + numBytesToRead
  Loop

 End Sub

 ''' <summary>
 ''' Loads a disk file, or part of it, into the FileAPI_MemFiles entry opened by
 ''' FileNum_OpenBINARY_InMemory. It returns False only when the disk file number comes back below
 ''' 1.
 ''' </summary>
 Public Function FileNum_OpenBINARY_DiskFileToMemory(ByVal diskFileName As String, ByVal memFileName As String, _
       ByRef retMemFileNumber As Long, Optional ByVal startOffset As Long = 1, Optional ByVal numBytesToRead As Integer = -1) As Boolean
  Dim disk_fileNum As Long 'number for the file
  Dim theLen As Integer

  'open file
  disk_fileNum = FileAPI_OpenFile_READONLY(diskFileName, False)
  If disk_fileNum < 1 Then Return False
  'get length of file
  If numBytesToRead < 1 Then theLen = FileNum_GetFileSize(disk_fileNum) Else theLen = numBytesToRead
  ' An empty read jumps straight to the close and returns True without opening a memory file, so
  ' retMemFileNumber keeps whatever the caller passed in.
  If theLen = 0 Then GoTo ExitSub

  'Open memory file
  FileNum_OpenBINARY_InMemory(memFileName, retMemFileNumber, CUInt(theLen))
  'transfer bytes
  ReDim FileAPI_MemFiles(retMemFileNumber).fileBytes(theLen - 1)
  FileNum_Binary_GetBytes(disk_fileNum, startOffset, theLen, FileAPI_MemFiles(retMemFileNumber).fileBytes)
  FileAPI_MemFiles(retMemFileNumber).fileLength = theLen
  ' startOffset defaults to 1 and the stored window offset is startOffset - 1. So the default
  ' gives 0, and startOffset 1025 gives 1024.
  FileAPI_MemFiles(retMemFileNumber).fileWindowOffset = startOffset - 1

ExitSub:
  'close file
  FileNum_Close(disk_fileNum)
  Return True
 End Function


 ''' <summary>
 ''' Passes logText to DisplayHere and returns True.
 ''' </summary>
 Public Function File_AddLogEntry(ByVal logText As String, Optional ByVal logName As String = "AppLog.log") As Boolean
  Dim lFileNumber As Long

  DisplayHere(logText)
  Return True

  lFileNumber = FileNum_OpenAPPEND_File(logName)
  If lFileNumber = 0 Then GoTo NoResults
  FileNum_Write_X(lFileNumber, logText)
  FileNum_Close(lFileNumber)
  Return True

NoResults:
  FileNum_Close(lFileNumber)
  Err.Clear()
  Return False
 End Function

 ''' <summary>
 ''' Directory.Delete without the recursive argument throws for a non-empty directory, which reaches
 ''' the Catch and gives False. A directory that does not exist counts as success. Dir_PurgeContents
 ''' relies on this by emptying each subdirectory before calling here.
 ''' </summary>
 Public Function Dir_Delete(ByVal theDirName As String) As Boolean
  Try
    If Directory.Exists(theDirName) Then
      Directory.Delete(theDirName)
      Return True
    End If
    Return True
  Catch ex As Exception
    Return False
  End Try
 End Function

 ''' <summary>
 ''' Deletes only the files directly inside dirName and counts each failed delete. It returns True
 ''' only when none failed. Directory.GetFiles sits outside the Try, so a missing directory raises
 ''' its exception to the caller.
 ''' </summary>
 Public Function Dir_PurgeFiles(ByVal dirName As String) As Boolean
  Dim sFiles() As String
  Dim cont As Boolean
  Dim file_Ptr As Integer
  Dim purgeNum As Integer
  Dim purgeErr As Integer
  Dim retVal As Boolean

  ReDim sFiles(0)
  sFiles = Directory.GetFiles(dirName)
  purgeNum = 0
  purgeErr = 0
  For file_Ptr = 0 To sFiles.Length - 1
   Try
    File.Delete(sFiles(file_Ptr))
    purgeNum += 1
   Catch ex As Exception
    purgeErr += 1
   End Try
  Next
  If purgeErr = 0 Then Return True Else Return False

 End Function
 Public Function Dir_GetFiles_MultiPattern(ByVal theDirName As String, ByVal thePatterns As String, _
                          ByVal ioSearchOption As SearchOption) As String()
  Dim numPatterns As Integer
  Dim pattern_Ptr As Integer
  Dim patternList() As String
  Dim theFiles() As String
  Dim numFiles As Integer
  Dim lastNumFiles As Integer
  Dim theFiles_append() As String

  ' An empty pattern means every file. A single pattern returns the Directory.GetFiles result
  ' directly, unsorted.
  If thePatterns = "" Then thePatterns = "*.*"
  If InStr(thePatterns, ";") = 0 Then
    Return Directory.GetFiles(theDirName, thePatterns, ioSearchOption)
  End If

  'parse the filePatterns into an array of patterns
  ReDim theFiles(-1)
  numFiles = 0
  patternList = Split(thePatterns, ";")
  ReDim theFiles_append(0)
  For pattern_Ptr = 0 To patternList.Length - 1
   ' Trimming lets lists such as "*.pdf; *.txt" work. A file matching two patterns is appended,
   ' and so listed, twice.
   patternList(pattern_Ptr) = Trim(patternList(pattern_Ptr))
   theFiles_append = Directory.GetFiles(theDirName, patternList(pattern_Ptr), ioSearchOption)
   If theFiles_append.Length > 0 Then
     ' Grows the array to hold the files already found plus the new ones. For example, 3 found and
     ' then 2 more gives upper bound 4, with the copy starting at index 3.
     ReDim Preserve theFiles(numFiles - 1 + theFiles_append.Length)
     Array.Copy(theFiles_append, 0, theFiles, numFiles, theFiles_append.Length)
     numFiles += theFiles_append.Length
   End If
  Next

  'sort them all
  Array.Sort(theFiles)
  Return theFiles

 End Function
 ''' <summary>
 ''' Empties a directory tree but keeps theDirName itself. A missing directory returns True.
 ''' </summary>
 Public Function Dir_PurgeContents(ByVal theDirName As String) As Boolean
  Dim theDirList() As String
  Dim theFileList() As String
  Dim i As Integer
  Dim cont As Boolean
  Dim retResult As Boolean
  Dim purgeNum As Integer
  Dim purgeErr As Integer

  If Directory.Exists(theDirName) = False Then Return True

  ReDim theDirList(0)
  theDirList = Directory.GetDirectories(theDirName)

  cont = True
  purgeNum = 0
  purgeErr = 0

  'delete all subdirectories
  For i = 0 To theDirList.Length - 1
   ' The recursive call empties the subdirectory first so the non-recursive Dir_Delete can remove
   ' it. Failures inside the recursion are not counted here, but they leave the subdirectory
   ' non-empty, so the Dir_Delete fails and that failure is counted.
   Dir_PurgeContents(theDirList(i))
   retResult = Dir_Delete(theDirList(i))
   If retResult = False Then
     purgeErr += 1
   Else
     purgeNum += 1
   End If
  Next

  'delete all files
  ReDim theFileList(0)
  theFileList = Directory.GetFiles(theDirName, "*.*")
  For i = 0 To theFileList.Length - 1
   retResult = File_Delete(theFileList(i))
   If retResult = False Then
     purgeErr += 1
   Else
     purgeNum += 1
   End If
  Next
  ' True only when every subdirectory and file deletion succeeded.
  If purgeErr = 0 Then Return True Else Return False

 End Function

 ''' <summary>
 ''' Walks from inpDir up through its parents and returns the first directory where Dir_GetFileArray
 ''' reports a nonzero count for searchPattern. It returns "" if no directory up to the root
 ''' matches.
 ''' </summary>
 Public Function Dir_SearchUp(ByVal inpDir As String, ByVal searchPattern As String) As String
  Dim numFiles As Integer
  Dim theFiles() As String
  Dim nextDir As String

  ReDim theFiles(0)
  nextDir = ""
  Do
   numFiles = Dir_GetFileArray(inpDir, searchPattern, theFiles, True, False, True, False)
   If numFiles Then Return inpDir
   nextDir = Path.GetDirectoryName(inpDir)
   ' At a root, Path.GetDirectoryName returns Nothing, and VB's = treats Nothing as equal to "",
   ' so the walk ends. For example, C:\a\b checks C:\a\b, then C:\a, then C:\, then stops.
   If nextDir = "" Then Return ""
   inpDir = nextDir
  Loop
 End Function

 ''' <summary>
 ''' Copies inpFile into the folder dstPath under its own name. For example, C:\x\a.pdf and D:\out
 ''' give D:\out\a.pdf.
 ''' </summary>
 Public Function File_CopyToPath(ByVal inpFile As String, ByVal dstPath As String, ByVal overwriteFile As Boolean) As Boolean
  Dim targetFile As String

  targetFile = dstPath

  'make sure there is an ending back slash
  If Right(targetFile, 1) <> "\" Then targetFile &= "\"

  'extract the source filename and append to the end of dstPath
  targetFile &= Path.GetFileName(inpFile)

  'copy the file
  Return File_CopyFile(inpFile, targetFile, overwriteFile)

 End Function

 ''' <summary>
 ''' Round-trips ten control characters, codes 1 to 10. These make two full 4-byte groups and a
 ''' 2-byte tail, so both the encoder's padding drop and the decoder's partial-group path run.
 ''' </summary>
 Public Sub StreamFilter_Ascii85_Test()
  Dim testStr As String
  Dim i As Integer
  Dim encodedStr As String
  Dim decodedStr As String

  testStr = ""
  For i = 1 To 10
   testStr &= Chr(i)
  Next
  encodedStr = ""
  StreamFilter_Ascii85_EncodeString(testStr, encodedStr)
  decodedStr = ""
  StreamFilter_Ascii85_DecodeString(encodedStr, decodedStr)
  decodedStr = decodedStr
 End Sub

 ''' <summary>
 ''' Decodes one group of Ascii85 digits into up to four bytes. A numBytesIn of 0 is treated as a
 ''' full group of 5. inpBytes is ByRef and gets truncated to numBytesIn.
 ''' </summary>
 Private Sub StreamFilter_Ascii85_DecodeBytes_5to4(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, _
                     Optional ByVal numBytesIn As Integer = 5)
  Dim outBuff(3) As Byte
  Dim theVal As UInteger
  Dim pow_Ptr As Integer
  Dim numPad As Integer
  Dim i As Integer
  Dim valBytes(4) As Byte
  Dim pow85() As UInteger
  Dim tmpVal As Long

  If numBytesIn = 0 Then numBytesIn = 5
  theVal = 0
  pow_Ptr = 0
  numPad = 5 - numBytesIn
  ReDim Preserve inpBytes(numBytesIn - 1)
  ' Place values 85^4, 85^3, 85^2, 85 and 1, most significant first.
  pow85 = New UInteger() {52200625UI, 614125UI, 7225UI, 85UI, 1UI}

  For i = 0 To numBytesIn - 1
   ' Each digit is its byte minus 33 times its place value. For example, "!!!!" followed by a
   ' quote character (34) sums to 1, giving bytes 0,0,0,1.
   theVal = theVal + CUInt(inpBytes(i) - 33) * pow85(pow_Ptr)
   pow_Ptr += 1
  Next
  ' After the loop pow_Ptr points one past the last digit read. Stepping back and adding that
  ' place value rounds the partial value up; for 3 digits it adds 85^2 = 7225.
  If numBytesIn <> 5 Then
    pow_Ptr -= 1
    theVal = theVal + pow85(pow_Ptr)
  End If

  tmpVal = 0
  For i = 0 To numBytesIn - 1
   ' Bytes are taken most significant first, from bits 31-24 downward. Positions not written stay
   ' 0, and only the first four are copied out.
   tmpVal = (theVal >> (24 - i * 8)) And 255
   valBytes(i) = CByte(tmpVal)
  Next
  Array.Copy(valBytes, 0, outBytes, 0, 4)
 End Sub

 ''' <summary>
 ''' Writes inpInt as five base-85 digits offset by 33, filling from index 4 down as remainders are
 ''' taken. For example, 1 becomes 33,33,33,33,34. outBytes needs at least five elements.
 ''' </summary>
 Private Sub StreamFilter_Ascii85_EncodeBytes_4to5(ByVal inpInt As UInteger, ByRef outBytes() As Byte)
  Dim remVal As UInteger
  Dim i As Integer

  For i = 0 To 4
   remVal = CUInt(inpInt Mod 85)
   outBytes(4 - i) = CByte(remVal + 33)
   inpInt = CUInt((inpInt - remVal) \ 85)
  Next
 End Sub

 Public Function StreamFilter_Ascii85_EncodeString(ByVal originalStr As String, ByRef retEncodedStr As String, _
                     Optional ByVal lineLengthLimit As Integer = 0) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = originalStr.Length
  Dim retVal As Boolean = False

  ArrayB_FromString(originalStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  retVal = StreamFilter_Ascii85_EncodeBytes(inpBytes, inpLen, outBytes, outLen, lineLengthLimit)
  retEncodedStr = ArrayB_GetString(outBytes, 0, outLen)
  Return retVal
 End Function

 Public Function StreamFilter_Ascii85_DecodeString(ByVal originalStr As String, ByRef retDecodedStr As String) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = originalStr.Length
  Dim retVal As Boolean = False

  ArrayB_FromString(originalStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  retVal = StreamFilter_Ascii85_DecodeBytes(inpBytes, inpLen, outBytes, outLen)
  ' Code page 1252 is single-byte, so each decoded byte becomes one character.
  retDecodedStr = Encoding.GetEncoding(1252).GetString(outBytes, 0, outLen)
  Return retVal
 End Function

 Public Function StreamFilter_AsciiHex_EncodeString(ByVal originalStr As String, ByRef retEncodedStr As String) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = originalStr.Length
  Dim retVal As Boolean = False

  ArrayB_FromString(originalStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  retVal = StreamFilter_AsciiHex_EncodeBytes(inpBytes, inpLen, outBytes, outLen)
  retEncodedStr = ArrayB_GetString(outBytes, 0, outLen)
  Return retVal
 End Function

 ''' <summary>
 ''' This overload and the next differ only in the ByRef argument's type, and the compiler picks one
 ''' by the variable passed. Here the whole outBytes array is returned, and outLen is not applied.
 ''' </summary>
 Public Function StreamFilter_AsciiHex_DecodeString(ByVal originalStr As String, ByRef retDecodedBytes() As Byte) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = originalStr.Length
  Dim retVal As Boolean = False

  ArrayB_FromString(originalStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  retVal = StreamFilter_AsciiHex_DecodeBytes(inpBytes, inpLen, outBytes, outLen)
  retDecodedBytes = outBytes
  Return retVal
 End Function

 Public Function StreamFilter_AsciiHex_DecodeString(ByVal originalStr As String, ByRef retDecodedStr As String) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = originalStr.Length
  Dim retVal As Boolean = False

  ArrayB_FromString(originalStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  retVal = StreamFilter_AsciiHex_DecodeBytes(inpBytes, inpLen, outBytes, outLen)
  retDecodedStr = Encoding.GetEncoding(1252).GetString(outBytes, 0, outLen)
  Return retVal
 End Function

 ''' <summary>
 ''' Returns the de-differenced bytes as a code page 1252 string, taking the full length of
 ''' outBytes.
 ''' </summary>
 Public Function StreamFilter_DeDifferenceString(ByVal inpStr As String, ByRef retStr As String, ByVal numColumns As Integer, _
                     ByVal bitsPerPixel As Integer, ByVal pdfPredictorVal As Integer) As Boolean
  Dim inpBytes(0) As Byte
  Dim inpLen As Integer = inpStr.Length

  ArrayB_FromString(inpStr, inpBytes, inpLen)
  Dim outBytes(0) As Byte
  Dim outLen As Integer = 0
  StreamFilter_DeDifferenceBytes(inpBytes, outBytes, numColumns, bitsPerPixel, pdfPredictorVal)
  outLen = outBytes.Length
  retStr = Encoding.GetEncoding(1252).GetString(outBytes, 0, outLen)
  Return True
 End Function

 ''' <summary>
 ''' Dispatches on the PDF predictor value: below 2 copies, 2 means horizontal differencing, and 10
 ''' to 15 mean PNG-style rows. Values 3 to 9 or above 15 leave outBytes exactly as passed in.
 ''' </summary>
 Public Sub StreamFilter_DeDifferenceBytes(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, _
                     ByVal bitsPerPixel As Integer, ByVal pdfPredictorVal As Integer)
  If pdfPredictorVal < 2 Then
    'no predictor, straight copy
    ReDim outBytes(inpBytes.Length - 1)
    Array.Copy(inpBytes, 0, outBytes, 0, inpBytes.Length)
  ElseIf pdfPredictorVal = 2 Then
    ArrayB_DeDifference_Horz(inpBytes, outBytes, numColumns, bitsPerPixel)
  ElseIf pdfPredictorVal >= 10 And pdfPredictorVal <= 15 Then
    ArrayB_DeDifference_PNG(inpBytes, outBytes, numColumns, bitsPerPixel)
  End If
 End Sub

 ''' <summary>
 ''' Pads the input to whole 4-byte groups and turns each group into five digits, or "z" for zeros.
 ''' It then drops one digit per pad byte and appends "~&gt;". The loop walks unencodedBytes.Length,
 ''' so the count is expected to equal the array length.
 ''' </summary>
 Public Function StreamFilter_Ascii85_EncodeBytes(ByRef unencodedBytes() As Byte, ByVal unencodedByteCount As Integer, _
                     ByRef encodedBytes() As Byte, ByRef encodedByteCount As Integer, _
                     Optional ByVal lineLengthLimit As Integer = 0) As Boolean
  Dim origLen As Integer
  Dim paddedCount As Integer
  Dim padBytes As Integer
  Dim numLineBytes As Integer
  Dim blockBytes(3) As Byte
  Dim zeroChar As Byte
  Dim blockVal As UInteger
  Dim outBlock(4) As Byte
  Dim inp_Ptr As Integer
  Dim out_Ptr As Integer
  Dim lineLen As Integer
  Dim j As Integer

  origLen = unencodedBytes.Length
  paddedCount = unencodedByteCount
  ' For example, 10 bytes give padBytes 2 and paddedCount 12, while 8 bytes give 0.
  padBytes = 4 - (paddedCount Mod 4)
  If padBytes = 4 Then padBytes = 0
  paddedCount = paddedCount + padBytes
  ' The buffer is an upper bound, later trimmed. For 12 padded bytes, 3 groups give 15 digits plus
  ' 3 spare, so 18. With a line limit, (count / limit + 2) * 2 bytes are reserved for CR LF; 18
  ' with limit 64 rounds to 0, so 4 extra, giving 22.
  encodedByteCount = (paddedCount \ 4) * 5 + 2 + 1
  numLineBytes = 0
  If lineLengthLimit > 0 Then
    numLineBytes = CInt(encodedByteCount / lineLengthLimit) + 2
    numLineBytes = numLineBytes * 2
    encodedByteCount = encodedByteCount + numLineBytes
  End If

  'pad the input to a whole number of 4 byte blocks
  ReDim Preserve unencodedBytes(unencodedBytes.Length - 1 + padBytes)
  ReDim encodedBytes(encodedByteCount - 1)
  encodedByteCount = 0

  zeroChar = 122
  inp_Ptr = 0
  out_Ptr = 0
  lineLen = 0
  j = 0
  Do Until inp_Ptr = unencodedBytes.Length
   Array.Copy(unencodedBytes, inp_Ptr, blockBytes, 0, blockBytes.Length)
   ' BitConverter reads in machine byte order. Reversing the block makes the first input byte the
   ' most significant on a little-endian machine.
   Array.Reverse(blockBytes)
   blockVal = BitConverter.ToUInt32(blockBytes, 0)
   ' An all-zero group becomes a single "z", except the last group when padding was added. That
   ' group needs all five digits so padBytes of them can be dropped below.
   If blockVal = 0 And (inp_Ptr < unencodedBytes.Length - 4 Or padBytes = 0) Then
     encodedBytes(out_Ptr) = zeroChar
     out_Ptr += 1
   Else
     StreamFilter_Ascii85_EncodeBytes_4to5(blockVal, outBlock)
     If lineLengthLimit < 1 Then
       Array.Copy(outBlock, 0, encodedBytes, out_Ptr, outBlock.Length)
       out_Ptr += 5
     Else
       For j = 0 To 4
        encodedBytes(out_Ptr) = outBlock(j)
        out_Ptr += 1
        lineLen += 1
        ' CR LF goes in after every lineLengthLimit digits, with lineLen carrying across groups.
        If lineLen = lineLengthLimit Then
          encodedBytes(out_Ptr) = 13
          out_Ptr += 1
          encodedBytes(out_Ptr) = 10
          out_Ptr += 1
          lineLen = 0
        End If
       Next
     End If
   End If
   inp_Ptr += 4
  Loop

  'drop the padding and add the end marker
  out_Ptr = out_Ptr - padBytes
  encodedBytes(out_Ptr) = 126
  out_Ptr += 1
  encodedBytes(out_Ptr) = 62
  out_Ptr += 1
  ReDim Preserve encodedBytes(out_Ptr - 1)
  encodedByteCount = out_Ptr

  'restore the input to its original size
  ReDim Preserve unencodedBytes(origLen - 1)
  Return True
 End Function

 ''' <summary>
 ''' Hex gives uppercase digits without a leading zero, so "00" plus Right keeps two characters. For
 ''' example, bytes 10 and 255 give "0AFF&gt;". Only the first unencodedByteCount bytes are encoded.
 ''' </summary>
 Public Function StreamFilter_AsciiHex_EncodeBytes(ByRef unencodedBytes() As Byte, ByVal unencodedByteCount As Integer, _
                     ByRef encodedBytes() As Byte, ByRef encodedByteCount As Integer) As Boolean
  Dim sb As New StringBuilder
  Dim i As Integer
  Dim outLen As Integer

  For i = 0 To unencodedByteCount - 1
   sb.Append(Right("00" & Hex(unencodedBytes(i)), 2))
  Next
  sb.Append(">")
  outLen = sb.Length
  ReDim encodedBytes(outLen - 1)
  For i = 0 To outLen - 1
   encodedBytes(i) = CByte(Asc(sb.Chars(i)))
  Next
  encodedByteCount = outLen
  Return True
 End Function

 ''' <summary>
 ''' Key bytes come from ArrayB_FromString into an array sized to the key string's length.
 ''' </summary>
 Public Function StreamFilter_PDFAESV3_DecryptBytes(ByVal inpKey As String, ByRef encryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim keyBytes(inpKey.Length - 1) As Byte
  Dim keyLen As Integer = 0

  ArrayB_FromString(inpKey, keyBytes, keyLen)
  Return StreamFilter_PDFAESV3_DecryptBytes(keyBytes, encryptedBytes, retBytes)
 End Function

 ''' <summary>
 ''' Decrypts AES-256-CBC with PKCS7 padding. The first 16 bytes are the IV and the rest is
 ''' ciphertext. Invalid padding makes TransformFinalBlock throw, which is not caught, so True is
 ''' returned only after a decryption that completes. Input shorter than 16 bytes makes the
 ''' Array.Copy throw.
 ''' </summary>
 Public Function StreamFilter_PDFAESV3_DecryptBytes(ByVal keyBytes() As Byte, ByRef encryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New AesCryptoServiceProvider
  Dim errStr As String = ""
  Dim ivBytes(15) As Byte

  'the first block is the initialization vector
  Array.Copy(encryptedBytes, 0, ivBytes, 0, ivBytes.Length)
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 256
  aesAlg.BlockSize = 128
  Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  retBytes = decryptor.TransformFinalBlock(encryptedBytes, 0 + ivLen, encryptedBytes.Length - ivLen)
  decryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 Public Function StreamFilter_PDFAESV3_EncryptBytes(ByVal inpKey As String, ByRef unencryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim keyBytes(inpKey.Length - 1) As Byte
  Dim keyLen As Integer = 0

  ArrayB_FromString(inpKey, keyBytes, keyLen)
  Return StreamFilter_PDFAESV3_EncryptBytes(keyBytes, unencryptedBytes, retBytes)
 End Function

 ''' <summary>
 ''' Uses a fresh random IV each call and outputs the IV followed by the ciphertext, the layout the
 ''' decrypt routines read back. For example, 20 bytes pad to 32, giving 48 bytes out; empty input
 ''' gives one pad block, so 32.
 ''' </summary>
 Public Function StreamFilter_PDFAESV3_EncryptBytes(ByVal keyBytes() As Byte, ByRef unencryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New AesCryptoServiceProvider
  Dim errStr As String = ""
  Dim inpBytes(0) As Byte
  inpBytes = unencryptedBytes

  'random initialization vector
  Dim ivBytes(15) As Byte
  Dim rng As New RNGCryptoServiceProvider
  rng.GetBytes(ivBytes)
  rng.Dispose()
  Dim copyLen As Integer = ivBytes.Length
  If inpBytes.Length < copyLen Then copyLen = inpBytes.Length

  aesAlg.Key = keyBytes
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 256
  aesAlg.BlockSize = 128
  Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  Dim cipherBytes() As Byte = encryptor.TransformFinalBlock(inpBytes, 0, inpBytes.Length)

  'output is the initialization vector followed by the encrypted bytes
  ReDim retBytes(cipherBytes.Length - 1 + ivLen)
  Array.Copy(ivBytes, 0, retBytes, 0, ivLen)
  Array.Copy(cipherBytes, 0, retBytes, ivLen, cipherBytes.Length)
  encryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 ''' <summary>
 ''' Both string-key AESV2 overloads route to the AesCryptoServiceProvider variants, DecryptBytes2
 ''' and EncryptBytes2, not to the RijndaelManaged byte-array overloads.
 ''' </summary>
 Public Function StreamFilter_PDFAESV2_DecryptBytes(ByVal inpKey As String, ByRef encryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim keyBytes(inpKey.Length - 1) As Byte
  Dim keyLen As Integer = 0

  ArrayB_FromString(inpKey, keyBytes, keyLen)
  Return StreamFilter_PDFAESV2_DecryptBytes2(keyBytes, encryptedBytes, retBytes)
 End Function

 ''' <summary>
 ''' Uses the same IV layout and AES-128 CBC/PKCS7 settings as DecryptBytes2, but through
 ''' RijndaelManaged. With a 128-bit block size, Rijndael is AES.
 ''' </summary>
 Public Function StreamFilter_PDFAESV2_DecryptBytes(ByVal keyBytes() As Byte, ByRef encryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New RijndaelManaged
  Dim errStr As String = ""
  Dim ivBytes(15) As Byte

  'the first block is the initialization vector
  Array.Copy(encryptedBytes, 0, ivBytes, 0, ivBytes.Length)
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 128
  aesAlg.BlockSize = 128
  Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  retBytes = decryptor.TransformFinalBlock(encryptedBytes, 0 + ivLen, encryptedBytes.Length - ivLen)
  decryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 Public Function StreamFilter_PDFAESV2_DecryptBytes2(ByVal keyBytes() As Byte, ByRef encryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New AesCryptoServiceProvider
  Dim errStr As String = ""
  Dim ivBytes(15) As Byte

  'the first block is the initialization vector
  Array.Copy(encryptedBytes, 0, ivBytes, 0, ivBytes.Length)
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 128
  aesAlg.BlockSize = 128
  Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  retBytes = decryptor.TransformFinalBlock(encryptedBytes, 0 + ivLen, encryptedBytes.Length - ivLen)
  decryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 Public Function StreamFilter_PDFAESV2_EncryptBytes(ByVal inpKey As String, ByRef unencryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim keyBytes(inpKey.Length - 1) As Byte
  Dim keyLen As Integer = 0

  ArrayB_FromString(inpKey, keyBytes, keyLen)
  Return StreamFilter_PDFAESV2_EncryptBytes2(keyBytes, unencryptedBytes, retBytes)
 End Function

 ''' <summary>
 ''' Uses RijndaelManaged with the same random-IV prefix layout as EncryptBytes2.
 ''' </summary>
 Public Function StreamFilter_PDFAESV2_EncryptBytes(ByVal keyBytes() As Byte, ByRef unencryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New RijndaelManaged
  Dim errStr As String = ""
  Dim inpBytes(0) As Byte
  inpBytes = unencryptedBytes

  'random initialization vector
  Dim ivBytes(15) As Byte
  Dim rng As New RNGCryptoServiceProvider
  rng.GetBytes(ivBytes)
  rng.Dispose()
  Dim copyLen As Integer = ivBytes.Length
  If inpBytes.Length < copyLen Then copyLen = inpBytes.Length

  aesAlg.Key = keyBytes
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 128
  aesAlg.BlockSize = 128
  Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  Dim cipherBytes() As Byte = encryptor.TransformFinalBlock(inpBytes, 0, inpBytes.Length)

  'output is the initialization vector followed by the encrypted bytes
  ReDim retBytes(cipherBytes.Length - 1 + ivLen)
  Array.Copy(ivBytes, 0, retBytes, 0, ivLen)
  Array.Copy(cipherBytes, 0, retBytes, ivLen, cipherBytes.Length)
  encryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 ''' <summary>
 ''' Encrypts with AES-128; otherwise identical to the AESV3 encrypt, including the IV placed ahead
 ''' of the ciphertext.
 ''' </summary>
 Public Function StreamFilter_PDFAESV2_EncryptBytes2(ByVal keyBytes() As Byte, ByRef unencryptedBytes() As Byte, ByRef retBytes() As Byte) As Boolean
  Dim aesAlg As New AesCryptoServiceProvider
  Dim errStr As String = ""
  Dim inpBytes(0) As Byte
  inpBytes = unencryptedBytes

  'random initialization vector
  Dim ivBytes(15) As Byte
  Dim rng As New RNGCryptoServiceProvider
  rng.GetBytes(ivBytes)
  rng.Dispose()
  Dim copyLen As Integer = ivBytes.Length
  If inpBytes.Length < copyLen Then copyLen = inpBytes.Length

  aesAlg.Key = keyBytes
  aesAlg.Mode = CipherMode.CBC
  aesAlg.Padding = PaddingMode.PKCS7
  aesAlg.KeySize = 128
  aesAlg.BlockSize = 128
  Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(keyBytes, ivBytes)
  Dim ivLen As Integer = ivBytes.Length
  Dim cipherBytes() As Byte = encryptor.TransformFinalBlock(inpBytes, 0, inpBytes.Length)

  'output is the initialization vector followed by the encrypted bytes
  ReDim retBytes(cipherBytes.Length - 1 + ivLen)
  Array.Copy(ivBytes, 0, retBytes, 0, ivLen)
  Array.Copy(cipherBytes, 0, retBytes, ivLen, cipherBytes.Length)
  encryptor.Dispose()
  aesAlg.Dispose()
  Return True
 End Function

 ''' <summary>
 ''' Encodes outString with the given code page, 1252 by default. It writes the bytes at the
 ''' stream's current position and leaves the stream there without flushing.
 ''' </summary>
 Public Function Stream_WriteStringWithCodePage(ByVal outStream As Stream, ByVal outString As String, _
                     Optional ByVal outCodePage As Integer = 1252) As Boolean
  Dim outBytes(0) As Byte
  Dim theEncoding As Encoding = Encoding.GetEncoding(outCodePage)

  outBytes = theEncoding.GetBytes(outString)
  outStream.Write(outBytes, 0, outBytes.Length)
  Return True
 End Function

 ''' <summary>
 ''' Converts the string to bytes, applies RC4, and rebuilds the string from the full output array.
 ''' </summary>
 Public Function StreamFilter_RC4_EncryptOrDecryptString(ByVal inpKey As String, ByVal inpStr As String, ByRef outStr As String) As Boolean
  Dim inpBytes(0) As Byte
  Dim outBytes() As Byte
  Dim retVal As Boolean
  Dim inpLen As Integer

  outStr = ""
  inpLen = 0
  ArrayB_FromString(inpStr, inpBytes, inpLen)
  ReDim outBytes(0)
  retVal = StreamFilter_RC4_EncryptOrDecryptBytes(inpKey, inpBytes, outBytes)
  outStr = ArrayB_GetString(outBytes, 0, outBytes.Length)
  Return retVal
 End Function

 ''' <summary>
 ''' Runs the RC4 key schedule, then XORs each input byte with the next keystream byte. The output
 ''' has the input's length. An empty key makes i Mod keyLen divide by zero.
 ''' </summary>
 Public Function StreamFilter_RC4_EncryptOrDecryptBytes(ByVal inpKey As String, ByRef inpBytes() As Byte, ByRef outBytes() As Byte) As Boolean
  Dim keyLen As Integer
  Dim swapVal As Integer
  Dim i As Integer
  Dim j As Integer
  Dim sBox(255) As Integer
  Dim byte_Ptr As Integer
  Dim keyByte As Integer

  keyLen = Len(inpKey)
  swapVal = 0
  ReDim outBytes(inpBytes.Length - 1)

  'initialize the state
  For i = 0 To 255
   sBox(i) = i
  Next
  j = 0
  For i = 0 To 255
   ' Key characters cycle through the 256 steps; for example, key "abc" feeds a, b, c, a, and so
   ' on, by character code.
   j = (j + sBox(i) + Asc(inpKey.Chars(i Mod keyLen))) Mod 256
   swapVal = sBox(i)
   sBox(i) = sBox(j)
   sBox(j) = swapVal
  Next

  'generate the key stream and combine with the input
  i = 0
  j = 0
  For byte_Ptr = 0 To inpBytes.Length - 1
   i = (i + 1) Mod 256
   j = (j + sBox(i)) Mod 256
   swapVal = sBox(i)
   sBox(i) = sBox(j)
   sBox(j) = swapVal
   keyByte = sBox((sBox(i) + sBox(j)) Mod 256)
   outBytes(byte_Ptr) = inpBytes(byte_Ptr) Xor CByte(keyByte)
  Next
  Return True
 End Function

 Public Function StreamFilter_Ascii85_DecodeBytes(ByRef encodedBytes() As Byte, ByVal encodedByteCount As Integer, _
                     ByRef decodedBytes() As Byte, ByRef decodedByteCount As Integer) As Boolean
  Dim cleanBytes(0) As Byte
  Dim inp_Ptr As Integer
  Dim out_Ptr As Integer
  Dim blockVal As UInteger
  Dim inBlock(4) As Byte
  Dim outBlock(3) As Byte
  Dim numLeft As Integer

  ' Whitespace is removed first, so the end marker is stripped only when "~>" are the last two
  ' remaining bytes.
  ArrayB_RemovePDFwhiteSpaceBytes(encodedBytes, cleanBytes)
  'strip the end marker
  If cleanBytes.Length >= 2 AndAlso cleanBytes(cleanBytes.Length - 2) = 126 Then
    If cleanBytes(cleanBytes.Length - 1) = 62 Then
      ReDim Preserve cleanBytes(cleanBytes.Length - 1 - 2)
    End If
  End If
  ' Counts only real digits. The count is ByVal, so reassigning it does not reach the caller.
  encodedByteCount = cleanBytes.Length
  ' Five zero bytes are appended so the 5-byte copy of a short final group stays in bounds.
  ReDim Preserve cleanBytes(cleanBytes.Length - 1 + 5)
  ReDim decodedBytes(cleanBytes.Length - 1)

  inp_Ptr = 0
  out_Ptr = 0
  blockVal = 0
  numLeft = 0
  Do While inp_Ptr < encodedByteCount
   If cleanBytes(inp_Ptr) = 122 Then
     'z is a block of four zero bytes
     inp_Ptr += 1
     blockVal = 0
     ReDim outBlock(3)
   Else
     ' numLeft is set only when 1 to 4 digits remain. A full final group leaves it 0, which 5to4
     ' treats as 5.
     If inp_Ptr + 4 >= encodedByteCount Then numLeft = (encodedByteCount - inp_Ptr) Mod 5
     Array.Copy(cleanBytes, inp_Ptr, inBlock, 0, inBlock.Length)
     ReDim outBlock(3)
     ' 5to4 may shrink inBlock for a partial group, but the loop exits right after, so the shorter
     ' array is never copied into again.
     StreamFilter_Ascii85_DecodeBytes_5to4(inBlock, outBlock, numLeft)
     inp_Ptr += 5
   End If
   ' A "z" turns one digit into four bytes, so the output can outgrow its starting size; doubling
   ' keeps room for the next four bytes.
   If out_Ptr + 3 > decodedBytes.Length - 1 Then ReDim Preserve decodedBytes(decodedBytes.Length * 2)
   If numLeft <> 0 Then
     Array.Copy(outBlock, 0, decodedBytes, out_Ptr, outBlock.Length)
     ' A partial group of n digits yields n - 1 bytes. For example, 15 digits decode to 4 + 4 + 2
     ' = 10 bytes.
     out_Ptr = out_Ptr + numLeft - 1
     Exit Do
   End If
   Array.Copy(outBlock, 0, decodedBytes, out_Ptr, outBlock.Length)
   out_Ptr += 4
  Loop

  ' Trims the output to the bytes written. Empty input gives an empty array and a count of 0.
  ReDim Preserve decodedBytes(out_Ptr - 1)
  decodedByteCount = out_Ptr
  Return True
 End Function

End Module
