Imports AFPexplorer

' clsAFP, part 1: reading structured fields, EBCDIC text, explanations and code tables.
Public Class AFPReaderTests

    Private ReadOnly AFP As New clsAFP

    ' One structured field: 0x5A, length, identifier, flags, 2 reserved bytes, data.
    Private Shared Function SF(id As Integer, data As Byte(), Optional flags As Byte = 0) As Byte()
        Dim len = 8 + data.Length
        Dim b As New List(Of Byte) From {&H5A, CByte(len >> 8), CByte(len And &HFF),
                                         CByte(id >> 16), CByte((id >> 8) And &HFF), CByte(id And &HFF), flags, 0, 0}
        b.AddRange(data)
        Return b.ToArray()
    End Function

    Private Shared Function Cat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    Private Shared Function Ebc(s As String) As Byte()
        ' code page 500 for the letters, digits and blank used here
        Return Text.Encoding.GetEncoding(500).GetBytes(s)
    End Function

    ' Writes the AFP file and opens it the way modFileAPI opens a small file: as a memory file.
    Private Shared Function OpenAFP(bytes As Byte()) As Long
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, bytes)
        Dim fileBytes = IO.File.ReadAllBytes(path)
        IO.File.Delete(path)
        Dim fn As Long = modFileAPI.FileMem_OpenFile("MEM:\" & path, CUInt(fileBytes.Length))
        modFileAPI.FileAPI_PutBytes(fn, 0, fileBytes.Length, fileBytes)
        Return fn
    End Function

    Private Shared ReadOnly Doc As Byte() = Cat(SF(&HD3A8A8, Ebc("DOC1    ")), SF(&HD3A8AF, Ebc("PAGE1   ")),
                                                 SF(&HD3EE9B, {&H2B, &HD3, &H4, &HC6, 0, 100}),
                                                 SF(&HD3A9AF, {}), SF(&HD3A9A8, {}))

    <Fact>
    Public Sub ReadField_WalksTheFieldsInOrder_WithTheirNames()
        Dim fn = OpenAFP(Doc)
        Dim offset As Long = 1, fType As Integer, fLen As Integer, chained As Boolean
        Dim seen As New List(Of String)
        Dim indent As Integer = 0
        While AFP.AFPfile_ReadField("", offset, fType, fLen, fn, chained)
            Dim code = "", expl = "", change = 0
            AFP.AFP_GetFieldExplanation(fType, code, expl, change)
            indent += change
            seen.Add(code & "/" & fLen & "/" & chained)
            offset += fLen
        End While
        modFileAPI.FileNum_Close(fn)
        Assert.Equal({"BDT/17/False", "BPG/17/False", "PTX/15/False", "EPG/9/False", "EDT/9/False"}, seen.ToArray())
        Assert.Equal(0, indent)
        Assert.Equal(Doc.Length + 1, CInt(offset))
    End Sub

    <Fact>
    Public Sub ReadField_RejectsNonFields_AndCutsATruncatedLastField()
        Dim file = Cat(SF(&HD3A8A8, {}), {&HD, &HA}, SF(&HD3EEEE, Ebc("COMMENT")).Take(12).ToArray())
        Dim fn = OpenAFP(file)
        Dim fType As Integer, fLen As Integer
        Assert.False(AFP.AFPfile_ReadField("", 10, fType, fLen, fn))          ' CR LF: one byte on
        Assert.Equal(0, fType) : Assert.Equal(1, fLen)
        Assert.False(AFP.AFPfile_ReadField("", 12, fType, fLen, fn))          ' 16 bytes declared, 12 there
        Assert.Equal(&HD3EEEE, fType) : Assert.Equal(12, fLen)
        Assert.False(AFP.AFPfile_ReadField("", 24, fType, fLen, fn))          ' past the end
        Assert.Equal(0, fLen)
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        Assert.True(AFP.AFPfile_ReadFieldData_Segmented("", 12, data, dataLen, segs, bytesRead, fn))
        Assert.Equal(Ebc("COM"), data.Take(dataLen).ToArray())
        Assert.Equal(12, bytesRead)
        ' a field without the 0x5A: its length counts all of its bytes
        Assert.True(AFP.AFPfile_ReadField("", 2, fType, fLen, fn))
        Assert.Equal(&HD3A8A8, fType) : Assert.Equal(8, fLen)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub ReadFieldData_Segmented_JoinsTheChainedFields()
        Dim file = Cat(SF(&HD3EE9B, {&H2B, &HD3, &H6, &HDA, &HC1}, &H20), {&HD, &HA},
                       SF(&HD3EE9B, {&HC2, &HC3, &HC4}), SF(&HD3A99B, {}))
        Dim fn = OpenAFP(file)
        Dim fType As Integer, fLen As Integer, chained As Boolean
        Assert.True(AFP.AFPfile_ReadField("", 1, fType, fLen, fn, chained))
        Assert.True(chained)
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        Assert.True(AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn))
        Assert.Equal(New Byte() {&H2B, &HD3, &H6, &HDA, &HC1, &HC2, &HC3, &HC4}, data)
        Assert.Equal(8, dataLen) : Assert.Equal(2, segs) : Assert.Equal(14 + 2 + 12, bytesRead)
        ' padding (flag 08, the last byte its length) and an extension (flag 80) are not data
        Dim padded = Cat(SF(&HD3EEEE, {3, 9, 9, &HC1, &HC2, 0, 0, 3}, &H88))
        Dim fn2 = OpenAFP(padded)
        AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn2)
        Assert.Equal(New Byte() {&HC1, &HC2}, data.Take(dataLen).ToArray())
        modFileAPI.FileNum_Close(fn) : modFileAPI.FileNum_Close(fn2)
    End Sub

    <Fact>
    Public Sub EbcdicText_ConvertsBothWays()
        Assert.Equal("Page 12, [A-Z]!", AFP.AFP_ebcdic2ascii_String(Text.Encoding.GetEncoding(1252).GetString(Ebc("Page 12, [A-Z]!"))))
        Dim allChars = New String(Enumerable.Range(0, 256).Select(Function(i) Microsoft.VisualBasic.Chr(i)).ToArray())
        Assert.Equal(allChars, AFP.AFP_ebcdic2ascii_String(AFP.AFP_ascii2ebcdic_String(allChars)))
        Assert.Equal(Microsoft.VisualBasic.Chr(&HC1) & Microsoft.VisualBasic.Chr(&H81) & Microsoft.VisualBasic.Chr(&H40),
                     AFP.AFP_ascii2ebcdic_String("Aa "))
        Dim b = Ebc("abc XYZ")
        AFP.AFP_ebcdic2ascii_Bytes(b, 3)
        Assert.Equal(New Byte() {&H61, &H62, &H63, &H40, &HE7, &HE8, &HE9}, b)
        Assert.True(AFP.AFP_IsTextEbcdic_Bytes(Ebc("HELLO WORLD"), 11))
        Assert.False(AFP.AFP_IsTextEbcdic("HELLO WORLD"))
        Assert.False(AFP.AFP_IsTextEbcdic(""))
    End Sub

    <Fact>
    Public Sub FieldExplanation_KnownAndUnknownIdentifiers()
        Dim code = "", expl = "", change = 0
        AFP.AFP_GetFieldExplanation(&HD3A8A8, code, expl, change)
        Assert.Equal({"BDT", "Begin Document", "1"}, {code, expl, CStr(change)})
        AFP.AFP_GetFieldExplanation(&HD3A9AF, code, expl, change)
        Assert.Equal({"EPG", "End Page", "-1"}, {code, expl, CStr(change)})
        AFP.AFP_GetFieldExplanation(&HD3EE9B, code, expl, change)
        Assert.Equal({"PTX", "0"}, {code, CStr(change)})
        AFP.AFP_GetFieldExplanation(&HD3A8FF, code, expl, change)
        Assert.Equal({"", "", "0"}, {code, expl, CStr(change)})
    End Sub

End Class
