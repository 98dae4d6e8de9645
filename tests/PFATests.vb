''' <summary>
''' Checks that a PFB font built in memory converts to PFA text, with the ASCII segment copied
''' unchanged and the binary segment written out as hex.
''' </summary>
Public Class PFATests

    ' A PFB file: segment 1 (ASCII header), segment 2 (binary body), then the end marker.
    Private Shared Function BuildPFB(header As String, body As Byte()) As Byte()
        Dim ms As New MemoryStream()
        Dim h = Text.Encoding.ASCII.GetBytes(header)
        ' Each segment starts with 0x80, its type and a four-byte little-endian length, of which
        ' only the low two bytes are set here.
        ms.Write({&H80, 1, CByte(h.Length And &HFF), CByte(h.Length >> 8), 0, 0}, 0, 6)
        ms.Write(h, 0, h.Length)
        ms.Write({&H80, 2, CByte(body.Length And &HFF), CByte(body.Length >> 8), 0, 0}, 0, 6)
        ms.Write(body, 0, body.Length)
        ' The end marker (type 3) carries no length.
        ms.Write({&H80, 3}, 0, 2)
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub PFB_ConvertsToPFA_WithBodyAsHex()
        Dim pfb = BuildPFB("%!PS-AdobeFont-1.0: Test 001" & vbLf, {&HAB, &H1, &HF0})
        Dim outStream As New MemoryStream()
        modPFA.PFBfile_ConvertToPFAfile(New MemoryStream(pfb), outStream, False)
        Dim pfa = Text.Encoding.ASCII.GetString(outStream.ToArray())
        ' The body bytes 0xAB, 0x01, 0xF0 are expected as upper-case hex directly after the header
        ' line.
        Assert.StartsWith("%!PS-AdobeFont-1.0: Test 001" & vbLf & "AB01F0", pfa)
    End Sub

End Class
