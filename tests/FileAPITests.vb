' modFileAPI reads and writes files through kernel32 (under Mono the stand-in of stubs/win32).
' File offsets of the FileNum_ functions are 1-based.
Public Class FileAPITests

    Private Shared Function NewFile(bytes As Byte()) As String
        Dim fn = modFileAPI.TempFile_GetTempFile()
        File.WriteAllBytes(fn, bytes)
        Return fn
    End Function

    Private Shared Function Counting(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        For i = 0 To n - 1
            b(i) = CByte(i And &HFF)
        Next
        Return b
    End Function

    <Fact>
    Public Sub OpenBinary_ReadsBytesAtOffset_AndFileSize()
        ' A name with a space and a non-ASCII letter, as a user's file may have.
        Dim fn = Path.Combine(Path.GetTempPath(), "Druck Ü " & Guid.NewGuid().ToString("N") & ".afp")
        File.WriteAllBytes(fn, Counting(300))
        Dim fNum As Long
        Assert.True(modFileAPI.FileNum_OpenBINARY(fn, fNum))
        Assert.False(modFileAPI.FileNum_IsMemFile(fNum))
        Assert.Equal(300L, modFileAPI.FileNum_GetFileSize(fNum))
        Dim b(0) As Byte
        modFileAPI.FileNum_Binary_GetBytes(fNum, 261, 4, b)
        Assert.Equal(New Byte() {4, 5, 6, 7}, b)
        Assert.Equal(265L, modFileAPI.FileNum_GetCurrentOffset(fNum))
        ' Offset -1 reads on from the current position.
        modFileAPI.FileNum_Binary_GetBytes(fNum, -1, 2, b)
        Assert.Equal(New Byte() {8, 9}, b)
        modFileAPI.FileNum_Close(fNum)
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub OpenOutput_WritesReadsBack_AndSetsFileSize()
        Dim fn = NewFile({1, 2, 3})
        Dim fNum As Long
        ' OpenOUTPUT makes the file anew, empty.
        modFileAPI.FileNum_OpenOUTPUT(fn, fNum)
        Assert.Equal(0L, modFileAPI.FileNum_GetFileSize(fNum))
        modFileAPI.FileNum_Binary_PutBytes(fNum, 1, {&H5A, &H0, &H8, &HD3, &HA8, &HA8, &H0, &H0, &H0})
        modFileAPI.FileNum_Binary_PutString(fNum, 7, "AB")
        Dim b(0) As Byte
        modFileAPI.FileNum_Binary_GetBytes(fNum, 4, 5, b)
        Assert.Equal(New Byte() {&HD3, &HA8, &HA8, &H41, &H42}, b)
        modFileAPI.FileNum_SetFileSize(fNum, 6)
        Assert.Equal(6L, modFileAPI.FileNum_GetFileSize(fNum))
        modFileAPI.FileNum_Close(fNum)
        Assert.Equal(New Byte() {&H5A, &H0, &H8, &HD3, &HA8, &HA8}, File.ReadAllBytes(fn))
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub OpenReadOnly_LoadsSmallFileIntoMemory_LargerStaysOnDisk()
        Dim fn = NewFile(Text.Encoding.ASCII.GetBytes("first line" & vbCrLf & "second" & vbCrLf))
        Dim fNum As Long
        modFileAPI.FileNum_OpenBINARY_ReadOnly(fn, fNum)
        Assert.True(modFileAPI.FileNum_IsMemFile(fNum))
        Assert.Equal(20L, modFileAPI.FileNum_GetFileSize(fNum))
        Dim line As String = ""
        modFileAPI.FileNum_Input_GetLineString(fNum, 1, line)
        Assert.Equal("first line", line)
        modFileAPI.FileNum_Input_GetLineString(fNum, -1, line)
        Assert.Equal("second", line)
        modFileAPI.FileNum_Close(fNum)
        Assert.False(modFileAPI.FileNum_IsMemFile(fNum))

        ' At or above maxBytesToLoadInRAM the file is read from disk.
        modFileAPI.FileNum_OpenBINARY_ReadOnly(fn, fNum, 20)
        Assert.False(modFileAPI.FileNum_IsMemFile(fNum))
        modFileAPI.FileNum_Input_GetLineString(fNum, 13, line)
        Assert.Equal("second", line)
        modFileAPI.FileNum_Close(fNum)
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub MemoryFile_IsWrittenToDiskOnCommit()
        ' As modTTF builds a font: in memory, sized, then committed to disk.
        Dim fn = NewFile({})
        Dim fNum As Long
        Assert.True(modFileAPI.FileNum_OpenBINARY_InMemory("mem:\" & fn, fNum, 16))
        Assert.True(modFileAPI.FileNum_IsMemFile(fNum))
        modFileAPI.FileNum_SetFileSize(fNum, 4)
        modFileAPI.FileNum_Binary_PutBytes(fNum, 3, {&HAA, &HBB, &HCC})
        Assert.Equal(5L, modFileAPI.FileNum_GetFileSize(fNum))
        Assert.True(modFileAPI.FileMem_CommitToDisk(fNum, fn))
        modFileAPI.FileNum_Close(fNum)
        Assert.Equal(New Byte() {0, 0, &HAA, &HBB, &HCC}, File.ReadAllBytes(fn))
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub AppendFileWithFile_CopiesByteRanges()
        ' As Change IMM rebuilds an AFP file: the bytes before a field, then the bytes after it.
        Dim src = NewFile({&H5A, &H0, &H10, &HD3, &HAB, &HCC, &HF1, &HF2, &HFF, &H80})
        Dim dst = modFileAPI.TempFile_GetTempFile()
        Assert.True(modFileAPI.FileNum_AppendFileWithFile(dst, src, 1, 4, -1))
        Assert.True(modFileAPI.FileNum_AppendFileWithFile(dst, src, 8, -1, -1))
        Assert.Equal(New Byte() {&H5A, &H0, &H10, &HD3, &HF2, &HFF, &H80}, File.ReadAllBytes(dst))
        File.Delete(src)
        File.Delete(dst)
    End Sub

    <Fact>
    Public Sub MissingFile_OpenRaisesAnError()
        Dim fn = Path.Combine(Path.GetTempPath(), "missing-" & Guid.NewGuid().ToString("N") & ".afp")
        Dim fNum As Long
        Assert.ThrowsAny(Of Exception)(Sub() modFileAPI.FileNum_OpenBINARY_ReadOnly(fn, fNum))
        Assert.ThrowsAny(Of Exception)(Sub() modFileAPI.FileNum_OpenBINARY(fn, fNum))
        Assert.False(File.Exists(fn))
    End Sub

    <Fact>
    Public Sub IPDS_FindsFirstField_AndReadsIt()
        ' Three bytes of other data, then STM (length 6) and NOP (length 4): each field a 2-byte
        ' big-endian length and a 2-byte type D6xx.
        Dim fn = NewFile({&H0, &H1, &H2, &H0, &H6, &HD6, &HE4, &H1, &H2, &H0, &H4, &HD6, &H3})
        Dim offset = modIPDS.IPDSfile_FindFirstFieldOffset(fn)
        Assert.Equal(4L, offset)
        Dim fieldType, fieldLen As Integer
        Assert.True(modIPDS.IPDSfile_ReadField(fn, offset, fieldType, fieldLen))
        Assert.Equal(modIPDS.IPDS_STM, fieldType)
        Assert.Equal(6, fieldLen)
        Assert.True(modIPDS.IPDSfile_ReadField(fn, offset + fieldLen, fieldType, fieldLen))
        Assert.Equal(modIPDS.IPDS_NOP, fieldType)
        Assert.Equal(-1L, modIPDS.IPDSfile_FindFirstFieldOffset(fn & ".missing"))
        File.Delete(fn)
    End Sub

End Class
