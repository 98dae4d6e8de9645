Imports System.Collections.Generic
Imports System.Linq

Public Class DMFTests

    ' One DMF record: Int32 length (the 6-byte prefix counted), Int16 type, then the data built from
    ' the parts (Double: 8 bytes, Integer: 4 bytes, Byte: 1 byte, String: one byte a character).
    Private Shared Function Rec(recType As Short, ParamArray parts() As Object) As Byte()
        Dim data As New List(Of Byte)
        For Each p In parts
            If TypeOf p Is Double Then
                data.AddRange(BitConverter.GetBytes(CDbl(p)))
            ElseIf TypeOf p Is Integer Then
                data.AddRange(BitConverter.GetBytes(CInt(p)))
            ElseIf TypeOf p Is Byte Then
                data.Add(CByte(p))
            Else
                data.AddRange(Text.Encoding.ASCII.GetBytes(CStr(p)))
            End If
        Next
        Dim r As New List(Of Byte)(BitConverter.GetBytes(data.Count + 6))
        r.AddRange(BitConverter.GetBytes(recType))
        r.AddRange(data)
        Return r.ToArray()
    End Function

    Private Shared Function WriteDMF(ParamArray records()() As Byte) As String
        Dim fileName = Path.Combine(Path.GetTempPath(), "dmftest_" & Guid.NewGuid().ToString("N") & ".dmf")
        File.WriteAllBytes(fileName, records.SelectMany(Function(b) b).ToArray())
        Return fileName
    End Function

    ' Reads the commands from theOffset to the end of the file as the explorer walks them (by the
    ' length each read gives back), each as "CODE: information".
    Private Shared Function WalkCommands(fileName As String, theOffset As Long, fileNumber As Long) As List(Of String)
        Dim shown As New List(Of String)
        Dim cmdLength, cmdType, dataLen As Integer
        Dim cmdData() As Byte = Nothing
        Dim code As String = "", explanation As String = ""
        Do While theOffset <= New FileInfo(fileName).Length
            modDMF.DMFfile_ReadCommand(fileName, theOffset, cmdLength, cmdType, cmdData, dataLen, fileNumber)
            modDMF.DMF_GetFieldExplanation(cmdType, code, explanation, 0)
            shown.Add(code & ": " & modAFPexplorer.AFPexp_GetDMFfieldInformation(cmdType, cmdData, dataLen, False))
            theOffset += cmdLength
        Loop
        Return shown
    End Function

    <Fact>
    Public Sub DMF_HeaderPagesThenCommandsInOrder()
        Dim page1 = {Rec(1, 1.5, 2.25, CByte(1)), Rec(12, "Helvetica"), Rec(2, "Hello DMF")}
        Dim page2 = {Rec(14, 3.0, 0.5), Rec(11, 2.0, 4.0, 0.25, 7, "table info"), Rec(7, "LOGO01"),
                     Rec(19, 2, 1.75), Rec(19, 3), Rec(19, 8)}
        Dim len1 = page1.Sum(Function(b) b.Length), len2 = page2.Sum(Function(b) b.Length)
        Dim header = Rec(-1, 2, 27, len1, 27 + len1, len2)
        Dim fileName = WriteDMF({header}.Concat(page1).Concat(page2).ToArray())
        Dim fileNumber As Long
        modFileAPI.FileNum_OpenBINARY(fileName, fileNumber)   ' as AFPexp_OpenFile opens it
        Try
            Dim hdrLength, totalPages As Integer
            Dim pageOffsets() As Long = Nothing
            Dim pageLengths() As Integer = Nothing
            Assert.True(modDMF.DMFfile_ReadHeaderInfo(fileName, hdrLength, pageOffsets, pageLengths, totalPages, fileNumber))
            Assert.Equal(26, hdrLength)
            Assert.Equal(2, totalPages)
            Assert.Equal({27L, 27L + len1}, pageOffsets)
            Assert.Equal({len1, len2}, pageLengths)
            ' The explorer shows the header from the whole field, with its length less 6.
            Assert.Equal("NumPages=2  Offsets=27," & (27 + len1) & "  Lengths=" & len1 & "," & len2,
                         modAFPexplorer.AFPexp_GetDMFfieldInformation(-1, header, hdrLength - 6, False))

            Assert.Equal({"SETXY: X=1.5  Y=2.25  objLock=True", "FONT: Helvetica", "TEXT: Hello DMF",
                          "LINEV: LineLength=3  LineWidth=0.5", "BOXTBL: Height=2  Length=4  LineWidth=0.25  FillPattern=7",
                          "IMAGE: LOGO01", "MISC: Type='Table Start'", "MISC: Type='Table Line Start'", "MISC: Type='Table End'"},
                         WalkCommands(fileName, 1 + hdrLength, fileNumber))
        Finally
            modFileAPI.FileNum_Close(fileNumber)
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub DMF_UnknownCommandIsSteppedOver()
        Dim fileName = WriteDMF(Rec(-1, 0), Rec(77, "zz"), Rec(2, "after"))
        Try
            Dim cmdLength, cmdType, dataLen As Integer
            Dim cmdData() As Byte = Nothing
            Dim code As String = "", explanation As String = ""
            Assert.True(modDMF.DMFfile_ReadCommand(fileName, 11, cmdLength, cmdType, cmdData, dataLen))
            Assert.Equal({8, 77, 2}, {cmdLength, cmdType, dataLen})
            Assert.Equal("zz", Text.Encoding.ASCII.GetString(cmdData))
            modDMF.DMF_GetFieldExplanation(cmdType, code, explanation, 0)
            Assert.Equal("???", code)
            Assert.Equal("TEXT: after", WalkCommands(fileName, 11 + cmdLength, -1).Single())
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub DMF_CutOffRecordsEndTheWalkAtTheFileEnd()
        Dim cmdLength, cmdType, dataLen As Integer
        Dim cmdData() As Byte = Nothing
        ' A set XY command (23 bytes) cut after 10 of them: the bytes that are there, and False.
        Dim whole = Rec(-1, 0).Concat(Rec(2, "ok")).Concat(Rec(1, 1.5, 2.25, CByte(1))).ToArray()
        Dim fileName = WriteDMF(whole.Take(10 + 8 + 10).ToArray())
        Try
            Assert.True(modDMF.DMFfile_ReadCommand(fileName, 11, cmdLength, cmdType, cmdData, dataLen))
            Assert.False(modDMF.DMFfile_ReadCommand(fileName, 19, cmdLength, cmdType, cmdData, dataLen))
            Assert.Equal({10, 1, 4}, {cmdLength, cmdType, dataLen})
            ' Cut inside the 6-byte prefix: nothing but the bytes left.
            File.WriteAllBytes(fileName, whole.Take(10 + 8 + 4).ToArray())
            Assert.False(modDMF.DMFfile_ReadCommand(fileName, 19, cmdLength, cmdType, cmdData, dataLen))
            Assert.Equal({4, 0, 0}, {cmdLength, cmdType, dataLen})
            ' A length below 6 cannot be: the rest of the file is given as its length.
            File.WriteAllBytes(fileName, Rec(-1, 0).Concat(New Byte() {2, 0, 0, 0, 2, 0, 65, 66, 67}).ToArray())
            Assert.False(modDMF.DMFfile_ReadCommand(fileName, 11, cmdLength, cmdType, cmdData, dataLen))
            Assert.Equal({9, 2, 0}, {cmdLength, cmdType, dataLen})
            ' A header cut inside its page entries.
            Dim hdrLength, totalPages As Integer
            Dim pageOffsets() As Long = Nothing
            Dim pageLengths() As Integer = Nothing
            File.WriteAllBytes(fileName, Rec(-1, 2, 27, 40, 67, 40).Take(20).ToArray())
            Assert.False(modDMF.DMFfile_ReadHeaderInfo(fileName, hdrLength, pageOffsets, pageLengths, totalPages))
            Assert.Equal({20, 1}, {hdrLength, totalPages})
            Assert.Equal({27L}, pageOffsets)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

End Class
