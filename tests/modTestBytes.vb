' Input bytes that the test classes build: AFP structured fields and packed bits.
Friend Module modTestBytes

    ' One structured field: 0x5A, length (8 + data length), identifier, flags, 2 reserved bytes, data.
    Friend Function AFP_StructuredField(id As Integer, data As Byte(), Optional flags As Byte = 0) As Byte()
        Dim fieldLength = 8 + data.Length
        Dim field As New List(Of Byte) From {&H5A, CByte(fieldLength >> 8), CByte(fieldLength And &HFF),
                                             CByte(id >> 16), CByte((id >> 8) And &HFF), CByte(id And &HFF), flags, 0, 0}
        field.AddRange(data)
        Return field.ToArray()
    End Function

    ' EBCDIC (code page 500) of the letters, digits and blanks used in the tests.
    Friend Function Ebc(s As String) As Byte()
        Return Text.Encoding.GetEncoding(500).GetBytes(s)
    End Function

    ' The byte arrays one after the other.
    Friend Function Cat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function

    ' A string of 0 and 1 (blanks left out) packed into bytes, the first bit the highest; the last byte is filled with 0.
    Friend Function ArrayB_FromBitString(bits As String) As Byte()
        bits = bits.Replace(" ", "")
        Dim packed((bits.Length + 7) \ 8 - 1) As Byte
        For i = 0 To bits.Length - 1
            If bits(i) = "1"c Then packed(i \ 8) = packed(i \ 8) Or CByte(128 >> (i Mod 8))
        Next
        Return packed
    End Function

End Module
