' Tests of clsAFP's PTOCA, GOCA and IOCA decoders, on data built from bytes.
Public Class ContentDecoderTests

    ''' <summary>
    ''' CByte throws OverflowException outside 0 to 255, so negative values are written as their
    ''' byte forms, such as X'FF 9C' for -100.
    ''' </summary>
    Private Shared Function B(ParamArray values() As Integer) As Byte()
        Return values.Select(Function(v) CByte(v)).ToArray()
    End Function

    ' A PTX: an escape, a chain of control sequences (LENGTH, TYPE odd while chained, parameters),
    ' text, then a second escaped chain; walked with clsAFP's reader as the renderer walks it.
    <Fact>
    Public Sub PTOCA_ChainOfControlSequences_DecodedInOrder()
        Dim afp As New clsAFP
        ' Only the AMI is preceded by X'2B D3'. The odd types X'C7', X'D3', X'C9', X'F7', X'F1',
        ' X'DB' and X'E7' keep the chain going, and the even X'E4' ends it before the text.
        Dim ptx = B(&H2B, &HD3,
                    &H4, &HC7, &H0, &H64,                     ' AMI 100
                    &H4, &HD3, &H0, &HC8,                     ' AMB 200
                    &H4, &HC9, &HFF, &H9C,                    ' RMI -100
                    &H6, &HF7, &H2D, &H0, &H5A, &H0,          ' STO 90, 180
                    &H3, &HF1, &H2,                           ' SCFL 2
                    &H6, &HDB, &HC1, &HC2, &HC3, &HC4,        ' TRN 4 bytes
                    &H7, &HE7, &H1, &H2C, &H0, &H3, &H80,     ' DBR 300 x 3.5
                    &H4, &HE4, &HFF, &H38,                    ' DIR -200, end of chain
                    &HC8, &HC9,                               ' text
                    &H2B, &HD3, &H4, &HD4, &H0, &H1E)         ' RMB 30
        Dim seen As New List(Of String)
        ' pos starts at 0, on the escape, and each decoder gets the same pos the reader got, so a
        ' decoder has to step over an escape itself.
        Dim pos, code, length As Integer, isCS As Boolean
        Dim v1, v2 As Integer
        Do While pos < ptx.Length
            ' The reader clears the chaining bit, so the Select Case lists even types: X'C7'
            ' arrives as X'C6' and X'D3' as X'D2'.
            afp.AFPfield_ReadControlSequence_Bytes(ptx, pos, code, length, isCS)
            Select Case code
                Case &HC6 : afp.PTOCA_GetAMIinfo_Bytes(ptx, pos, v1) : seen.Add("AMI " & v1)
                Case &HD2 : afp.PTOCA_GetAMBinfo_Bytes(ptx, pos, v1) : seen.Add("AMB " & v1)
                ' X'FF9C' is read as a signed 16-bit value, -100.
                Case &HC8 : afp.PTOCA_GetRMIinfo_Bytes(ptx, pos, v1) : seen.Add("RMI " & v1)
                Case &HD4 : afp.PTOCA_GetRMBinfo_Bytes(ptx, pos, v1) : seen.Add("RMB " & v1)
                ' The orientation bytes hold degrees times 128: X'2D00' is 90 x 128 and X'5A00' is
                ' 180 x 128.
                Case &HF6 : afp.PTOCA_GetSTOinfo_Bytes(ptx, pos, v1, v2) : seen.Add("STO " & v1 & "," & v2)
                Case &HF0 : afp.PTOCA_GetSCFLinfo_Bytes(ptx, pos, v1) : seen.Add("SCFL " & v1)
                Case &HDA
                    Dim text() As Byte = Nothing
                    afp.PTOCA_GetTRNinfo_Bytes(ptx, pos, text, v1)
                    seen.Add("TRN " & v1 & ":" & BitConverter.ToString(text))
                ' v2 is an Integer, and the test expects 3 from the bytes X'00 03 80'.
                Case &HE6 : afp.PTOCA_GetDBRinfo_Bytes(ptx, pos, v1, v2) : seen.Add("DBR " & v1 & "," & v2)
                Case &HE4 : afp.PTOCA_GetDIRinfo_Bytes(ptx, pos, v1, v2) : seen.Add("DIR " & v1 & "," & v2)
                ' Text runs come back with isCS False; here they are the 2 bytes X'C8 C9'.
                Case Else : If Not isCS Then seen.Add("text " & length)
            End Select
            ' length includes the escape where there is one, so adding it lands on the next
            ' sequence or text run.
            pos += length
        Loop
        Assert.Equal({"AMI 100", "AMB 200", "RMI -100", "STO 90,180", "SCFL 2", "TRN 4:C1-C2-C3-C4", "DBR 300,3", "DIR -200,0", "text 2", "RMB 30"}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub PTOCA_ColoursModesAndRepeats()
        Dim afp As New clsAFP
        Dim r, g, bl As Integer, name As String = "", space As Byte, c1, c2, c3, c4 As Integer
        ' The colour code is X'0010', the one AFP_ColorCode2ColorName names BROWN.
        afp.PTOCA_GetSTCinfo_Bytes(B(&H5, &H74, &H0, &H10, &H0), 0, r, g, bl, name)
        Assert.Equal("BROWN", name)
        ' LENGTH 15, TYPE X'80', a reserved byte and colour space 1 come first. Four reserved
        ' bytes and component sizes 8, 8, 8, 0 follow, then the values 255, 128 and 0.
        afp.PTOCA_GetSECinfo_Bytes(B(&HF, &H80, 0, 1, 0, 0, 0, 0, 8, 8, 8, 0, 255, 128, 0), 0, r, g, bl, space, c1, c2, c3, c4)
        Assert.Equal({1, 255, 128, 0, 255, 128, 0}, {space, r, g, bl, c1, c2, c3})
        ' Colour space 4 is CMYK: C 0, M 255, Y 255 and K 0 give full red, and LENGTH grows to 16
        ' for the fourth component.
        afp.PTOCA_GetSECinfo_Bytes(B(&H10, &H80, 0, 4, 0, 0, 0, 0, 8, 8, 8, 8, 0, 255, 255, 0), 0, r, g, bl, space, c1, c2, c3, c4)
        Assert.Equal({255, 0, 0}, {r, g, bl})
        ' Highlight colour: COLSIZE counts bytes; a 50% coverage gives a mid grey.
        afp.PTOCA_GetSECinfo_Bytes(B(&HF, &H80, 0, 6, 0, 0, 0, 0, 2, 1, 0, 0, 0, 1, 50), 0, r, g, bl, space, c1, c2, c3, c4)
        ' Space 6 with sizes 2 and 1 puts the colour value X'0001' in c1 and the coverage 50 in
        ' c2; red and blue of 128 are the expected mid grey.
        Assert.Equal({1, 50, 128, 128}, {c1, c2, r, bl})
        ' In space 8, L 255 with a and b at 0 comes out white.
        afp.PTOCA_GetSECinfo_Bytes(B(&HF, &H80, 0, 8, 0, 0, 0, 0, 8, 8, 8, 0, 255, 0, 0), 0, r, g, bl, space, c1, c2, c3, c4) ' CIELAB white
        Assert.Equal({255, 255, 255}, {r, g, bl})
        ' A component of 32 bits (4 bytes) is read signed: X'FFFFFFFF' is -1, red 0.
        afp.PTOCA_GetSECinfo_Bytes(B(&H12, &H81, 0, 1, 0, 0, 0, 0, 32, 8, 8, 0, 255, 255, 255, 255, 16, 32), 0, r, g, bl, space, c1, c2, c3, c4)
        Assert.Equal({-1, 0, 16, 32}, {c1, r, g, bl})

        ' USC/OVS: X'00' ends the function; X'0A' bypasses RMI and space characters.
        Dim enabled, byRMI, byAMI, bySpace As Boolean
        afp.PTOCA_GetUSCinfo_Bytes(B(&H3, &H76, &HA), 0, enabled, byRMI, byAMI, bySpace)
        Assert.Equal({True, True, False, True}, {enabled, byRMI, byAMI, bySpace})
        ' Bypass X'00' turns the function off, and the overstrike character X'0060' is still
        ' returned in c1.
        afp.PTOCA_GetOVSinfo_Bytes(B(&H5, &H72, &H0, &H0, &H60), 0, c1, enabled, byRMI, byAMI, bySpace)
        Assert.False(enabled)
        Assert.Equal(&H60, c1)

        ' TBM: X'00' returns to the baseline, X'01' moves away from the I axis, X'02' toward it.
        Dim isMove As Boolean
        afp.PTOCA_GetTBMinfo_Bytes(B(&H3, &H78, &H0), 0, c1, isMove)
        Assert.False(isMove)
        ' Direction X'02' with the increment X'0014' gives -20.
        afp.PTOCA_GetTBMinfo_Bytes(B(&H6, &H78, &H2, &H0, &H0, &H14), 0, c1, isMove)
        Assert.True(isMove)
        Assert.Equal(-20, c1)

        ' SIA with DIRECTN X'01' decrements.
        afp.PTOCA_GetSIAinfo_Bytes(B(&H5, &HC2, &H0, &H7, &H1), 0, c1)
        ' The increment X'0007' with direction X'01' gives -7.
        Assert.Equal(-7, c1)

        ' RPS: RLENGTH, then the data to repeat.
        Dim rep() As Byte = Nothing, repLen As Integer
        ' RLENGTH X'000A' goes to repLen as 10, while c1 counts the 2 data bytes held in the
        ' sequence.
        afp.PTOCA_GetRPSinfo_Bytes(B(&H6, &HEE, &H0, &HA, &H4B, &H4C), 0, rep, c1, repLen)
        Assert.Equal({2, 10}, {c1, repLen})
        Assert.Equal(B(&H4B, &H4C), rep)

        ' The NOP data is returned one character per byte with no code-page conversion, the null
        ' byte included.
        afp.PTOCA_GetNOPinfo_Bytes(B(&H5, &HF8, &HC1, &H0, &HFF), 0, name)
        Assert.Equal(ChrW(&HC1) & ChrW(0) & ChrW(&HFF), name)
    End Sub

    <Fact>
    Public Sub PTOCA_ShortSequences_GiveDefaultsWithinTheData()
        Dim afp As New clsAFP
        Dim v1, v2 As Integer
        ' LENGTH 2 covers only LENGTH and TYPE, so the bytes after it are not read as the
        ' parameter and the result is 0.
        afp.PTOCA_GetAMIinfo_Bytes(B(&H2, &HC6, &H1, &H2), 0, v1)      ' no parameter in the length
        Assert.Equal(0, v1)
        Dim text() As Byte = Nothing
        ' LENGTH 9 claims 7 data bytes but only 2 remain in the array, so the count and the text
        ' are cut to those 2.
        afp.PTOCA_GetTRNinfo_Bytes(B(&H9, &HDA, &HC1, &HC2), 0, text, v1) ' length past the data
        Assert.Equal(2, v1)
        Assert.Equal(2, text.Length)
        ' X'8700' is 270 x 128, and the missing baseline orientation comes back as 90.
        afp.PTOCA_GetSTOinfo_Bytes(B(&H4, &HF6, &H87, &H0), 0, v1, v2) ' baseline orientation missing
        Assert.Equal({270, 90}, {v1, v2})
        afp.PTOCA_GetSVIinfo_Bytes(B(&H2B, &HD3), 0, v1)                ' escape only
        ' With only the escape present there is no sequence to read, and the output is X'FFFF'.
        Assert.Equal(&HFFFF, v1)
    End Sub

    <Fact>
    Public Sub GOCA_OrdersWithCoordinates()
        Dim afp As New clsAFP
        ' Apart from the two-byte X'0A' and X'68', each order is a code, a length byte and that
        ' many bytes; the length passed to each decoder below is that total.
        Dim goca = B(&H70, &HC, &H0, &H0, &H0, &H1, &H0, &H4, &H0, &H0, &H0, &H0, &H0, &H0, ' BSG, prolog
                     &HA, &H2,                                                   ' SCOL red
                     &H68, &HE0,                                                 ' BAR: boundary, winding
                     &HC1, &HC, &H0, &HA, &H0, &H14, &H0, &H64, &H0, &H14, &HFF, &H9C, &H0, &H32, ' LINE
                     &HC0, &HE, &H0, &H0, &H0, &H1, &H0, &H2, &H0, &H3, &H0, &H4, &H0, &H5, &H0, &H6, ' BOX
                     &HE1, &H8, &H0, &H5, &H0, &H6, &H10, &HF0, &HFE, &H2,       ' RLINE
                     &HE3, &H12, &H0, &H1, &H0, &H2, &H0, &H3, &H0, &H4, &H2, &H80, &H0, &H5A, &H80, &H0, &H0, &HB4, &H0, &H0, ' PARC
                     &H26, &H2, &HFF, &H7,                                        ' SECOL
                     &H11, &H2, &H1, &H40,                                        ' SFLW 1.25
                     &HB2, &HD, &H0, &H1, 0, 0, 0, 0, 8, 8, 8, 0, 10, 20, 30)    ' SPCOL RGB
        Dim out As New List(Of String)
        Dim pos As Integer = 0
        Dim x0, y0, x1, y1, w, h, n As Integer, xs() As Integer = Nothing, ys() As Integer = Nothing
        Dim f1, f2, f3 As Boolean, s As String = "", m, a1, a2 As Double
        Do While pos < goca.Length
            ' Dispatch is on the raw first byte; the reader below checks that it reports the same
            ' code and supplies the step.
            Dim code = goca(pos)
            Select Case code
                Case &H70 : afp.GOCA_GetBSGinfo_Bytes(goca, pos, 14, s, f1, f2, f3) : out.Add("BSG " & f1 & f2 & f3)
                Case &HA : afp.GOCA_GetSCOLinfo_Bytes(goca, pos, 2, x0, s) : out.Add("SCOL " & x0 & " " & s)
                Case &H68 : afp.GOCA_GetBARinfo_Bytes(goca, pos, 2, f1, f2) : out.Add("BAR " & f1 & f2)
                Case &HC1
                    ' The data holds the start (10, 20), then (100, 20) and (-100, 50), X'FF9C'
                    ' being -100; n counts the 2 points after the start.
                    afp.GOCA_GetLINEinfo_Bytes(goca, pos, 14, x0, y0, xs, ys, n)
                    out.Add("LINE " & x0 & "," & y0 & " " & n & ":" & String.Join(";", xs.Zip(ys, Function(x, y) x & "," & y)))
                ' The first two data bytes are passed over, and the six values 1 to 6 fill x0 to h
                ' in order.
                Case &HC0 : afp.GOCA_GetBOXinfo_Bytes(goca, pos, 16, x0, y0, x1, y1, w, h) : out.Add("BOX " & String.Join(",", New Integer() {x0, y0, x1, y1, w, h}))
                Case &HE1
                    ' The offsets are signed single bytes added to the start (5, 6): X'10 F0' is
                    ' +16, -16 and X'FE 02' is -2, +2.
                    afp.GOCA_GetRLINEinfo_Bytes(goca, pos, 10, x0, y0, xs, ys, n)
                    out.Add("RLINE " & x0 & "," & y0 & " " & n & ":" & String.Join(";", xs.Zip(ys, Function(x, y) x & "," & y)))
                ' The multiplier X'02 80' is 2 + 128/256 = 2.5, the start angle X'005A 8000' is 90
                ' + 32768/65536 = 90.5, and the sweep X'00B4 0000' is 180.
                Case &HE3 : afp.GOCA_GetPARCinfo_Bytes(goca, pos, 20, x0, y0, x1, y1, m, a1, a2) : out.Add("PARC " & String.Join(",", New Integer() {x0, y0, x1, y1}) & " " & m & " " & a1 & " " & a2)
                ' SECOL keeps both bytes, X'FF07'.
                Case &H26 : afp.GOCA_GetSECOLinfo_Bytes(goca, pos, 4, x0) : out.Add("SECOL " & Hex(x0))
                ' X'01 40' is 1 + 64/256 = 1.25.
                Case &H11 : afp.GOCA_GetSFLWinfo_Bytes(goca, pos, 4, m) : out.Add("SFLW " & m)
                ' SPCOL carries colour space 1, four reserved bytes, sizes 8, 8, 8, 0, then the
                ' values 10, 20 and 30.
                Case &HB2 : afp.GOCA_GetSPCOLinfo_Bytes(goca, pos, 15, x0, y0, x1) : out.Add("SPCOL " & x0 & "," & y0 & "," & x1)
            End Select
            Dim orderCode, orderLen As Integer
            afp.AFPfield_ReadGOCAorder_Bytes(goca, pos, orderCode, orderLen)
            ' Every order here has a one-byte code, so the reader's code must equal the first
            ' byte.
            Assert.Equal(CInt(code), orderCode)
            pos += orderLen
        Loop
        Assert.Equal({"BSG TrueTrueFalse", "SCOL 2 RED", "BAR TrueTrue", "LINE 10,20 2:100,20;-100,50", "BOX 1,2,3,4,5,6",
                      "RLINE 5,6 2:16,-16;-2,2", "PARC 1,2,3,4 2.5 90.5 180", "SECOL FF07", "SFLW 1.25", "SPCOL 10,20,30"}, out.ToArray())
    End Sub

    <Fact>
    Public Sub GOCA_ShortOrders_AndCurrentPositionForms()
        Dim afp As New clsAFP
        Dim x0, y0, n As Integer, xs() As Integer = Nothing, ys() As Integer = Nothing, s As String = ""
        ' LENGTH X'0C' claims 12 bytes but only 6 remain, so the full point (1, 2) is kept, the
        ' half point X'0003' is dropped, and n is 1.
        afp.GOCA_GetCLINEinfo_Bytes(B(&H81, &HC, &H0, &H1, &H0, &H2, &H0, &H3), 0, 14, xs, ys, n) ' length past the data
        Assert.Equal(1, n)
        Assert.Equal({1, 2}, {xs(0), ys(0)})
        afp.GOCA_GetMRKinfo_Bytes(B(&HC2, &H0), 0, 2, xs, ys, n)                                  ' no points: arrays keep one entry
        Assert.Equal(0, n)
        Assert.Single(xs)
        ' The point (7, 8) comes after two leading bytes, and n is passed for both of the last two
        ' outputs; neither is in the data, so n ends as 0.
        afp.GOCA_GetCBOXinfo_Bytes(B(&H80, &H6, &H0, &H0, &H0, &H7, &H0, &H8), 0, 8, x0, y0, n, n)
        Assert.Equal({7, 8, 0}, {x0, y0, n})
        afp.GOCA_GetCCHSTinfo_Bytes(B(&H83, &H3, &HC1, &HC2, &HC3), 0, 5, s)                     ' EBCDIC "ABC"
        Assert.Equal("ABC", s)
        Dim m, a1, a2 As Double
        ' The point is (9, 10) and the multiplier X'01 00' is 1.0; the angles lie past the data
        ' and come back as 0.
        afp.GOCA_GetCPARCinfo_Bytes(B(&HA3, &H6, &H0, &H9, &H0, &HA, &H1, &H0), 0, 8, x0, y0, m, a1, a2) ' angles cut off
        Assert.Equal({9.0, 10.0, 1.0, 0.0, 0.0}, {x0, y0, m, a1, a2})
        afp.GOCA_GetSLWinfo_Bytes(B(&H19), 0, 1, x0)                                               ' two-byte order cut to one
        Assert.Equal(0, x0)
    End Sub

    ' An order code above X'40' with bit X'80' clear and X'08' set (X'78') is a two-byte order to
    ' the reader of the orders as to the decoders, so the Set Color after it is read.
    <Fact>
    Public Sub GOCA_TwoByteOrderAboveX40_ReaderAndDecoderAgree()
        Dim afp As New clsAFP
        Dim goca = B(&H78, &H2, &HA, &H2)
        Dim code, length, count As Integer, data() As Byte = Nothing
        afp.AFPfield_ReadGOCAorder_Bytes(goca, 0, code, length)
        ' IMD is decoded with the length the reader gave, 2, which leaves 1 data byte.
        afp.GOCA_GetIMDinfo_Bytes(goca, 0, length, data, count)
        Assert.Equal({&H78, 2, 1}, {code, length, count})
        ' Stepping by that length lands on X'0A 02', the Set Color.
        afp.AFPfield_ReadGOCAorder_Bytes(goca, 2, code, length)
        Assert.Equal({&HA, 2}, {code, length})
    End Sub

    ' An IPD field (5A header) holding begin segment, image size, encoding, IDE size, band
    ' parameter and image data whose declared length runs past the field.
    <Fact>
    Public Sub IOCA_ImageDataFieldDecoded()
        Dim afp As New clsAFP
        Dim ipd = B(&H5A, &H0, &H2D, &HD3, &HEE, &HFB, &H0, &H0, &H0,
                    &H70, &H4, &H0, &H0, &H0, &H1,
                    &H94, &H9, &H0, &H9, &H60, &H9, &H60, &H6, &H40, &H3, &H20,
                    &H95, &H3, &H82, &H1, &H1,
                    &H96, &H1, &H1,
                    &H98, &H4, &H3, &H8, &H8, &H8,
                    &HFE, &H92, &H0, &H8, &H11, &H22, &H33)
        Dim seen As New List(Of String)
        ' Starting at 9 skips the X'5A' and the 8 header bytes, landing on the first IOCA command.
        Dim pos As Integer = 9, code, length As Integer
        Dim info As String = "", w, h, rx, ry As Integer, comp As Byte, btt, rtl, ridic As Boolean
        Dim bands() As Integer = Nothing, data() As Byte = Nothing
        Do While pos < ipd.Length
            afp.AFPfield_ReadIOCAcommand_Bytes(ipd, pos, code, length)
            Select Case code
                Case &H70 : afp.IOCA_GetBEGINSEGMENTinfo_Bytes(ipd, pos, length, info) : seen.Add(info)
                ' After a unit byte come the resolutions X'0960' = 2400 twice, then width X'0640'
                ' = 1600 and height X'0320' = 800.
                Case &H94 : afp.IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(ipd, pos, w, h, rx, ry) : seen.Add(w & "x" & h & " @ " & rx & "x" & ry)
                Case &H95
                    ' X'82' is the code AFP_GetIOCAencodingString names G4 MMR, and the bytes X'01
                    ' 01' after it give the three flags.
                    afp.IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(ipd, pos, comp, btt, rtl, ridic)
                    seen.Add(Hex(comp) & " " & btt & rtl & ridic)
                Case &H96 : afp.IOCA_GetIDESIZEPARAMETERinfo_Bytes(ipd, pos, w) : seen.Add("IDE " & w)
                ' The band count is 3, with a size of 8 for each band.
                Case &H98 : afp.IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(ipd, pos, w, bands) : seen.Add(w & " bands " & String.Join(",", bands))
                Case &H92
                    ' The array length bounds the read: w gets the declared 8, h the 3 bytes
                    ' present, and data only those 3 bytes.
                    afp.IOCA_GetIMAGEDATAinfo_Bytes(ipd, ipd.Length, pos, data, w, h)
                    seen.Add(w & "/" & h & " " & BitConverter.ToString(data))
            End Select
            pos += length
        Loop
        Assert.Equal({"Name=X'00000001'", "1600x800 @ 2400x2400", "82 FalseTrueTrue", "IDE 1", "3 bands 8,8,8", "8/3 11-22-33"}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub IOCA_ShortFields_AndBandData()
        Dim afp As New clsAFP
        Dim w, h, rx, ry As Integer
        ' LENGTH 3 covers the unit byte and one resolution, X'0960' = 2400, so the other three
        ' outputs are 0.
        afp.IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(B(&H94, &H3, &H0, &H9, &H60), 0, w, h, rx, ry) ' sizes missing
        Assert.Equal({0, 0, 2400, 0}, {w, h, rx, ry})
        Dim bands() As Integer = Nothing
        ' The count byte says 4 but only two size bytes follow, so the reported count is the 2
        ' present.
        afp.IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(B(&H98, &H3, &H4, &H8, &H8), 0, w, bands)       ' count beyond the bytes
        Assert.Equal(2, w)
        ' X'00000100' gives a width of 256 and X'00000080' a height of 128; with no RELRES byte, 1
        ' is returned.
        afp.IOCA_GetTILESIZEinfo_Bytes(B(&HB6, &H8, 0, 0, 1, 0, 0, 0, 0, &H80), 0, 10, w, h, rx)   ' RELRES absent
        Assert.Equal({256, 128, 1}, {w, h, rx})
        Dim data() As Byte = Nothing, declared, inField As Integer
        ' The band number is 2. LENGTH 6 less three leading bytes declares 3 data bytes, and only
        ' X'AA' is present.
        afp.IOCA_GetBANDIMAGEDATAinfo_Bytes(B(&HFE, &H9C, &H0, &H6, &H2, &H0, &H0, &HAA), 0, rx, data, declared, inField)
        Assert.Equal({2, 3, 1}, {rx, declared, inField})
        Dim add, grey As Boolean, model As Byte, s1, s2, s3, s4 As Integer
        ' The flag byte X'80' sets neither output, model 4 and sizes 8, 8, 8 fill the eight bytes,
        ' and the fourth size is 0.
        afp.IOCA_GetIDESTRUCTUREinfo_Bytes(B(&H9B, &H8, &H80, &H4, 0, 0, 0, 8, 8, 8), 0, add, grey, model, s1, s2, s3, s4)
        Assert.Equal({False, False}, {add, grey})
        Assert.Equal({4, 8, 8, 8, 0}, {CInt(model), s1, s2, s3, s4})
    End Sub

    <Fact>
    Public Sub IOCA_ImageSizeFromJpegData()
        Dim afp As New clsAFP
        ' The JFIF APP0 gives densities X'0096' = 150 and X'0048' = 72, then SOF0 (X'FFC0') gives
        ' height X'0040' = 64 and width X'0080' = 128.
        Dim jpeg = B(&HFF, &HD8, &HFF, &HE0, &H0, &H10, &H4A, &H46, &H49, &H46, &H0, &H1, &H1, &H1, &H0, &H96, &H0, &H48, &H0, &H0,
                     &HFF, &HC0, &H0, &H11, &H8, &H0, &H40, &H0, &H80, &H3, 1, &H11, 0, 2, &H11, 0, 3, &H11, 0, &HFF, &HD9)
        Dim w, h, dx, dy As Integer
        afp.IOCA_GetImageSizeFromIPDimageData(jpeg, w, h, dx, dy)
        Assert.Equal({128, 64, 150, 72}, {w, h, dx, dy})
        ' Without JPEG markers all four sizes come back as 0.
        afp.IOCA_GetImageSizeFromIPDimageData(B(&H1, &H2, &H3, &H4, &H5), w, h, dx, dy)        ' not JPEG (e.g. LZW data)
        Assert.Equal({0, 0, 0, 0}, {w, h, dx, dy})
    End Sub

End Class
