' modPCL reads PCL files field by field, as the explorer walks them (AFPexp_ReadFileField: the
' next field starts at offset + length), and explains each field.
Public Class PCLTests

    Private Shared ReadOnly E As String = Chr(27)
    Private Shared ReadOnly CP1252 As Text.Encoding = Text.Encoding.GetEncoding(1252)

    Private Shared Function NewFile(content As String) As String
        Dim fn = modFileAPI.TempFile_GetTempFile()
        File.WriteAllBytes(fn, CP1252.GetBytes(content))
        Return fn
    End Function

    ' Every field of the file as "type|length|parameter|read-result".
    Private Shared Function WalkFile(fn As String) As List(Of String)
        Dim fields As New List(Of String)
        Dim fNum As Long
        modFileAPI.FileNum_OpenBINARY_ReadOnly(fn, fNum)
        Dim size = modFileAPI.FileNum_GetFileSize(fNum)
        Dim offset As Long = 1
        Do While offset <= size
            Dim fType As String = "", fLen As Integer, fParam As String = ""
            Dim ok = modPCL.PCLfile_ReadCommand(fn, offset, fType, fLen, fParam, fNum)
            fields.Add(fType & "|" & fLen & "|" & fParam & "|" & ok)
            offset += fLen
        Loop
        modFileAPI.FileNum_Close(fNum)
        Return fields
    End Function

    Private Shared Function Info(fieldType As String, param As String) As String
        Return modAFPexplorer.AFPexp_GetPCLfieldInformation(fieldType, New Byte() {}, 0, param, False)
    End Function

    <Fact>
    Public Sub Job_ReadsCommandByCommand_WithLengthsAndMeanings()
        Dim fn = NewFile(E & "%-12345X@PJL ENTER LANGUAGE=PCL" & vbCrLf & E & "E" &
                         E & "&l2A" & E & "&l1O" & E & "&a10R" & E & "*p300X" &
                         E & "(s4148T" & "Hello" & vbCrLf &
                         E & "%1B" & "IN;SP1;PD20,20;" & E & "%0A" &
                         E & "*r1A" & E & "*b2W" & Chr(&HAA) & Chr(&H55) & E & "*rB" & Chr(12) & "p2")
        Assert.Equal(New String() {
            "Esc%#X|9|-12345|True", "PCL_Text|25|@PJL ENTER LANGUAGE=PCL" & vbCrLf & "|True", "EscE|2||True",
            "Esc&l#A|5|2|True", "Esc&l#O|5|1|True", "Esc&a#R|6|10|True", "Esc*p#X|7|300|True",
            "Esc(s#T|8|4148|True", "PCL_Text|7|Hello" & vbCrLf & "|True",
            "Esc%#B|4|1|True", "PCL_GL2|15|IN;SP1;PD20,20;|True", "Esc%#A|4|0|True",
            "Esc*r#A|5|1|True", "Esc*b#W|7|2|True", "Esc*rB|4||True", "PCL_FF|1||True", "PCL_Text|2|p2|True"},
            WalkFile(fn).ToArray())

        Dim code As String = "", explanation As String = "", indent As Integer
        modPCL.PCL_GetFieldExplanation("Esc&l#O", code, explanation, indent)
        Assert.Equal("PAGE_Orient Page Orientation 0", code & " " & explanation & " " & indent)
        modPCL.PCL_GetFieldExplanation("Esc%#B", code, explanation, indent)
        Assert.Equal("GL2_Enter 1", code & " " & indent)
        modPCL.PCL_GetFieldExplanation("Esc%#A", code, explanation, indent)
        Assert.Equal("GL2_Exit -1", code & " " & indent)
        modPCL.PCL_GetFieldExplanation("PCL_FF", code, explanation, indent)
        Assert.Equal("PAGE_FF", code)
        Assert.Equal("Letter (8.50"" x 11.00"")", Info("Esc&l#A", "2"))
        Assert.Equal("Landscape", Info("Esc&l#O", "1"))
        Assert.Equal("Univers", Info("Esc(s#T", "4148"))
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub CombinedSequence_GivesOneFieldPerGroup_AndDataGroupsCarryTheirData()
        ' A font selection in one sequence, then raster compression with a row whose data holds
        ' an escape byte.
        Dim fn = NewFile(E & "(s1p12v0s3b4148T" & E & "*b2m3W" & E & "&l" & E & "*rB" & "x")
        Assert.Equal(New String() {
            "Esc(s#P|5|1|True", "Esc(s#V|3|12|True", "Esc(s#S|2|0|True", "Esc(s#B|2|3|True", "Esc(s#T|5|4148|True",
            "Esc*b#M|5|2|True", "Esc*b#W|5|3|True", "Esc*rB|4||True", "PCL_Text|1|x|True"},
            WalkFile(fn).ToArray())

        ' A later group is found again when read on its own, as Go to field does.
        Dim fType As String = "", fLen As Integer, fParam As String = ""
        Assert.True(modPCL.PCLfile_ReadCommand(fn, 6, fType, fLen, fParam))
        Assert.Equal("Esc(s#V|3|12", fType & "|" & fLen & "|" & fParam)

        Dim dataLen As Integer
        Dim data = modPCL.PCLfile_ReadCommandExtendedBytes(fn, 23, dataLen)
        Assert.Equal(CP1252.GetBytes(E & "&l"), data)
        Assert.Equal(3, dataLen)
        Assert.Empty(modPCL.PCLfile_ReadCommandExtendedBytes(fn, 18, dataLen))
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub CutOffSequences_AreReadToTheEndOfFile_AsIncomplete()
        Dim code As String = "", explanation As String = "", indent As Integer
        ' A sequence broken by a control code before the end is read up to it, and the walk goes on.
        Dim fnBroken = NewFile(E & "&l" & vbCr & "x")
        Assert.Equal(New String() {"Esc&l|3||True", "PCL_Text|2|" & vbCr & "x|True"}, WalkFile(fnBroken).ToArray())
        File.Delete(fnBroken)
        For Each tail In {"&l2", "*b10W" & "abcd", ""}
            Dim fn = NewFile(E & "E" & E & tail)
            Dim fields = WalkFile(fn)
            Assert.Equal(2, fields.Count)
            Dim parts = fields(1).Split("|"c)
            Assert.Equal(CStr(1 + Len(tail)), parts(1))
            Assert.Equal("False", parts(3))
            If tail <> "*b10W" & "abcd" Then
                modPCL.PCL_GetFieldExplanation(parts(0), code, explanation, indent)
                Assert.Equal("Incomplete Escape Sequence", explanation)
            End If
            ' Past the end of the file nothing is read.
            Dim fType As String = "", fLen As Integer = 7, fParam As String = ""
            Assert.False(modPCL.PCLfile_ReadCommand(fn, 4 + Len(tail), fType, fLen, fParam))
            Assert.Equal(0, fLen)
            File.Delete(fn)
        Next
    End Sub

    <Fact>
    Public Sub DownloadedFontHeaderAndCharacter_AreDecoded()
        Dim hdr As Byte() = {0, 64, 0, 1, 0, 0, 0, 40, 0, 30, 0, 50, 1, 1, 1, 21, 0, 120, 0, 100, 0, 60, 0, 1, 3, 52, 16,
                             0, 0, 0, 5, 3, 0, 100, 0, 80, 0, 32, 0, 126, 64, 0, 0, 70, 0, 0, 0, 0}
        Dim chrData As Byte() = {4, 0, 14, 1, 2, 0, 255, 254, 0, 40, 0, 8, 0, 2, 0, 36, &H7E, &H3C, &H81, &HFF}
        Dim fn = modFileAPI.TempFile_GetTempFile()
        Using fs = File.Create(fn)
            Dim head = CP1252.GetBytes(E & ")s64W")
            fs.Write(head, 0, head.Length)
            fs.Write(hdr, 0, hdr.Length)
            Dim name = CP1252.GetBytes("TestFont        ")
            fs.Write(name, 0, name.Length)
            head = CP1252.GetBytes(E & "(s20W")
            fs.Write(head, 0, head.Length)
            fs.Write(chrData, 0, chrData.Length)
        End Using
        Assert.Equal(New String() {"Esc)s#W|70|64|True", "Esc(s#W|26|20|True"}, WalkFile(fn).ToArray())

        ' As the field-data view does it: the data as a code page 1252 string, then decoded.
        Dim dataLen As Integer
        Dim text = CP1252.GetString(modPCL.PCLfile_ReadCommandExtendedBytes(fn, 1, dataLen))
        Dim fmt, fType, baseLine, cw, ch, orient, spacing, symSet, fh, xh, wt, style, weight, face, ulPos, ulThick, first, last, cap, scale As Integer
        Dim pitch, txH, txW As Double
        Dim fontName As String = ""
        modPCL.PCL_GetFieldInfo_UDSS_Descript(text, fmt, fType, baseLine, cw, ch, orient, spacing, symSet, pitch, fh, xh, wt,
                                              style, weight, face, ulPos, ulThick, txH, txW, first, last, cap, fontName, scale)
        Assert.Equal("TestFont 0 1 40 30 50 1 1 277 30.0625 100 60 1 3 4148 5 3 25 20 32 126 70 0",
                     String.Join(" ", fontName, fmt, fType, baseLine, cw, ch, orient, spacing, symSet, pitch.ToString(Globalization.CultureInfo.InvariantCulture),
                                 fh, xh, style, weight, face, ulPos, ulThick, txH, txW, first, last, cap, scale))

        text = CP1252.GetString(modPCL.PCLfile_ReadCommandExtendedBytes(fn, 71, dataLen))
        Dim cont, descSize, cls, xOff, yOff As Integer, deltaX As Double, bitmap() As Byte = Nothing
        modPCL.PCL_GetFieldInfo_UDSS_CharData(text, fmt, cont, descSize, cls, orient, xOff, yOff, cw, ch, deltaX, bitmap)
        Assert.Equal("4 0 14 1 2 -2 40 8 2 9", String.Join(" ", fmt, cont, descSize, cls, orient, xOff, yOff, cw, ch, deltaX))
        Assert.Equal(New Byte() {&H7E, &H3C, &H81, &HFF}, bitmap)
        Dim desc As String = ""
        modPCL.PCL_GetDescription_CharacterEncodingClass(cls, desc)
        Assert.Equal("Bitmap", desc)
        modPCL.PCL_GetDescription_CharacterOrientation(orient, desc)
        Assert.Equal("Reverse Portrait", desc)
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub GL2_SeparateCommands_SplitsAtSemicolonsMnemonicsAndLabelTerminators()
        Dim cmds() As String = Nothing
        modPCL.GL2_SeparateCommands("IN;SP1PU10,10 PD20,20;LBHi;there" & Chr(3) & "DT#;LBA;b#CO""x;y"";PE<=abc;", cmds, 3)
        Assert.Equal(New String() {"IN", "SP1", "PU10,10", "PD20,20", "LBHi;there" & Chr(3), "DT#", "LBA;b#", "CO""x;y""", "PE<=abc"}, cmds)
    End Sub

    <Theory>
    <InlineData("Esc(s#S", "33", "Italic Outline")>
    <InlineData("Esc(s#B", "-3", "Light")>
    <InlineData("Esc&l#A", "99", "Unknown Page Size 99 (0.00"" x 0.00"")")>
    <InlineData("Esc&n#W", ChrW(2) & "Body", "Select Font as Primary: Body")>
    <InlineData("Esc&l#S", "2", "Duplex, Short-Edge Binding")>
    <InlineData("Esc*b#M", "3", "Delta Row Compression")>
    <InlineData("Esc&f#X", "12", "Unknown (12)")>
    <InlineData("Esc&s#C", "0", "True")>
    Public Sub FieldInformation_DecodesTheValue(fieldType As String, param As String, expected As String)
        Assert.Equal(expected, Info(fieldType, param))
    End Sub

End Class
