' Gives the program one set of file routines over two kinds of storage that share one handle
' space: in-memory files held in the FileAPI_MemFiles slots, and Win32 files opened through
' kernel32. Each read, write, seek, size and close routine first checks whether the handle is
' below FileAPI_MemCount and its slot has a non-empty fileName. If so, it works on that slot's
' fileBytes, fileLength and filePos; if not, it passes the handle to the Win32 call. Names are
' given the \\?\ prefix by FileAPI_GetUNCfileName before opening, and FileAPI_OpenFileCount rises
' on each successful Win32 open and falls on each successful close. Offsets are 0-based, with -1
' meaning the current position; the FileNum_ wrappers shown here take 1-based offsets and subtract
' one.
Imports System.IO
Partial Module modFileAPI

    ' Number of in-memory file slots; file numbers below it may be memory files.
    Private Const FileAPI_MemCount As Integer = 64
    ''' <summary>
    ''' The Win32 read-only access right, used only by FileAPI_OpenFile_READONLY; the other opens
    ''' pass &amp;HC0000000, which is read plus write.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000

    ''' <summary>
    ''' lpSecurityAttributes and hTemplateFile are passed as IntPtr.Zero by every caller here. On
    ''' failure the call returns INVALID_HANDLE_VALUE (-1), which the open functions turn into 0.
    ''' </summary>
    Private Declare Unicode Function CreateFile_NoUDT Lib "kernel32" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    ''' <summary>
    ''' A nonzero result means the call succeeded. lpNumberOfBytesRead gets the count actually read,
    ''' which at end of file can be smaller than requested, even zero, while the call still
    ''' succeeds.
    ''' </summary>
    Private Declare Function ReadFile_NoUDT Lib "kernel32" Alias "ReadFile" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Private Declare Function WriteFile_NoUDT Lib "kernel32" Alias "WriteFile" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
    ''' <summary>
    ''' dwMoveMethod 0 measures from the start of the file and 1 from the current position.
    ''' lpNewFilePointer receives the resulting absolute offset.
    ''' </summary>
    Private Declare Function SetFilePointerEx Lib "kernel32" (ByVal hFile As IntPtr, ByVal liDistanceToMove As Long, ByRef lpNewFilePointer As ULong, ByVal dwMoveMethod As Integer) As Integer
    Private Declare Function SetEndOfFile Lib "kernel32" (ByVal hFile As IntPtr) As Integer
    Private Declare Function GetFileSizeEx Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpFileSize As Long) As Boolean
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    Private Declare Ansi Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer
    Private Declare Ansi Function SHGetFileInfo_NoUDT Lib "shell32" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByVal psfi() As Byte, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr

    ''' <summary>
    ''' FileAPI_GetINT32 calls this with the four bytes in file order, NumBitsForSIGN 0 and
    ''' reverseBytes False.
    ''' </summary>
    Public Function FileAPI_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte, ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        Return PFA_4BytesToLONG(ByteHigh, ByteMidH, ByteMidL, ByteLow, NumBitsForSIGN, reverseBytes)
    End Function

    ''' <summary>
    ''' GetTempFileName creates a zero-byte file and returns its full path, so the file already
    ''' exists when the caller receives the name.
    ''' </summary>
    Public Function TempFile_GetTempFile() As String
        Return System.IO.Path.GetTempFileName()
    End Function

    ''' <summary>
    ''' CreateDirectory also creates any missing parent folders and does nothing if the folder
    ''' already exists. Errors are swallowed, so the result only reports whether the folder exists
    ''' afterwards, and it is True for a folder that was already there.
    ''' </summary>
    Public Function Dir_Create(ByVal theDirName As String) As Boolean
        Try
            System.IO.Directory.CreateDirectory(theDirName)
        Catch ex As Exception
        End Try
        Return System.IO.Directory.Exists(theDirName)
    End Function

    ''' <summary>
    ''' Any exception gives False. Examples are a missing source, or a destination that already
    ''' exists while overwriteFile is False.
    ''' </summary>
    Public Function File_CopyFile(ByVal srcFile As String, ByVal dstFile As String, ByVal overwriteFile As Boolean) As Boolean
        Try
            System.IO.File.Copy(srcFile, dstFile, overwriteFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The new file number comes back through the ByRef argument, which starts at 0.
    ''' </summary>
    Public Function FileNum_OpenAPPEND_File(ByVal theFileName As String) As Long
        Dim retFileNumber As Long = 0
        FileNum_OpenOUTPUT_APPEND(theFileName, retFileNumber)
        Return retFileNumber
    End Function

    Public Sub FileNum_CopyFileWithInsert(ByVal inFileName As String, ByVal insertOffset As Long, ByRef insertBytes() As Byte, ByVal outFileName As String)
        'Writes outFileName, an existing (empty) file, as inFileName with insertBytes put before its 1-based insertOffset.
        Dim outFileNum As Long
        ' Example with insertOffset 5: bytes 1 to 4 of inFileName are appended to the end of
        ' outFileName. Then insertBytes go at 1-based offset 5, straight after them, and the rest
        ' of inFileName from its byte 5 is appended after that. With insertOffset 1 nothing is
        ' copied first.
        If insertOffset > 1 Then FileNum_AppendFileWithFile(outFileName, inFileName, 1, insertOffset - 1, -1)
        FileNum_OpenBINARY(outFileName, outFileNum)
        FileNum_Binary_PutBytes(outFileNum, insertOffset, insertBytes)
        FileNum_Close(outFileNum)
        ' A BackFileLastByte of -1 reaches FileAPI_AppendFileWithFile as -2. Because that is
        ' negative, the copy runs to the end of inFileName.
        FileNum_AppendFileWithFile(outFileName, inFileName, insertOffset, -1, -1)
    End Sub

    Public Function FileNum_OpenBINARY_ReadOnly_IfNeeded(ByVal theFileName As String, ByVal openFileNumber As Long, ByRef retFileNumber As Long) As Boolean
        'Uses openFileNumber when it is an open file number (above 0), else opens theFileName read-only.
        'False when the file cannot be opened.
        retFileNumber = openFileNumber
        If openFileNumber > 0 Then Return True
        Try
            Return FileNum_OpenBINARY_ReadOnly(theFileName, retFileNumber)
        Catch ex As Exception
            retFileNumber = 0
            Return False
        End Try
    End Function

    Public Function ArrayB_GetBigEndian(ByRef byteArray() As Byte, ByVal startPos As Integer, ByVal numBytes As Integer, Optional ByVal endPos As Integer = Integer.MaxValue, Optional ByVal isSigned As Boolean = False, Optional ByVal defaultValue As Long = 0) As Long
        'The big-endian number in numBytes bytes at startPos, two's complement when isSigned.
        'defaultValue when the bytes do not all lie before endPos and the end of byteArray.
        Dim theValue As Long = 0
        If numBytes < 1 OrElse startPos < 0 OrElse startPos + numBytes > endPos OrElse startPos + numBytes > byteArray.Length Then Return defaultValue
        For i As Integer = startPos To startPos + numBytes - 1
            theValue = theValue * 256 + byteArray(i)
        Next
        If isSigned AndAlso byteArray(startPos) >= &H80 Then theValue -= (1L << (8 * numBytes))
        Return theValue
    End Function

    Public Sub FileNum_Write_X(ByVal theFileNumber As Long, ByVal theText As String)
        FileNum_Binary_PutString(theFileNumber, -1, theText & vbCrLf)
    End Sub

    Public Sub DisplayHere(ByVal displayText As String)
        Debug.WriteLine(displayText)
    End Sub

    Public Sub StringArraySorted_AddItem(ByRef theArray() As String, ByRef itemCount As Integer, ByVal newItem As String, ByVal allowDuplicates As Boolean)
        'Inserts newItem into the first itemCount entries of theArray, which are kept sorted.
        Dim insertAt As Integer = 0
        Do While insertAt < itemCount AndAlso String.CompareOrdinal(theArray(insertAt), newItem) < 0
            insertAt += 1
        Loop
        If Not allowDuplicates AndAlso insertAt < itemCount AndAlso theArray(insertAt) = newItem Then Exit Sub
        If itemCount > UBound(theArray) Then ReDim Preserve theArray(itemCount)
        Array.Copy(theArray, insertAt, theArray, insertAt + 1, itemCount - insertAt)
        theArray(insertAt) = newItem
        itemCount += 1
    End Sub

    Public Function Path_RemoveInvalidChars(ByVal inpPath As String) As String
        'Prevent error trapping on invalid chars.
        Dim i As Integer
        Dim invCharArray() As Char
        Dim tempPath As String
        tempPath = inpPath
        invCharArray = System.IO.Path.GetInvalidFileNameChars()
        For i = 0 To invCharArray.Length - 1
            tempPath = Replace(tempPath, invCharArray(i), "")
        Next i
        Return tempPath
    End Function

    Public Function FileNum_AppendFileWithFile(ByVal FrontFile As String, ByVal BackFile As String, Optional ByVal BackFileFirstByte As Long = 0, Optional ByVal BackFileLastByte As Long = -1, Optional ByVal FrontFileAppendOffset As Long = -1) As Boolean
        'Appends FrontFile + BackFile(Firstbyte To Lastbyte).  Stores output in FrontFile.  Returns True if no error.
        'If BackFileLastByte=-1, then the full BackFile is appended.
        'If FrontFileAppendOffset < 0 then FrontFile is extended to append BackFile.  The EOF marker is ignored.
        'Is FrontFileAppendOffset >=0 then FrontFile is appended (via overwrite) starting at the given offset.  Note that the
        ' appending process continues after the end of the original FrontFile, if necessary.
        'If FrontFile already exists, then it is OPENED, NOT destroyed.
        If (FrontFileAppendOffset = -1) Then FrontFileAppendOffset = 0
        ' Converts 1-based arguments to the 0-based ones FileAPI_AppendFileWithFile expects.
        ' Example: BackFileFirstByte 1 and BackFileLastByte 4 become 0 and 3. A
        ' FrontFileAppendOffset of -1, already turned into 0 above, becomes -1 again, which means
        ' append at the end of FrontFile. A 1-based offset n becomes n-1.
        FileNum_AppendFileWithFile = FileAPI_AppendFileWithFile(FrontFile, BackFile, BackFileFirstByte - 1, BackFileLastByte - 1, FrontFileAppendOffset - 1)
        Exit Function
    End Function
    ''' <summary>
    ''' 0-based worker behind FileNum_AppendFileWithFile. It copies the byte range from BackFile
    ''' into FrontFile in chunks, converting each chunk to a code page 1252 string and back, so the
    ''' bytes travel unchanged.
    ''' </summary>
    Function FileAPI_AppendFileWithFile(ByVal FrontFile As String, ByVal BackFile As String, Optional ByVal BackFileFirstByte As Long = 0, Optional ByVal BackFileLastByte As Long = -1, Optional ByVal FrontFileAppendOffset As Long = -1) As Boolean
        'Appends FrontFile + BackFile(Firstbyte To Lastbyte).  Stores output in FrontFile.  Returns True if no error.
        'If BackFileLastByte=-1, then the full BackFile is appended.
        'If FrontFileAppendOffset < 0 then FrontFile is extended to append BackFile.
        'Is FrontFileAppendOffset >=0 then FrontFile is appended (via overwrite) starting at the given offset.
        'If FrontFile already exists, then it is OPENED, NOT destroyed.

        Dim ByteCount As Long
        Dim AmountCopied As Long
        Dim FrontOffset As Long
        Dim BackOffset As Long
        Dim FrontFileNum As Long
        Dim BackFileNum As Long
        Dim j As Integer
        Dim tempBuf As String
        Dim BytesToCopy As Long
        Dim MinBytesToCopy As Integer

        FrontFile = FileAPI_GetUNCfileName(FrontFile)
        BackFile = FileAPI_GetUNCfileName(BackFile)

        ' createNewFile False opens an existing file only, so FrontFile must already exist. If the
        ' open fails, the function returns the Boolean default, False.
        FrontFileNum = FileAPI_OpenFile(FrontFile, False)
        If (FrontFileNum = 0) Then Exit Function

        'SET BYTE POSITIONS ON EACH FILE...
        If (FrontFileAppendOffset < 0) Then
            ' For a negative offset, writing starts at the current size of FrontFile, which
            ' extends the file.
            FrontOffset = FileAPI_GetFileSize(FrontFileNum) 'START AT END
        Else
            FrontOffset = FrontFileAppendOffset
        End If

        BackFileNum = FileAPI_OpenFile(BackFile, False)
        ' The front handle is closed before leaving, so a failed back open does not leave
        ' FrontFile open or unbalance FileAPI_OpenFileCount.
        If (BackFileNum = 0) Then
            FileAPI_CloseFile(FrontFileNum)
            Exit Function
        End If

        'GET THE FILE LENGTHS...
        If (BackFileFirstByte < 0) Then BackFileFirstByte = 0
        ' Any negative last byte means the whole rest of BackFile. Example: a 1000-byte file gives
        ' 999.
        If (BackFileLastByte < 0) Then BackFileLastByte = FileAPI_GetFileSize(BackFileNum) - 1
        BackOffset = BackFileFirstByte

        'START APPENDING THE BACK STRING TO THE FRONT STRING...
        ByteCount = BackFileLastByte - BackFileFirstByte + 1
        ' Chunk size. Example: a 70000-byte range copies two full chunks of 32766 (65532 bytes)
        ' and then a final chunk of 4468. A range of zero or negative length skips the loop and
        ' still returns True.
        MinBytesToCopy = 32766
        Do While AmountCopied < ByteCount
            ' This branch handles the last, partial chunk. It sets BytesToCopy to 0 after
            ' AmountCopied reaches ByteCount, which is harmless because the loop then ends.
            If (ByteCount < AmountCopied + MinBytesToCopy) Then
                tempBuf = New String(Chr(0), ByteCount - AmountCopied)
                FileAPI_GetString(BackFileNum, BackOffset, ByteCount - AmountCopied, tempBuf)
                FileAPI_PutString(FrontFileNum, FrontOffset, tempBuf)
                AmountCopied = AmountCopied + (ByteCount - AmountCopied)
                BytesToCopy = ByteCount - AmountCopied
            Else
                tempBuf = New String(Chr(0), MinBytesToCopy)
                FileAPI_GetString(BackFileNum, BackOffset, MinBytesToCopy, tempBuf)
                FileAPI_PutString(FrontFileNum, FrontOffset, tempBuf)
                AmountCopied = AmountCopied + MinBytesToCopy
                BytesToCopy = MinBytesToCopy
            End If
            ' Both offsets advance by the same amount, so each chunk lands directly after the
            ' previous one in FrontFile.
            FrontOffset = FrontOffset + BytesToCopy
            BackOffset = BackOffset + BytesToCopy
            j = j + 1
            If j > 50 Then j = 0
        Loop

        ' Both handles go back through FileAPI_CloseFile, keeping FileAPI_OpenFileCount balanced
        ' with the two opens.
        FileAPI_CloseFile(BackFileNum)
        FileAPI_CloseFile(FrontFileNum)

        ' Once both files are open, the result is True no matter what the individual reads and
        ' writes returned.
        Return True
    End Function

    ''' <summary>
    ''' Adds the long-path prefix without expanding the path. Examples: "C:\a\b.txt" becomes
    ''' "\\?\C:\a\b.txt", and "\\srv\share\f" becomes "\\?\UNC\srv\share\f". A name that already
    ''' carries either prefix is first reduced to its plain form and then prefixed again, so
    ''' applying this twice gives the same result. A relative name only gets "\\?\" put in front.
    ''' </summary>
    Function FileAPI_GetUNCfileName(ByVal inpFullFileName As String) As String
        'This function converts the given path and file name
        'into "UNC" form; i.e., the full path is always returned.
        'It is critical that the "raw" file system APIs always call
        'this function to process file names; otherwise the file
        'name will be difficult to manage under complex scenarios.
        inpFullFileName = Trim(inpFullFileName)
        ' UCase makes this test case-insensitive. The "\\?\" test below has no letters, so it
        ' needs none.
        If (UCase(Left(inpFullFileName, 8)) = "\\?\UNC\") Then
            'This is already a UNC file name.  Keep it.
            inpFullFileName = "\\" & Mid(inpFullFileName, 9)
        End If
        If (Left(inpFullFileName, 4) = "\\?\") Then
            'remove this header for now.
            inpFullFileName = Mid(inpFullFileName, 5)
        End If
        If (Left(inpFullFileName, 2) = "\\") Then
            FileAPI_GetUNCfileName = "\\?\UNC\" & Mid(inpFullFileName, 3)
        Else
            FileAPI_GetUNCfileName = "\\?\" & inpFullFileName
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Resets an open memory slot to length 0 and position 0, with a one-byte buffer. It returns
    ''' True only when the slot is in range and named; otherwise it returns the default, False.
    ''' </summary>
    Function FileMem_ZeroFile(ByVal hFile As Integer) As Boolean
        'Sets the memory file length to zero without affecting file pointer.
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                FileAPI_MemFiles(hFile).fileLength = 0
                FileAPI_MemFiles(hFile).filePos = 0
                ReDim FileAPI_MemFiles(hFile).fileBytes(0)
                Return True
            End If
        End If
        Exit Function
    End Function
    Public Function FileAPI_CloseFile(ByVal hFile As Long) As Boolean
        Dim pVal As Integer

        ' Unlike most checks here, this one also rejects negative handles, so -1 (the
        ' FileMem_OpenFile failure value) is never used as an index into the slots.
        If (hFile < FileAPI_MemCount) And (hFile > -1) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                FileMem_CloseFile(hFile)
                Return True
            End If
        End If

        pVal = 0
        Try
            ' Any exception from the call is ignored and leaves pVal at 0, so the result is then
            ' False.
            pVal = CloseHandle(hFile)
        Catch ex As Exception
        End Try
        If (pVal = 0) Then
            'This error may occur erroneously, so DO NOT REPORT IT!
        Else
            ' The counter drops only on a successful CloseHandle, which mirrors the open
            ' functions, where it rises only when a non-zero handle is returned.
            FileAPI_OpenFileCount = FileAPI_OpenFileCount - 1
        End If
        Return (pVal <> 0)
    End Function
    Private Sub PVT_FileAPI_ByteArrayToString(ByRef theByteArray() As Byte, ByVal firstByteIdx As Integer, ByVal theByteCount As Integer, ByRef retString As String)
        'The correct way to process bytes to strings is to make the conversion explicit EVERY TIME, so that
        ' no unexpected clipping occurs.
        'This forces the conversion to code page 1252 each time, the one PVT_FileAPI_StringToByteArray writes with,
        ' so that every byte comes back unchanged (under Mono Encoding.Default is UTF-8).
        retString = System.Text.Encoding.GetEncoding(1252).GetString(theByteArray, firstByteIdx, theByteCount)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads four bytes at fileOffset, or at the current position when it is -1, and combines them
    ''' with FileAPI_4BytesToLONG. There is no memory-slot branch here. retBytes starts zeroed, so
    ''' bytes missing at end of file count as 0. The result is the ReadFile success flag, not a byte
    ''' count.
    ''' </summary>
    Public Function FileAPI_GetINT32(ByVal hFile As Long, ByVal fileOffset As Long, ByRef retInteger As Int32) As Boolean
        Dim retBytes(0) As Byte
        Dim numBytesRead As Int32
        Dim fReadVal As Int32
        ReDim retBytes(3)
        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        fReadVal = ReadFile_NoUDT(hFile, retBytes, 4, numBytesRead, 0)
        retInteger = FileAPI_4BytesToLONG(retBytes(0), retBytes(1), retBytes(2), retBytes(3), 0, False)
        Return fReadVal <> 0
    End Function

    Public Function FileNum_IsMemFile(ByVal hFile As Long) As Boolean
        ' The same test that every routine in this file makes inline to choose the memory path.
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' The caller's byteArray is replaced by a new array sized to the count being read. Memory
    ''' files trim that count to what is left, while Win32 files keep the requested size.
    ''' </summary>
    Public Function FileAPI_GetBytes(ByVal hFile As Long, ByVal fileOffset As Long, ByVal readNumBytes As Integer, ByRef byteArray() As Byte) As Boolean
        'READS THE NUMBER OF READ BYTES STARTING AT fileOffset ZERO.  Returns false if EOF.
        'If readNumBytes=< 0 then this function reads the full BYTE ARRAY LEN.
        Dim readBytes As Integer
        Dim numBytesRead As Integer
        Dim fReadVal As Integer
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hFile).filePos
                ' A negative count reads as many bytes as the caller's array holds. A count of
                ' exactly 0 takes the Else branch below and only moves the position.
                If (readNumBytes < 0) Then
                    readNumBytes = byteArray.Length
                End If
                If (readNumBytes > 0) Then
                    Try
                        If (readNumBytes > FileAPI_MemFiles(hFile).fileLength - fileOffset) Then
                            If (readNumBytes <> 32000) Then
                                readNumBytes = readNumBytes
                            End If
                            ' Example: fileLength 100, offset 90, request 32 gives 10 bytes. At
                            ' offset 100 the count becomes 0 and an empty array comes back with
                            ' True. Past the end the count goes negative, the ReDim throws and the
                            ' result is False.
                            readNumBytes = FileAPI_MemFiles(hFile).fileLength - fileOffset
                        End If
                        ReDim byteArray(0 To readNumBytes - 1)
                        Array.Copy(FileAPI_MemFiles(hFile).fileBytes, fileOffset, byteArray, 0, readNumBytes)
                        ' Moves the slot position past the bytes read, so the next call with
                        ' offset -1 continues from there.
                        FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                Else
                    FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                    Return True
                End If
            End If
        End If

        ' For Win32 files, a count below 1 means the size of the caller's array.
        If (readNumBytes < 1) Then
            readNumBytes = -1
            readNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        End If
        'REAL FILE.
        numBytesRead = 0
        fReadVal = 0
        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        If (readNumBytes > 0) Then
            ReDim byteArray(0 To readNumBytes - 1)
            ' The array keeps the requested length even when fewer bytes were read, so the bytes
            ' past the end of file stay 0. ReadFile also reports success when it reads zero bytes
            ' at end of file.
            fReadVal = ReadFile_NoUDT(hFile, byteArray, readNumBytes, numBytesRead, 0)
        End If
        Return (fReadVal <> 0)
    End Function

    Public Function FileAPI_GetByte(ByVal hFile As Long, ByVal fileOffset As Long, ByRef retByte As Byte) As Boolean
        Dim numBytesRead As Integer
        Dim tempBytes(0 To 0) As Byte
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hFile).filePos
                ' For memory files, end of file is the one case that returns False, and it leaves
                ' both retByte and the position unchanged.
                If (fileOffset < FileAPI_MemFiles(hFile).fileLength) Then
                    retByte = FileAPI_MemFiles(hFile).fileBytes(fileOffset)
                    FileAPI_MemFiles(hFile).filePos = fileOffset + 1
                    Return True
                Else
                    Return False 'EOF
                End If
            End If
        End If
        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        Dim fReadVal As Integer
        ReDim tempBytes(0)
        ' For a Win32 file at end of file, ReadFile succeeds with nothing read, so retByte comes
        ' back as 0 and the result is True.
        fReadVal = ReadFile_NoUDT(hFile, tempBytes, 1, numBytesRead, 0)
        retByte = tempBytes(0)
        Return (fReadVal <> 0)
    End Function
    ''' <summary>
    ''' Works on a .NET Stream rather than a handle. Any offset other than -1 moves the stream there
    ''' first. If Read returns fewer bytes than asked, the unread tail stays 0 and becomes character
    ''' 0 in the string. The result is always True.
    ''' </summary>
    Public Function FileStream_GetString(ByVal fStream As System.IO.Stream, ByVal fileOffset As Long, ByVal readNumBytes As Integer, ByRef retString As String) As Boolean
        'READS THE REQUISITE NUMBER OF BYTES AND CONVERTS TO STRING.
        ' POSITIONS THE FILE AT THE END OF READ IF THE OFFSET IS GREATER THAN NEG ONE.
        Dim tStrByteArray(0 To readNumBytes - 1) As Byte
        If (fileOffset <> -1) Then
            fStream.Position = fileOffset
        End If
        fStream.Read(tStrByteArray, 0, tStrByteArray.Length)
        PVT_FileAPI_ByteArrayToString(tStrByteArray, 0, tStrByteArray.Length, retString)
        Return True
    End Function
    Public Function FileAPI_GetString(ByVal hFile As Long, ByVal fileOffset As Long, ByVal readNumBytes As Integer, ByRef retString As String) As Boolean
        'READS THE REQUISITE NUMBER OF BYTES AND CONVERTS TO STRING.
        ' POSITIONS THE FILE AT THE END OF READ IF THE OFFSET IS GREATER THAN NEG ONE.
        Dim tStrByteArray() As Byte
        Dim numBytesRead As Integer
        Dim fReadVal As Integer
        fReadVal = 0
        numBytesRead = 0
        If (readNumBytes < 1) Then
            ' A count below 1 reads as many bytes as the incoming retString has characters, so a
            ' caller can pass a pre-sized string. retString is cleared right after, so the length
            ' must be taken first.
            readNumBytes = Len(retString)
        End If
        retString = ""
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hFile).filePos
                If (readNumBytes > 0) Then
                    Try
                        If (readNumBytes > (FileAPI_MemFiles(hFile).fileLength - fileOffset)) Then
                            readNumBytes = (FileAPI_MemFiles(hFile).fileLength - fileOffset)
                        End If
                        ' Converts straight from the slot buffer, with no copy, after the count
                        ' has been trimmed to the bytes left, as in FileAPI_GetBytes.
                        PVT_FileAPI_ByteArrayToString(FileAPI_MemFiles(hFile).fileBytes, CInt(fileOffset), readNumBytes, retString)
                        FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                        Return True
                    Catch ex As Exception
                        retString = ""
                        Return False
                    End Try
                Else
                    FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                    Return True
                End If
            End If
        End If
        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        If (readNumBytes > 0) Then
            ReDim tStrByteArray(0 To readNumBytes - 1)
            fReadVal = ReadFile_NoUDT(hFile, tStrByteArray, readNumBytes, numBytesRead, 0)
            ' Only the bytes actually read are converted, so near end of file the string is
            ' shorter than the count requested. In this, it differs from FileAPI_GetBytes.
            PVT_FileAPI_ByteArrayToString(tStrByteArray, 0, numBytesRead, retString)
        End If
        Return (fReadVal <> 0)
    End Function

    Public Function FileAPI_IsEOF(ByVal hfile As Long) As Boolean
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                Return (FileAPI_MemFiles(hfile).filePos >= FileAPI_MemFiles(hfile).fileLength)
            End If
        End If
        Dim fileLen As Long
        Dim filePos As Long
        ' For Win32 files this takes two calls: one for the size and one for the pointer, read
        ' without moving it. The file counts as at its end once the pointer reaches the size.
        fileLen = FileAPI_GetFileSize(hfile)
        filePos = FileAPI_GetCurrentOffset(hfile)
        Return (filePos >= fileLen)
    End Function

    Public Function FileAPI_PutBytes(ByVal hfile As Long, ByVal fileOffset As Long, ByVal writeNumBytes As Integer, ByRef byteArray() As Byte) As Boolean
        'WRITES BYTE ARRAY.
        Dim numBytesWritten As Integer
        Dim fWriteVal As Integer
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hfile).filePos
                ' Grows the buffer so the write fits, plus 100000 spare bytes so small writes do
                ' not reallocate each time. Example: buffer length 10, writing 5 bytes at offset 8
                ' gives last index 12, so the buffer becomes indexes 0 to 100012.
                If (fileOffset + writeNumBytes - 1 >= FileAPI_MemFiles(hfile).fileBytes.Length) Then
                    ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(0 To fileOffset + writeNumBytes - 1 + 100000)
                End If
                If (fileOffset + writeNumBytes - 1 < FileAPI_MemFiles(hfile).fileBytes.Length) Then
                    Array.Copy(byteArray, 0, FileAPI_MemFiles(hfile).fileBytes, fileOffset, writeNumBytes)
                    FileAPI_MemFiles(hfile).filePos = fileOffset + writeNumBytes
                    ' fileLength only grows. Overwriting bytes in the middle leaves it unchanged,
                    ' while writing past the end moves it to the end of the write.
                    If (FileAPI_MemFiles(hfile).fileLength < fileOffset + writeNumBytes) Then FileAPI_MemFiles(hfile).fileLength = fileOffset + writeNumBytes
                    Return True
                Else
                    Return False
                End If
            End If
        End If

        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hfile, fileOffset)
        End If
        ' Only the Win32 path fills in a count below 1 with the whole array. The memory path uses
        ' writeNumBytes as given.
        If (writeNumBytes < 1) Then
            writeNumBytes = -1
            writeNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        End If
        'REAL FILE
        numBytesWritten = 0
        fWriteVal = 0
        If (writeNumBytes > 0) Then
            fWriteVal = WriteFile_NoUDT(hfile, byteArray, writeNumBytes, numBytesWritten, 0)
        End If
        ' WriteFile's Integer result converts to Boolean: nonzero, meaning success, becomes True.
        Return fWriteVal
    End Function
    Public Function FileAPI_PutByte(ByVal hfile As Long, ByVal fileOffset As Long, ByVal outByte As Byte) As Boolean
        'WRITES ONE BYTE.
        Dim numBytesWritten As Integer
        Dim fWriteVal As Integer
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hfile).filePos
                ' Same growth rule as FileAPI_PutBytes. Example: writing at offset 50 in a 10-byte
                ' buffer resizes it to indexes 0 to 100050.
                If (fileOffset > FileAPI_MemFiles(hfile).fileBytes.Length - 1) Then ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(0 To fileOffset + 100000)
                If (fileOffset < FileAPI_MemFiles(hfile).fileBytes.Length) Then
                    FileAPI_MemFiles(hfile).fileBytes(fileOffset) = outByte
                    FileAPI_MemFiles(hfile).filePos = fileOffset + 1
                    If (FileAPI_MemFiles(hfile).fileLength < fileOffset + 1) Then FileAPI_MemFiles(hfile).fileLength = fileOffset + 1
                    Return True
                Else
                    Return False
                End If
            End If
        End If

        If (fileOffset > -1) Then
            FileAPI_SetFileOffset(hfile, fileOffset)
        End If
        Dim tempBytes(0) As Byte
        tempBytes(0) = outByte
        'REAL FILE
        numBytesWritten = 0
        fWriteVal = 0
        fWriteVal = WriteFile_NoUDT(hfile, tempBytes, 1, numBytesWritten, 0)
        Return fWriteVal
    End Function
    Public Function FileStreams_AppendString(ByVal fStreamList As List(Of System.IO.Stream), ByVal writeString As String) As Boolean
        'WRITES THE STRING AS BYTES TO EACH GIVEN STREAM AT THE END.
        Dim retBytes(0) As Byte
        Dim txtStr As String
        Dim s As Integer
        Dim i As Integer
        txtStr = writeString
        ' The string is converted once, and the same bytes go to every stream in the list.
        PVT_FileAPI_StringToByteArray(txtStr, retBytes, s)
        For i = 0 To fStreamList.Count - 1
            ' Each stream is moved to its own current end before writing, so streams of different
            ' lengths are each appended to.
            fStreamList(i).Position = fStreamList(i).Length
            fStreamList(i).Write(retBytes, 0, retBytes.Length)
        Next i
        Return True
    End Function
    Public Function FileStream_PutString(ByVal fStream As System.IO.Stream, ByVal fileOffset As Long, ByVal writeString As String) As Boolean
        'WRITES THE STRING AS BYTES.  POSITIONS THE FILE AT THE END OF WRITE
        'IF THE OFFSET IS GREATER THAN NEG ONE.
        'NOTE:  IF THE OFFSET IS NEG ONE, THE POSITION IS TAKEN TO BE WHEREVER THE FILE
        '       POINTER IS CURRENTLY.
        Dim retBytes(0) As Byte
        Dim txtStr As String
        Dim s As Integer
        ' An offset of -1 writes at the stream's current position. Any other value moves the
        ' stream there first.
        If (fileOffset <> -1) Then fStream.Position = fileOffset
        txtStr = writeString
        PVT_FileAPI_StringToByteArray(txtStr, retBytes, s)
        fStream.Write(retBytes, 0, retBytes.Length)
        Return True
    End Function
    Public Function FileAPI_PutString(ByVal hfile As Long, ByVal fileOffset As Long, ByVal writeString As String) As Boolean
        'WRITES THE STRING AS BYTES.  POSITIONS THE FILE AT THE END OF WRITE
        'IF THE OFFSET IS GREATER THAN NEG ONE.
        Dim retBytes(0) As Byte
        Dim s As Integer
        Dim numBytesWritten As Integer
        Dim fWriteVal As Integer

        PVT_FileAPI_StringToByteArray(writeString, retBytes, s)
        ' An empty string returns True without moving the file pointer or the slot position.
        If (s = 0) Then
            'Zero length string.
            Return True
        End If
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                Return FileAPI_PutBytes(hfile, fileOffset, s, retBytes)
            End If
        End If

        If (fileOffset > -1) Then
            FileAPI_PutString = FileAPI_SetFileOffset(hfile, fileOffset)
        End If
        fWriteVal = WriteFile_NoUDT(hfile, retBytes, s, numBytesWritten, 0)
        ' The returned value is the WriteFile result, which replaces the seek result stored above.
        Return fWriteVal
    End Function

    Public Function FileAPI_GetCurrentOffset(ByVal hfile As Long) As Long
        'RETURNS THE CURRENT POSITION OF THE FILE POINTER.
        Dim retPos As Long
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                Return FileAPI_MemFiles(hfile).filePos
            End If
        End If

        Dim llRet As Integer
        Dim pllCurrentValue As ULong
        ' Moving 0 bytes from the current position reports where the pointer is without changing
        ' it.
        llRet = SetFilePointerEx(hfile, 0&, pllCurrentValue, 1) 'FILE_CURRENT
        retPos = pllCurrentValue
        Return retPos
    End Function

    ''' <summary>
    ''' Memory-file line reader behind the two ReadLine functions. inpFLen works as an absolute end
    ''' offset, and the found index is handled as an absolute position in fileBytes. Example: bytes
    ''' "ab" followed by CR LF, offset 0, EOL CR LF: the match at 2 gives a 2-byte line, and filePos
    ''' becomes 4. With no match, the line runs to inpFLen and the position is set there.
    ''' </summary>
    Public Function FileMem_ReadLineFromBinaryFile(ByVal hFile As Integer, ByVal inpFoffset As Long, ByVal inpFLen As Long, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        'ReadLineFromBinaryFile:  Reads bytes until the given EOLstring is found.  If EOLstring is not found, then everything to the end of file is returned.
        Dim foundOffset As Integer
        Dim llen As Integer
        Dim inpBytes() As Byte
        retLineStr = ""
        If (inpFoffset < 0) Then inpFoffset = FileAPI_MemFiles(hFile).filePos
        If (inpFLen < 1) Then inpFLen = FileAPI_MemFiles(hFile).fileLength
        llen = Len(EOLstring)
        foundOffset = ArrayB_FindStr(FileAPI_MemFiles(hFile).fileBytes, inpFoffset, inpFLen, EOLstring, CompareMethod.Binary)
        If (foundOffset = -1) Then
            foundOffset = inpFLen
            FileAPI_SetFileOffset(hFile, foundOffset)
        Else
            FileAPI_SetFileOffset(hFile, foundOffset + llen)
        End If
        ' A match right at the start offset gives an empty line with True, and the position still
        ' moves past the EOL.
        If Not (foundOffset = inpFoffset) Then
            Dim infLen As Integer
            infLen = foundOffset - inpFoffset
            ReDim inpBytes(0 To infLen - 1)
            Array.Copy(FileAPI_MemFiles(hFile).fileBytes, inpFoffset, inpBytes, 0, inpBytes.Length)
            infLen = inpBytes.Length
            retLineStr = ArrayB_GetString(inpBytes, 0, infLen)
            Return True
        Else
            retLineStr = ""
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads growing chunks of 500, 1000, 2000 bytes and so on until the EOL appears, collecting
    ''' the bytes in ReadBytes. A memory-file handle is passed on to FileMem_ReadLineFromBinaryFile.
    ''' As in that function, inpFLen is an end offset, and a value below 1 means the file size.
    ''' </summary>
    Public Function FileAPI_ReadLineFromBinaryFile_FASTER(ByVal hFile As Long, ByVal inpFoffset As Long, ByVal inpFLen As Long, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        'ReadLineFromBinaryFile:  Reads bytes until the given EOLstring is found.  If EOLstring is not found, then everything to the end of file is returned.
        Dim foundOffset As Integer
        Dim llen As Integer
        Dim inpBytes() As Byte

        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                'IS A MEM FILE.
                Return FileMem_ReadLineFromBinaryFile(hFile, inpFoffset, inpFLen, EOLstring, retLineStr)
            End If
        End If

        retLineStr = ""
        If (inpFoffset < 0) Then inpFoffset = FileAPI_GetCurrentOffset(hFile)
        If (inpFLen < 1) Then inpFLen = FileAPI_GetFileSize(hFile)
        llen = Len(EOLstring)
        FileAPI_ReadLineFromBinaryFile_FASTER = True

        Dim newPos As Long
        newPos = inpFoffset
        Dim lenToRead As Integer
        lenToRead = 500
        Dim tempBytes(0 To 0) As Byte
        Dim ReadBytes(0 To lenToRead - 1) As Byte
        Dim lRB As Integer
        Dim copyLen As Integer
        Do
            If (newPos >= inpFLen) Then
                'END OF FILE.  RETURN WHAT WAS READ.
                retLineStr = ArrayB_GetString(ReadBytes, 0, lRB)
                Exit Do
            End If
            FileAPI_GetBytes(hFile, newPos, lenToRead, tempBytes)
            ' Cuts the chunk at inpFLen. This also removes the zero padding that FileAPI_GetBytes
            ' leaves past end of file, so the search cannot match in it.
            If (tempBytes.Length > inpFLen - newPos) Then ReDim Preserve tempBytes(0 To CInt(inpFLen - newPos) - 1)
            foundOffset = ArrayB_FindStr(tempBytes, 0, tempBytes.Length, EOLstring, CompareMethod.Binary)
            ' foundOffset is an index inside the current chunk. Above 0 means the line ends
            ' partway into it, 0 means the EOL begins the chunk, and anything else means no match.
            If (foundOffset > 0) Then
                'MATCH.  ADD MATCH AND BREAK.
                ReDim Preserve ReadBytes(0 To lRB - 1 + foundOffset)
                Array.Copy(tempBytes, 0, ReadBytes, lRB, foundOffset)
                lRB = ReadBytes.Length
                retLineStr = ArrayB_GetString(ReadBytes, 0, lRB)
                Exit Do
            ElseIf (foundOffset = 0) Then
                'EMPTY STRING.
                retLineStr = ArrayB_GetString(ReadBytes, 0, lRB)
                Exit Do
            Else
                'NO MATCH.  COPY THE STRING UP TO THE PART THAT THE NEXT READ COVERS AGAIN.
                copyLen = Math.Max(0, Math.Min(tempBytes.Length, lenToRead - llen + 1))
                ReDim Preserve ReadBytes(0 To lRB - 1 + copyLen)
                Array.Copy(tempBytes, 0, ReadBytes, lRB, copyLen)
                lRB = ReadBytes.Length
                newPos = newPos + lenToRead - llen + 1
                lenToRead = lenToRead * 2
            End If
        Loop
        ' The new position is the start plus the line length plus the EOL length. This counts one
        ' character for each byte read.
        FileAPI_SetFileOffset(hFile, inpFoffset + Len(retLineStr) + llen)
        Exit Function
    End Function

    ''' <summary>
    ''' String-based version of the line reader. It reads fixed 500-byte chunks with
    ''' FileAPI_GetString and searches with InStr, whose 1-based result makes 1 mean the EOL opens
    ''' the chunk. A memory-file handle goes to FileMem_ReadLineFromBinaryFile.
    ''' </summary>
    Public Function FileAPI_ReadLineFromBinaryFile(ByVal hfile As Long, ByVal inpFoffset As Long, ByVal inpFLen As Long, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        'ReadLineFromBinaryFile:  Reads bytes until the given EOLstring is found.  If EOLstring is not found, then everything to the end of file is returned.
        Dim foundOffset As Integer
        Dim llen As Integer

        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                Return FileMem_ReadLineFromBinaryFile(hfile, inpFoffset, inpFLen, EOLstring, retLineStr)
            End If
        End If

        retLineStr = ""
        If (inpFoffset < 0) Then inpFoffset = FileAPI_GetCurrentOffset(hfile)
        If (inpFLen < 1) Then inpFLen = FileAPI_GetFileSize(hfile)
        llen = Len(EOLstring)
        FileAPI_ReadLineFromBinaryFile = True


        Dim newPos As Long
        newPos = inpFoffset
        Dim lenToRead As Integer
        lenToRead = 500
        Dim tempString As String = ""
        Do While (newPos <= inpFLen)
            FileAPI_GetString(hfile, newPos, lenToRead, tempString)
            foundOffset = InStr(1, tempString, EOLstring, CompareMethod.Binary)
            If (foundOffset > 1) Then
                'MATCH.  ADD MATCH AND BREAK.
                retLineStr = retLineStr & Left(tempString, foundOffset - 1)
                Exit Do
            ElseIf (foundOffset = 1) Then
                'EMPTY STRING.
                retLineStr = retLineStr
                Exit Do
            Else
                'NO MATCH.  COPY ENTIRE STRING.
                retLineStr = retLineStr & Left(tempString, lenToRead - llen + 1)
                newPos = newPos + lenToRead - llen + 1
            End If
        Loop
        FileAPI_SetFileOffset(hfile, inpFoffset + Len(retLineStr) + llen)
        Exit Function
    End Function
    Public Function FileAPI_GetFileSize(ByVal hFile As Long) As Long
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                Return FileAPI_MemFiles(hFile).fileLength
            End If
        End If
        Dim fileSizeLow As Long
        Dim bRet As Boolean
        fileSizeLow = -1
        ' GetFileSizeEx fills in the 64-bit size directly, so files over 4 GB report their full
        ' length.
        bRet = GetFileSizeEx(hFile, fileSizeLow)
        Return fileSizeLow
    End Function
    ''' <summary>
    ''' Writes the first fileLength bytes of an open memory slot to theFileName through a file
    ''' number from FileNum_OpenOUTPUT, then closes that file. The slot itself stays open and
    ''' unchanged. The result is True only if WriteFile succeeded and wrote every byte.
    ''' </summary>
    Public Function FileMem_CommitToDisk(ByVal hfile As Integer, ByVal theFileName As String) As Boolean
        Dim hFileNum As Long
        Dim fOK As Boolean
        Dim numBytesWritten As Integer
        Dim fWriteVal As Integer

        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                'Copy the file to disk.
                fOK = FileNum_OpenOUTPUT(theFileName, hFileNum)
                If Not fOK Then Return False
                fWriteVal = WriteFile_NoUDT(hFileNum, FileAPI_MemFiles(hfile).fileBytes, FileAPI_MemFiles(hfile).fileLength, numBytesWritten, 0)
                FileNum_Close(hFileNum)
                Return (fWriteVal <> 0) And (numBytesWritten = FileAPI_MemFiles(hfile).fileLength)
            End If
        End If
        Return False
    End Function
    Public Sub FileMem_CloseFile(ByVal hfile As Integer)
        FileMem_ZeroFile(hfile)
        ' Clearing fileName is what makes every routine here stop treating the handle as a memory
        ' file. It happens before the flag is released, so a thread that claims the slot next
        ' cannot have its new name wiped.
        FileAPI_MemFiles(hfile).fileName = ""
        Threading.Interlocked.Exchange(FileAPI_MemFiles(hfile).fileActiveFlag, 0)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Claims the first free slot from 1 to FileAPI_MemCount-1 and returns its number; slot 0 is
    ''' never handed out. It returns -1 when every slot is taken.
    ''' </summary>
    Public Function FileMem_OpenFile(ByVal theFileName As String, ByVal maxSizeBytes As UInt32) As Integer
        Dim hfile As Integer
        FileMem_OpenFile = -1
        For hfile = 1 To FileAPI_MemCount - 1
            ' CompareExchange sets the flag from 0 to 1 atomically, so two threads cannot claim
            ' the same slot.
            If (Threading.Interlocked.CompareExchange(FileAPI_MemFiles(hfile).fileActiveFlag, 1, 0) = 0) Then
                'Is a free mem file.
                FileAPI_MemFiles(hfile).fileName = theFileName
                FileMem_OpenFile = hfile
                ' maxSizeBytes is only the starting capacity: 1000 gives indexes 0 to 999, and
                ' writes past that grow the buffer. With 0, the slot keeps the state
                ' FileMem_CloseFile left, which is length 0 with a one-byte buffer.
                If (maxSizeBytes > 0) Then
                    ReDim FileAPI_MemFiles(hfile).fileBytes(0 To maxSizeBytes - 1)
                    FileAPI_MemFiles(hfile).fileLength = 0
                    FileAPI_MemFiles(hfile).filePos = 0
                End If
                Exit Function
            End If
        Next hfile
        Return -1
    End Function
    Function FileAPI_OpenFile(ByVal theFileName As String, ByVal createNewFile As Boolean) As Long
        Dim args1(0) As Byte
        Dim hFile As IntPtr
        Dim CreationDisposition As Integer

        UDT_InitSECURITY_ATTRIBUTES(args1)
        If (createNewFile) Then
            ' Disposition 2 (CREATE_ALWAYS) creates the file or truncates an existing one to zero
            ' length, and 3 (OPEN_EXISTING) fails if the file is missing.
            CreationDisposition = 2
        Else
            CreationDisposition = 3
        End If
        theFileName = FileAPI_GetUNCfileName(theFileName)
        ' Opens for reading and writing, while other handles may still read and write the file
        ' (share mode 3).
        hFile = CreateFile_NoUDT(theFileName, &HC0000000, 3, IntPtr.Zero, CreationDisposition, 0, IntPtr.Zero)
        If hFile = New IntPtr(-1) Then hFile = System.IntPtr.Zero
        If hFile <> System.IntPtr.Zero Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        ' A failed open returns 0, and the handle's numeric value is returned as a Long.
        FileAPI_OpenFile = hFile.ToInt64()
        Exit Function
    End Function
    Function FileAPI_OpenFile_READONLY(ByVal theFileName As String, ByVal createNewFile As Boolean) As Long
        Dim args1(0) As Byte
        Dim hFile As IntPtr
        Dim CreationDisposition As Integer

        UDT_InitSECURITY_ATTRIBUTES(args1)
        If (createNewFile) Then
            CreationDisposition = 2
        Else
            CreationDisposition = 3
        End If
        theFileName = FileAPI_GetUNCfileName(theFileName)
        ' Read access only, with the same sharing as FileAPI_OpenFile. Writes through this handle
        ' fail.
        hFile = CreateFile_NoUDT(theFileName, GENERIC_READ, 3, IntPtr.Zero, CreationDisposition, 0, IntPtr.Zero)
        If hFile = New IntPtr(-1) Then hFile = System.IntPtr.Zero
        If Not (hFile = System.IntPtr.Zero) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        FileAPI_OpenFile_READONLY = hFile.ToInt64()
        Exit Function
    End Function
    Function FileAPI_OpenFile_LockAll(ByVal theFileName As String, ByVal createNewFile As Boolean) As Long
        Dim args1(0) As Byte
        Dim hFile As IntPtr
        Dim CreationDisposition As Integer

        UDT_InitSECURITY_ATTRIBUTES(args1)
        If (createNewFile) Then
            CreationDisposition = 2
        Else
            CreationDisposition = 3
        End If
        theFileName = FileAPI_GetUNCfileName(theFileName)
        ' Share mode 0 lets no other handle open the file while this one is held.
        hFile = CreateFile_NoUDT(theFileName, &HC0000000, 0, IntPtr.Zero, CreationDisposition, 0, IntPtr.Zero)
        If hFile = New IntPtr(-1) Then hFile = System.IntPtr.Zero
        If Not (hFile = System.IntPtr.Zero) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        FileAPI_OpenFile_LockAll = hFile.ToInt64()
        Exit Function
    End Function
    Public Function FileAPI_SetFileSize(ByVal hfile As Long, ByVal fileLength As Long) As Boolean
        Dim checkVal As Integer
        If (hfile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hfile).fileName <> "") Then
                'IS A MEM FILE.
                If (fileLength = 0) Then
                    ' A length of 0 keeps a one-byte buffer, matching the state FileMem_ZeroFile
                    ' leaves.
                    ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(0)
                Else
                    ' The buffer is resized to exactly the new length. Growing adds zero bytes,
                    ' and shrinking drops the tail and the spare capacity.
                    ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(0 To fileLength - 1)
                End If
                FileAPI_MemFiles(hfile).fileLength = fileLength
                ' The position moves to the new end, as the Win32 path below also leaves the
                ' pointer there.
                FileAPI_MemFiles(hfile).filePos = fileLength
                Return True
            End If
        End If
        'SET THE FILE TO THE GIVEN LENGTH...
        checkVal = SetFilePointerEx(hfile, fileLength, 0&, 0) 'FILE_BEGIN
        ' SetEndOfFile cuts or extends the file at the pointer placed just above. The result
        ' reflects only this second call.
        checkVal = SetEndOfFile(hfile)
        Return checkVal
    End Function
    Public Function FileNum_SetFileSize(ByVal theFileNumber As Long, ByVal fileLength As Long) As Boolean
        Dim didOK As Boolean
        didOK = False
        didOK = FileAPI_SetFileSize(theFileNumber, fileLength)
        If Not (didOK) Then
            ' A failed resize raises an error, so a caller gets an exception instead of False. Any
            ' return that does happen is True.
            Err.Raise(-2147220991, , "Error in FileNum_SetFileSize.  FileNum=" & CStr(theFileNumber) & " NewSize=" & CStr(fileLength))
        End If
        Return didOK
    End Function

    Public Function FileAPI_SetFileOffset(ByVal hFile As Long, ByVal fileOffset As Long) As Boolean
        Dim checkVal As Integer
        Dim pllCurrentValue As ULong
        If (hFile < FileAPI_MemCount) Then
            If (FileAPI_MemFiles(hFile).fileName <> "") Then
                'IS A MEM FILE.
                FileAPI_MemFiles(hFile).filePos = fileOffset
                If (FileAPI_MemFiles(hFile).filePos > FileAPI_MemFiles(hFile).fileLength + 1) Then FileAPI_MemFiles(hFile).filePos = FileAPI_MemFiles(hFile).filePos
                Return True
            End If
        End If
        ' Seeks from the start of the file. The Integer result converts to Boolean, so nonzero
        ' gives True.
        checkVal = SetFilePointerEx(hFile, fileOffset, pllCurrentValue, 0) 'FILE_BEGIN
        Return checkVal
    End Function

End Module
