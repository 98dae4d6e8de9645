' Exercises clsAFP's structured-field reader on AFP byte streams that are built in memory, written
' to temporary files and opened through modFileAPI. Each reading test opens a handle, walks or
' searches fields by 1-based offset, reads their joined data and checks types, lengths and byte
' counts, then closes the handle. The length one call returns moves the next call to the field
' after it. The remaining tests call the conversion and lookup routines directly: EBCDIC text,
' field and control-sequence explanations, colour and line-style tables, object-type OIDs and the
' mapping of I/B coordinates to X/Y.
Imports AFPexplorer

' clsAFP: reading structured fields, EBCDIC text, explanations and code tables.
Public Class AFPReaderTests

    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so every test gets its own
    ''' clsAFP and no state carries over between tests.
    ''' </summary>
    Private ReadOnly AFP As New clsAFP

    ' Writes the AFP file and opens it as the explorer does (a small file is read into memory).
    Private Shared Function OpenAFP(bytes As Byte()) As Long
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, bytes)
        Dim fn As Long
        modFileAPI.FileNum_OpenBINARY_ReadOnly(path, fn)
        ' The temporary file is removed while the handle is still open, which relies on the small
        ' file having been read into memory when it was opened; the large-file test keeps its file
        ' until FileNum_Close.
        IO.File.Delete(path)
        Return fn
    End Function

    ''' <summary>
    ''' The walk expects these five fields to be 17, 17, 15, 9 and 9 bytes long: nine bytes of
    ''' carrier and header each, plus 8, 8, 6, 0 and 0 data bytes, 67 bytes in all.
    ''' </summary>
    Private Shared ReadOnly Doc As Byte() = Cat(AFP_StructuredField(&HD3A8A8, Ebc("DOC1    ")), AFP_StructuredField(&HD3A8AF, Ebc("PAGE1   ")),
                                                 AFP_StructuredField(&HD3EE9B, {&H2B, &HD3, &H4, &HC6, 0, 100}),
                                                 AFP_StructuredField(&HD3A9AF, {}), AFP_StructuredField(&HD3A9A8, {}))

    <Fact>
    Public Sub ReadField_WalksTheFieldsInOrder_WithTheirNames()
        Dim fn = OpenAFP(Doc)
        ' Offsets are 1-based: the first byte of the file is offset 1.
        Dim offset As Long = 1, fType As Integer, fLen As Integer, chained As Boolean
        Dim seen As New List(Of String)
        Dim indent As Integer = 0
        ' Each fLen added to offset steps to the next field, so after 67 bytes offset is 68 and
        ' ReadField returns False there, ending the loop.
        While AFP.AFPfile_ReadField("", offset, fType, fLen, fn, chained)
            Dim code = "", expl = "", change = 0
            AFP.AFP_GetFieldExplanation(fType, code, expl, change)
            ' Begin fields add to the nesting and End fields take from it (BDT +1 and EPG -1 in
            ' the explanation test), so a balanced document sums to 0.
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
        ' The layout is a 9-byte BDT at offsets 1 to 9 and CR LF at 10 and 11. A NOP follows at 12
        ' to 23, declaring 16 bytes (9 plus 7 for "COMMENT") but cut to 12.
        Dim file = Cat(AFP_StructuredField(&HD3A8A8, {}), {&HD, &HA}, AFP_StructuredField(&HD3EEEE, Ebc("COMMENT")).Take(12).ToArray())
        Dim fn = OpenAFP(file)
        Dim fType As Integer, fLen As Integer
        Assert.False(AFP.AFPfile_ReadField("", 10, fType, fLen, fn))          ' CR LF: one byte on
        ' On a byte that starts no field, the reader gives type 0 and length 1, so a caller can
        ' step one byte and try again.
        Assert.Equal(0, fType) : Assert.Equal(1, fLen)
        Assert.False(AFP.AFPfile_ReadField("", 12, fType, fLen, fn))          ' 16 bytes declared, 12 there
        ' The truncated field still reports its type, with the length cut to the 12 bytes present,
        ' although the call returns False.
        Assert.Equal(&HD3EEEE, fType) : Assert.Equal(12, fLen)
        Assert.False(AFP.AFPfile_ReadField("", 24, fType, fLen, fn))          ' past the end
        ' Past the end the length is 0, so adding it would not move a walk; only the False return
        ' stops it.
        Assert.Equal(0, fLen)
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        ' The data read takes what is left of the truncated field, 12 - 9 = 3 bytes, and succeeds
        ' although ReadField failed on the same field.
        Assert.True(AFP.AFPfile_ReadFieldData_Segmented("", 12, data, dataLen, segs, bytesRead, fn))
        Assert.Equal(Ebc("COM"), data.Take(dataLen).ToArray())
        Assert.Equal(12, bytesRead)
        ' a field without the 0x5A: its length counts all of its bytes
        Assert.True(AFP.AFPfile_ReadField("", 2, fType, fLen, fn))
        ' Started at offset 2, on the length bytes, the reader takes the length value 8, which
        ' counts every byte but the 0x5A; from offset 1 the same field spans 9.
        Assert.Equal(&HD3A8A8, fType) : Assert.Equal(8, fLen)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub ReadFieldData_Segmented_JoinsTheChainedFields()
        ' A PTX with flag X'20' carrying 5 bytes (14 in all), a CR LF, a second PTX with 3 bytes
        ' (12 in all) and then an end field.
        Dim file = Cat(AFP_StructuredField(&HD3EE9B, {&H2B, &HD3, &H6, &HDA, &HC1}, &H20), {&HD, &HA},
                       AFP_StructuredField(&HD3EE9B, {&HC2, &HC3, &HC4}), AFP_StructuredField(&HD3A99B, {}))
        Dim fn = OpenAFP(file)
        Dim fType As Integer, fLen As Integer, chained As Boolean
        Assert.True(AFP.AFPfile_ReadField("", 1, fType, fLen, fn, chained))
        ' Flag X'20' on the first field is what ReadField reports as chained.
        Assert.True(chained)
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        ' The segmented read follows the chain over the CR LF into the second PTX, which lacks the
        ' flag and so is the last segment.
        Assert.True(AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn))
        Assert.Equal(New Byte() {&H2B, &HD3, &H6, &HDA, &HC1, &HC2, &HC3, &HC4}, data)
        ' bytesRead includes the line end, 14 + 2 + 12 = 28, so the field after the chain starts
        ' at 1 + 28 = 29.
        Assert.Equal(8, dataLen) : Assert.Equal(2, segs) : Assert.Equal(14 + 2 + 12, bytesRead)
        ' padding (flag 08, the last byte its length) and an extension (flag 80) are not data
        Dim padded = Cat(AFP_StructuredField(&HD3EEEE, {3, 9, 9, &HC1, &HC2, 0, 0, 3}, &H88))
        Dim fn2 = OpenAFP(padded)
        AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn2)
        Assert.Equal(New Byte() {&HC1, &HC2}, data.Take(dataLen).ToArray())
        modFileAPI.FileNum_Close(fn) : modFileAPI.FileNum_Close(fn2)
    End Sub

    <Fact>
    Public Sub EbcdicText_ConvertsBothWays()
        ' Decoding the EBCDIC bytes with code page 1252 makes one character per byte, the string
        ' form the string converter works on.
        Assert.Equal("Page 12, [A-Z]!", AFP.AFP_ebcdic2ascii_String(Text.Encoding.GetEncoding(1252).GetString(Ebc("Page 12, [A-Z]!"))))
        Dim allChars = New String(Enumerable.Range(0, 256).Select(Function(i) Microsoft.VisualBasic.Chr(i)).ToArray())
        ' Round-tripping all 256 character codes shows the two tables are inverse over the whole
        ' byte range, with no two codes merged.
        Assert.Equal(allChars, AFP.AFP_ebcdic2ascii_String(AFP.AFP_ascii2ebcdic_String(allChars)))
        Assert.Equal(Microsoft.VisualBasic.Chr(&HC1) & Microsoft.VisualBasic.Chr(&H81) & Microsoft.VisualBasic.Chr(&H40),
                     AFP.AFP_ascii2ebcdic_String("Aa "))
        Dim b = Ebc("abc XYZ")
        ' Only the first 3 bytes are converted in place: "abc" becomes X'61 62 63', while the
        ' space and "XYZ" stay EBCDIC as X'40 E7 E8 E9'.
        AFP.AFP_ebcdic2ascii_Bytes(b, 3)
        Assert.Equal(New Byte() {&H61, &H62, &H63, &H40, &HE7, &HE8, &HE9}, b)
        Assert.True(AFP.AFP_IsTextEbcdic_Bytes(Ebc("HELLO WORLD"), 11))
        ' The same words in ASCII are not taken as EBCDIC, and an empty string is not taken as
        ' text.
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
        ' An unknown identifier empties all three outputs, replacing the explanation the PTX call
        ' had left in expl.
        AFP.AFP_GetFieldExplanation(&HD3A8FF, code, expl, change)
        Assert.Equal({"", "", "0"}, {code, expl, CStr(change)})
    End Sub

    <Fact>
    Public Sub FindFieldByType_StepsOverLineEnds_AndStopsAtTheEnd()
        ' The layout is BDT at 1 to 9, CR LF at 10 and 11, NOP "X" at 12 to 21, CR LF at 22 and
        ' 23, and the PTX at 24.
        Dim file = Cat(AFP_StructuredField(&HD3A8A8, {}), {&HD, &HA}, AFP_StructuredField(&HD3EEEE, Ebc("X")), {&HD, &HA}, AFP_StructuredField(&HD3EE9B, {&H2B, &HD3, 2, &HF8}))
        Dim fn = OpenAFP(file)
        Dim offset As Long = 1
        ' A found field's offset is returned and also written back to offset; the last argument
        ' False lets the search step over the line ends.
        Assert.Equal(24L, AFP.AFPfile_FindFieldByType("", &HD3EE9B, offset, fn, 0, False))
        Assert.Equal(24L, offset)
        offset = 1
        ' With True the search gives up at the first byte that starts no field, the CR LF at 10,
        ' and never reaches the PTX.
        Assert.Equal(-1L, AFP.AFPfile_FindFieldByType("", &HD3EE9B, offset, fn, 0, True))   ' stops at the CR LF
        offset = 12
        ' The NOP starting at 12 is not reported when the fifth argument is 12, while 0 puts no
        ' bound on the other searches.
        Assert.Equal(-1L, AFP.AFPfile_FindFieldByType("", &HD3EEEE, offset, fn, 12, False))  ' before offset 12
        offset = 24
        Assert.Equal(-1L, AFP.AFPfile_FindFieldByType("", &HD3EEEE, offset, fn, 0, False))
        ' When nothing matches, -1 is returned and offset is left at 24, where it was.
        Assert.Equal(24L, offset)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub BlockOfFields_JoinsTheRunOfOneType_AndInitialCommentsReadTheLeadingNOPs()
        ' The layout is NOP "BY ME" (14 bytes, 1 to 14) and NOP "V2" (11 bytes, 15 to 25). Two
        ' D3EEBB fields of 12 and 13 bytes follow at 26 and 38, then the end field at 51.
        Dim file = Cat(AFP_StructuredField(&HD3EEEE, Ebc("BY ME")), AFP_StructuredField(&HD3EEEE, Ebc("V2")), AFP_StructuredField(&HD3EEBB, {&HA, 2, &HC1}),
                       AFP_StructuredField(&HD3EEBB, {6, 0, &H26, 2}), AFP_StructuredField(&HD3A9BB, {}))
        Dim fn = OpenAFP(file)
        Dim data() As Byte = Nothing, dataLen As Integer, bytesRead As Integer
        ' From 26 the run of D3EEBB fields is joined into 3 + 4 = 7 data bytes, and bytesRead 25
        ' covers both fields up to the end field.
        Assert.True(AFP.AFP_GetBlockOfFields_Bytes("", 26, data, dataLen, 0, bytesRead, fn))
        Assert.Equal(New Byte() {&HA, 2, &HC1, 6, 0, &H26, 2}, data)
        Assert.Equal(12 + 13, bytesRead)
        ' With 1 in the fifth argument only the first field's 3 bytes are taken; 0 takes the whole
        ' run.
        AFP.AFP_GetBlockOfFields_Bytes("", 26, data, dataLen, 1, bytesRead, fn)
        Assert.Equal(3, dataLen)
        modFileAPI.FileNum_Close(fn)
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, file)
        Dim comments As String = ""
        Try
            ' GetInitialComments opens the file by path, with no handle, and reads the NOP fields
            ' at its start.
            Assert.True(AFP.AFPfile_GetInitialComments(path, comments))
            ' The two comments come back joined by a null character and still in EBCDIC, so they
            ' are converted before the comparison.
            Assert.Equal("BY ME" & vbNullChar & "V2", AFP.AFP_ebcdic2ascii_String(comments))
            Assert.True(AFP.AFP_IsTextEbcdic(comments))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ControlSequences_EscapedChainedAndText()
        ' AMI chained to TRN, text, then an escaped NOP and a lone escape
        Dim ptx As Byte() = {&H2B, &HD3, 4, &HC7, 0, 100, 4, &HDA, &HC1, &HC2, &HC3, &HC4, &H2B, &HD3, 2, &HF8, &H2B, &HD3}
        Dim pos = 0, code = 0, len = 0, isCS = False
        Dim items As New List(Of String)
        Do While pos < ptx.Length
            ' The reported code has the chaining bit cleared, so the X'C7' byte is named AMI. The
            ' length includes the escape when present: 6 for the AMI, 4 for the chained TRN after
            ' it.
            AFP.AFPfield_ReadControlSequence_Bytes(ptx, pos, code, len, isCS)
            Dim name = "", expl = ""
            AFP.PTOCA_GetControlSequenceExplanation(code, name, expl)
            items.Add(name & "/" & len & "/" & isCS)
            pos += len
        Loop
        ' After the TRN's 4 bytes (X'04 DA C1 C2'), X'C3 C4' is a 2-byte text run ending at the
        ' next escape; the trailing X'2B D3' with nothing after it reads as a 2-byte ESC.
        Assert.Equal({"AMI/6/True", "TRN/4/True", "TEXT/2/False", "NOP/4/True", "ESC/2/True"}, items.ToArray())
        ' read at the chained TRN directly, in a copy of the data
        AFP.AFPfield_ReadControlSequence_Bytes(ptx.ToArray(), 6, code, len, isCS)
        ' Started on the TRN's length byte, the reader reads a chained sequence with no escape.
        Assert.Equal({&HDA, 4}, {code, len})
        AFP.AFPfield_ReadControlSequence_Bytes(ptx.ToArray(), 8, code, len, isCS)
        ' Started inside the TRN data, the bytes up to the escape at index 12 are text: code 0,
        ' length 4.
        Assert.Equal({0, 4}, {code, len})
    End Sub

    <Fact>
    Public Sub GocaOrdersAndIocaFields_TheirLengthsAndNames()
        ' X'00' is 1 byte and X'0A', X'68' and X'3E' are 2 bytes each. X'C1' and X'11' carry a
        ' length byte (2 + 4 = 6, 2 + 2 = 4), and X'FE DC' has a two-byte code and length (4 + 1 =
        ' 5).
        Dim goca As Byte() = {0, &HA, 8, &HC1, 4, 0, 1, 0, 2, &H68, &HC0, &H3E, 0, &H11, 2, 1, 0, &HFE, &HDC, 0, 1, 9}
        Dim pos = 0, code = 0, len = 0
        Dim items As New List(Of String)
        Do While pos < goca.Length
            AFP.AFPfield_ReadGOCAorder_Bytes(goca, pos, code, len)
            Dim name = "", expl = ""
            AFP.GOCA_GetOrderExplanation(code, name, expl)
            items.Add(Hex(code) & "/" & name & "/" & len)
            pos += len
        Loop
        ' The unknown extended order X'FEDC' gets an empty name, but its length still lets the
        ' walk step past it.
        Assert.Equal({"0/NOP/1", "A/SCOL/2", "C1/LINE/6", "68/BAR/2", "3E/EPRL/2", "11/SFLW/4", "FEDC//5"}, items.ToArray())

        ' X'70 00' is 2 bytes and X'94' has a length byte (2 + 9 = 11). X'FE 92' has a two-byte
        ' length (4 + 2 = 6), and X'93 00' is 2 bytes.
        Dim ioca As Byte() = {&H70, 0, &H94, 9, 0, 0, 1, 1, 1, 0, 8, 0, 8, &HFE, &H92, 0, 2, &HFF, &HFF, &H93, 0}
        Dim expls As New List(Of String)
        pos = 0
        Do While pos < ioca.Length
            AFP.AFPfield_ReadIOCAcommand_Bytes(ioca, pos, code, len)
            Dim name = "", expl = ""
            ' A command with no explanation ends the walk; here all four are known.
            If Not AFP.IOCA_GetCommandExplanation(code, name, expl) Then Exit Do
            expls.Add(expl & "/" & len)
            pos += len
        Loop
        Assert.Equal({"Begin Segment/2", "Image Size Parameter/11", "Image Data/6", "End Image Content/2"}, expls.ToArray())
    End Sub

    <Fact>
    Public Sub BuiltFields_ReadBackAsFields()
        ' IMM is given its name already converted to EBCDIC, while BRG takes the plain name; both
        ' come back as 8-byte, space-padded EBCDIC data.
        Dim imm = AFP.AFP_BuildIMMstring(AFP.AFP_ascii2ebcdic_String("MM1"))
        Dim brg = AFP.AFP_BuildBRGstring("RES")
        ' written as modFileAPI writes strings: one byte per character, code page 1252
        Dim bytes = Text.Encoding.GetEncoding(1252).GetBytes(brg & imm & AFP.AFP_BuildERGstring("RES"))
        Dim fn = OpenAFP(bytes)
        Dim fType As Integer, fLen As Integer
        ' BRG is 17 bytes, offsets 1 to 17, so IMM starts at 18 and ERG at 35.
        Assert.True(AFP.AFPfile_ReadField("", 18, fType, fLen, fn))
        Assert.Equal(&HD3ABCC, fType) : Assert.Equal(17, fLen)
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn)
        Assert.Equal(Ebc("RES     "), data)
        AFP.AFPfile_ReadFieldData_Segmented("", 18, data, dataLen, segs, bytesRead, fn)
        Assert.Equal(Ebc("MM1     "), data)
        Assert.True(AFP.AFPfile_ReadField("", 35, fType, fLen, fn))
        Assert.Equal(&HD3A9C6, fType)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub CodeTables_ColoursGdiStylesAndObjectTypes()
        Dim r = 0, g = 0, b = 0
        ' The colour functions return the RGB value and also fill r, g and b.
        Assert.Equal(RGB(144, 48, 0), AFP.AFP_ColorCode2ColorRGB(&H10, r, g, b))
        Assert.Equal({144, 48, 0}, {r, g, b})
        Assert.Equal("BROWN", AFP.AFP_ColorCode2ColorName(&H10))
        Assert.Equal(RGB(0, 0, 255), AFP.GOCA_ExtendedColorCode2ColorRGB(&HFF01, r, g, b))
        Assert.Equal(RGB(255, 0, 0), AFP.GOCA_ColorCode2ColorRGB(2, r, g, b))
        Assert.Equal("CMYK", AFP.ColorSpaceCodeToName(4))
        Assert.Equal(2, AFP.AFP_GetGOCALineTypeAsGDILineType(1))                  ' dotted: PS_DOT
        Assert.Equal(5, AFP.AFP_GetGOCALineTypeAsGDILineType(8))                  ' invisible: PS_NULL
        Assert.Equal(&H200, AFP.AFP_GetGOCALineEndAsGDILineEnd(0))                ' default: flat
        Assert.Equal(&H1000, AFP.AFP_GetGOCALineJoinAsGDILineJoin(1))             ' bevel
        Assert.Equal(1, AFP.AFP_GetGOCApatternTypeAsHatchStyle(9))                ' vertical lines
        Assert.Equal("Long Dashed", AFP.AFP_GetGOCALineTypeCodeString(5))
        Assert.Equal("Unknown (99)", AFP.AFP_GetGOCAmarkerTypeCodeString(99))
        Assert.Equal("Scale to Fit", AFP.AFP_GetImageMappingCodeString(&H20))
        Assert.Equal("G4 MMR (Modified Modified Read)", AFP.AFP_GetIOCAencodingString(&H82))
        Assert.Equal("Data Matrix", AFP.BCOCA_GetBarcodeTypeString(28))
        Assert.Equal("Overlay", AFP.AFP_GetResourceTypeString(&HFC))
        Assert.Equal("Page Segment", AFP.AFP_GetResourceTypeString(&HD3A85F))
        ' an object type OID, as its bytes, as hex text, and an unregistered one
        Dim tiffOID = New String({Chr(6), Chr(7), Chr(&H2B), Chr(&H12), Chr(0), Chr(4), Chr(1), Chr(1), Chr(&HE)})
        Assert.Equal("TIFF", AFP.AFP_GetObjTypeStr_FromTypeOID(tiffOID))
        ' The same kind of OID is also accepted written as hex text.
        Assert.Equal("PDF Single-page Object", AFP.AFP_GetObjTypeStr_FromTypeOID("06072B1200040101 19".Replace(" ", "")))
        ' Media OIDs are content bytes alone: X'2A' is 1 x 40 + 2, giving 1.2; X'86 48' is 6 x 128
        ' + 72 = 840; X'CE 18' is 78 x 128 + 24 = 10008.
        Assert.Equal("1.2.840.10008", AFP.AFP_GetMediaOIDcodeString(New String({Chr(&H2A), Chr(&H86), Chr(&H48), Chr(&HCE), Chr(&H18)})))
        Assert.Equal("00000101", AFP.AFP_Dec2Bin(5, False))
        ' True reverses the bit order, so 5 (00000101) reads backwards as 10100000.
        Assert.Equal("10100000", AFP.AFP_Dec2Bin(5, True))
    End Sub

    <Fact>
    Public Sub XYfromIB_InvertsTheRendererRotations()
        Dim x As Double, y As Double
        ' The arguments are I = 100 and B = 200, the two rotations, then 1000 and 2000 as the
        ' extents subtracted from; at 0/90 the point is unchanged.
        AFP.AFPcoordinate_GetXYfromIB(100, 200, 0, 90, 1000, 2000, x, y)
        Assert.Equal({100.0, 200.0}, {x, y})
        AFP.AFPcoordinate_GetXYfromIB(100, 200, 90, 180, 1000, 2000, x, y)
        ' At 90/180, x = 1000 - 200 = 800 and y = I = 100.
        Assert.Equal({800.0, 100.0}, {x, y})
        AFP.AFPcoordinate_GetXYfromIB(100, 200, 180, 270, 1000, 2000, x, y)
        ' At 180/270, x = 1000 - 100 = 900 and y = 2000 - 200 = 1800.
        Assert.Equal({900.0, 1800.0}, {x, y})
        AFP.AFPcoordinate_GetXYfromIB(100, 200, 270, 0, 1000, 2000, x, y)
        ' At 270/0, x = B = 200 and y = 2000 - 100 = 1900.
        Assert.Equal({200.0, 1900.0}, {x, y})
    End Sub

    <Fact>
    Public Sub SegmentedData_OfALargeFileKeptOnDisk()
        Dim seg = Enumerable.Range(0, 32000).Select(Function(i) CByte(i Mod 251)).ToArray()
        ' Three fields flagged X'20' and a fourth without the flag form one 4-segment chain, each
        ' field 32000 + 9 = 32009 bytes, followed by the end field.
        Dim file = Cat(AFP_StructuredField(&HD3EE92, seg, &H20), AFP_StructuredField(&HD3EE92, seg, &H20), AFP_StructuredField(&HD3EE92, seg, &H20), AFP_StructuredField(&HD3EE92, seg), AFP_StructuredField(&HD3A992, {}))
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, file)
        Dim fn As Long
        modFileAPI.FileNum_OpenBINARY_ReadOnly(path, fn)
        ' This file is not held in memory, so it stays on disk while the handle is open.
        Assert.False(modFileAPI.FileNum_IsMemFile(fn))
        Dim data() As Byte = Nothing, dataLen As Integer, segs As Integer, bytesRead As Integer
        Assert.True(AFP.AFPfile_ReadFieldData_Segmented("", 1, data, dataLen, segs, bytesRead, fn))
        ' The chain gives 4 x 32000 = 128000 data bytes and 4 x 32009 = 128036 bytes read, headers
        ' included.
        Assert.Equal({128000, 4, 4 * 32009}, {dataLen, segs, bytesRead})
        ' The last 32000 bytes equal the fourth segment, so the joined data keeps the segments in
        ' file order.
        Assert.Equal(seg, data.Skip(96000).ToArray())
        Dim fType As Integer, fLen As Integer
        ' Given a path and no handle, ReadField opens the file itself; offset 1 + 128036 is the
        ' end field.
        Assert.True(AFP.AFPfile_ReadField(path, 1 + bytesRead, fType, fLen))     ' by name
        Assert.Equal(&HD3A992, fType)
        modFileAPI.FileNum_Close(fn)
        ' The file is deleted only after its handle is closed.
        IO.File.Delete(path)
    End Sub

End Class
