' modFileAPI reads and writes files through kernel32 (the stand-in of stubs/win32 under Mono).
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
        Dim fn = NewFile(Counting(300))
        Dim fNum As Long
        Assert.True(modFileAPI.FileNum_OpenBINARY(fn, fNum))
        Assert.False(modFileAPI.FileNum_IsMemFile(fNum))
        Assert.Equal(300L, modFileAPI.FileNum_GetFileSize(fNum))
        Dim b(0) As Byte
        modFileAPI.FileNum_Binary_GetBytes(fNum, 261, 4, b)
        Assert.Equal(New Byte() {4, 5, 6, 7}, b)
        ' 1-based, just past the bytes read.
        Assert.Equal(265L, modFileAPI.FileNum_GetCurrentOffset(fNum))
        modFileAPI.FileNum_Close(fNum)
        File.Delete(fn)
    End Sub

End Class
