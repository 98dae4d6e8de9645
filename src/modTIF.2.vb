' Part of a TIFF-reading module: it builds the CCITT fax code tables once per process, reads and
' checks TIFF headers from a file or a stream, decodes multi-byte integers and 32-bit floats in
' either byte order, maps tag and compression codes to display names, and pulls the single strip
' out of a one-strip Group4 image. The header readers pick a reverseBytes flag from the byte-order
' mark, and that flag is then passed to TIF_2BytesToINT and TIF_4BytesToINT for every later
' number. The CCITT string and bit tables and CCITT_InitComplete are shared module state;
' CCITT_InitLock serialises their set-up. The single-strip Group4 routines call three TIFread_
' helpers in a fixed order: first-image offset, then strip positions, then image info.
Option Strict On
Imports System.IO

Partial Module modTIF

    'CCITT-relvant items

    Private ReadOnly CCITT_InitLock As New Object()

    ''' <summary>
    ''' Fills the white and black code-string tables (104 entries each) and their bit-array forms.
    ''' It uses double-checked locking, so it can be called before every CCITT use at little cost
    ''' after the first time.
    ''' </summary>
    Private Sub CCITT_InitConstants()

        ' Fast path: once the tables are built, callers skip the lock entirely.
        If CCITT_InitComplete = False Then
            SyncLock CCITT_InitLock
                ' A second check inside the lock stops a thread that waited on the lock from
                ' rebuilding tables that another thread has just finished.
                If CCITT_InitComplete Then Exit Sub
                ' ReDim Preserve sets both arrays to exactly 104 slots (0 to 103). The loops below
                ' take their bounds from these lengths, so adding codes means widening this range
                ' too.
                ReDim Preserve CCITT_HuffmanCodesW(0 To 103)
                ReDim Preserve CCITT_HuffmanCodesB(0 To 103)

                'White Codes
                CCITT_HuffmanCodesW(0) = "00110101"
                CCITT_HuffmanCodesW(1) = "000111"
                CCITT_HuffmanCodesW(2) = "0111"
                CCITT_HuffmanCodesW(3) = "1000"
                CCITT_HuffmanCodesW(4) = "1011"
                CCITT_HuffmanCodesW(5) = "1100"
                CCITT_HuffmanCodesW(6) = "1110"
                CCITT_HuffmanCodesW(7) = "1111"
                CCITT_HuffmanCodesW(8) = "10011"
                CCITT_HuffmanCodesW(9) = "10100"
                CCITT_HuffmanCodesW(10) = "00111"
                CCITT_HuffmanCodesW(11) = "01000"
                CCITT_HuffmanCodesW(12) = "001000"
                CCITT_HuffmanCodesW(13) = "000011"
                CCITT_HuffmanCodesW(14) = "110100"
                CCITT_HuffmanCodesW(15) = "110101"
                CCITT_HuffmanCodesW(16) = "101010"
                CCITT_HuffmanCodesW(17) = "101011"
                CCITT_HuffmanCodesW(18) = "0100111"
                CCITT_HuffmanCodesW(19) = "0001100"
                CCITT_HuffmanCodesW(20) = "0001000"
                CCITT_HuffmanCodesW(21) = "0010111"
                CCITT_HuffmanCodesW(22) = "0000011"
                CCITT_HuffmanCodesW(23) = "0000100"
                CCITT_HuffmanCodesW(24) = "0101000"
                CCITT_HuffmanCodesW(25) = "0101011"
                CCITT_HuffmanCodesW(26) = "0010011"
                CCITT_HuffmanCodesW(27) = "0100100"
                CCITT_HuffmanCodesW(28) = "0011000"
                CCITT_HuffmanCodesW(29) = "00000010"
                CCITT_HuffmanCodesW(30) = "00000011"
                CCITT_HuffmanCodesW(31) = "00011010"
                CCITT_HuffmanCodesW(32) = "00011011"
                CCITT_HuffmanCodesW(33) = "00010010"
                CCITT_HuffmanCodesW(34) = "00010011"
                CCITT_HuffmanCodesW(35) = "00010100"
                CCITT_HuffmanCodesW(36) = "00010101"
                CCITT_HuffmanCodesW(37) = "00010110"
                CCITT_HuffmanCodesW(38) = "00010111"
                CCITT_HuffmanCodesW(39) = "00101000"
                CCITT_HuffmanCodesW(40) = "00101001"
                CCITT_HuffmanCodesW(41) = "00101010"
                CCITT_HuffmanCodesW(42) = "00101011"
                CCITT_HuffmanCodesW(43) = "00101100"
                CCITT_HuffmanCodesW(44) = "00101101"
                CCITT_HuffmanCodesW(45) = "00000100"
                CCITT_HuffmanCodesW(46) = "00000101"
                CCITT_HuffmanCodesW(47) = "00001010"
                CCITT_HuffmanCodesW(48) = "00001011"
                CCITT_HuffmanCodesW(49) = "01010010"
                CCITT_HuffmanCodesW(50) = "01010011"
                CCITT_HuffmanCodesW(51) = "01010100"
                CCITT_HuffmanCodesW(52) = "01010101"
                CCITT_HuffmanCodesW(53) = "00100100"
                CCITT_HuffmanCodesW(54) = "00100101"
                CCITT_HuffmanCodesW(55) = "01011000"
                CCITT_HuffmanCodesW(56) = "01011001"
                CCITT_HuffmanCodesW(57) = "01011010"
                CCITT_HuffmanCodesW(58) = "01011011"
                CCITT_HuffmanCodesW(59) = "01001010"
                CCITT_HuffmanCodesW(60) = "01001011"
                CCITT_HuffmanCodesW(61) = "00110010"
                CCITT_HuffmanCodesW(62) = "00110011"
                CCITT_HuffmanCodesW(63) = "00110100"
                CCITT_HuffmanCodesW(64) = "11011"
                CCITT_HuffmanCodesW(65) = "10010"
                CCITT_HuffmanCodesW(66) = "010111"
                CCITT_HuffmanCodesW(67) = "0110111"
                CCITT_HuffmanCodesW(68) = "00110110"
                CCITT_HuffmanCodesW(69) = "00110111"
                CCITT_HuffmanCodesW(70) = "01100100"
                CCITT_HuffmanCodesW(71) = "01100101"
                CCITT_HuffmanCodesW(72) = "01101000"
                CCITT_HuffmanCodesW(73) = "01100111"
                CCITT_HuffmanCodesW(74) = "011001100"
                CCITT_HuffmanCodesW(75) = "011001101"
                CCITT_HuffmanCodesW(76) = "011010010"
                CCITT_HuffmanCodesW(77) = "011010011"
                CCITT_HuffmanCodesW(78) = "011010100"
                CCITT_HuffmanCodesW(79) = "011010101"
                CCITT_HuffmanCodesW(80) = "011010110"
                CCITT_HuffmanCodesW(81) = "011010111"
                CCITT_HuffmanCodesW(82) = "011011000"
                CCITT_HuffmanCodesW(83) = "011011001"
                CCITT_HuffmanCodesW(84) = "011011010"
                CCITT_HuffmanCodesW(85) = "011011011"
                CCITT_HuffmanCodesW(86) = "010011000"
                CCITT_HuffmanCodesW(87) = "010011001"
                CCITT_HuffmanCodesW(88) = "010011010"
                CCITT_HuffmanCodesW(89) = "011000"
                CCITT_HuffmanCodesW(90) = "010011011"
                ' From index 91 to 103 the white strings match the black ones entry for entry, so
                ' a change here needs the same change in the black table.
                CCITT_HuffmanCodesW(91) = "00000001000"
                CCITT_HuffmanCodesW(92) = "00000001100"
                CCITT_HuffmanCodesW(93) = "00000001101"
                CCITT_HuffmanCodesW(94) = "000000010010"
                CCITT_HuffmanCodesW(95) = "000000010011"
                CCITT_HuffmanCodesW(96) = "000000010100"
                CCITT_HuffmanCodesW(97) = "000000010101"
                CCITT_HuffmanCodesW(98) = "000000010110"
                CCITT_HuffmanCodesW(99) = "000000010111"
                CCITT_HuffmanCodesW(100) = "000000011100"
                CCITT_HuffmanCodesW(101) = "000000011101"
                CCITT_HuffmanCodesW(102) = "000000011110"
                CCITT_HuffmanCodesW(103) = "000000011111"

                'Black Codes
                CCITT_HuffmanCodesB(0) = "0000110111"
                CCITT_HuffmanCodesB(1) = "010"
                CCITT_HuffmanCodesB(2) = "11"
                CCITT_HuffmanCodesB(3) = "10"
                CCITT_HuffmanCodesB(4) = "011"
                CCITT_HuffmanCodesB(5) = "0011"
                CCITT_HuffmanCodesB(6) = "0010"
                CCITT_HuffmanCodesB(7) = "00011"
                CCITT_HuffmanCodesB(8) = "000101"
                CCITT_HuffmanCodesB(9) = "000100"
                CCITT_HuffmanCodesB(10) = "0000100"
                CCITT_HuffmanCodesB(11) = "0000101"
                CCITT_HuffmanCodesB(12) = "0000111"
                CCITT_HuffmanCodesB(13) = "00000100"
                CCITT_HuffmanCodesB(14) = "00000111"
                CCITT_HuffmanCodesB(15) = "000011000"
                CCITT_HuffmanCodesB(16) = "0000010111"
                CCITT_HuffmanCodesB(17) = "0000011000"
                CCITT_HuffmanCodesB(18) = "0000001000"
                CCITT_HuffmanCodesB(19) = "00001100111"
                CCITT_HuffmanCodesB(20) = "00001101000"
                CCITT_HuffmanCodesB(21) = "00001101100"
                CCITT_HuffmanCodesB(22) = "00000110111"
                CCITT_HuffmanCodesB(23) = "00000101000"
                CCITT_HuffmanCodesB(24) = "00000010111"
                CCITT_HuffmanCodesB(25) = "00000011000"
                CCITT_HuffmanCodesB(26) = "000011001010"
                CCITT_HuffmanCodesB(27) = "000011001011"
                CCITT_HuffmanCodesB(28) = "000011001100"
                CCITT_HuffmanCodesB(29) = "000011001101"
                CCITT_HuffmanCodesB(30) = "000001101000"
                CCITT_HuffmanCodesB(31) = "000001101001"
                CCITT_HuffmanCodesB(32) = "000001101010"
                CCITT_HuffmanCodesB(33) = "000001101011"
                CCITT_HuffmanCodesB(34) = "000011010010"
                CCITT_HuffmanCodesB(35) = "000011010011"
                CCITT_HuffmanCodesB(36) = "000011010100"
                CCITT_HuffmanCodesB(37) = "000011010101"
                CCITT_HuffmanCodesB(38) = "000011010110"
                CCITT_HuffmanCodesB(39) = "000011010111"
                CCITT_HuffmanCodesB(40) = "000001101100"
                CCITT_HuffmanCodesB(41) = "000001101101"
                CCITT_HuffmanCodesB(42) = "000011011010"
                CCITT_HuffmanCodesB(43) = "000011011011"
                CCITT_HuffmanCodesB(44) = "000001010100"
                CCITT_HuffmanCodesB(45) = "000001010101"
                CCITT_HuffmanCodesB(46) = "000001010110"
                CCITT_HuffmanCodesB(47) = "000001010111"
                CCITT_HuffmanCodesB(48) = "000001100100"
                CCITT_HuffmanCodesB(49) = "000001100101"
                CCITT_HuffmanCodesB(50) = "000001010010"
                CCITT_HuffmanCodesB(51) = "000001010011"
                CCITT_HuffmanCodesB(52) = "000000100100"
                CCITT_HuffmanCodesB(53) = "000000110111"
                CCITT_HuffmanCodesB(54) = "000000111000"
                CCITT_HuffmanCodesB(55) = "000000100111"
                CCITT_HuffmanCodesB(56) = "000000101000"
                CCITT_HuffmanCodesB(57) = "000001011000"
                CCITT_HuffmanCodesB(58) = "000001011001"
                CCITT_HuffmanCodesB(59) = "000000101011"
                CCITT_HuffmanCodesB(60) = "000000101100"
                CCITT_HuffmanCodesB(61) = "000001011010"
                CCITT_HuffmanCodesB(62) = "000001100110"
                CCITT_HuffmanCodesB(63) = "000001100111"
                CCITT_HuffmanCodesB(64) = "0000001111"
                CCITT_HuffmanCodesB(65) = "000011001000"
                CCITT_HuffmanCodesB(66) = "000011001001"
                CCITT_HuffmanCodesB(67) = "000001011011"
                CCITT_HuffmanCodesB(68) = "000000110011"
                CCITT_HuffmanCodesB(69) = "000000110100"
                CCITT_HuffmanCodesB(70) = "000000110101"
                CCITT_HuffmanCodesB(71) = "0000001101100"
                CCITT_HuffmanCodesB(72) = "0000001101101"
                CCITT_HuffmanCodesB(73) = "0000001001010"
                CCITT_HuffmanCodesB(74) = "0000001001011"
                CCITT_HuffmanCodesB(75) = "0000001001100"
                CCITT_HuffmanCodesB(76) = "0000001001101"
                CCITT_HuffmanCodesB(77) = "0000001110010"
                CCITT_HuffmanCodesB(78) = "0000001110011"
                CCITT_HuffmanCodesB(79) = "0000001110100"
                CCITT_HuffmanCodesB(80) = "0000001110101"
                CCITT_HuffmanCodesB(81) = "0000001110110"
                CCITT_HuffmanCodesB(82) = "0000001110111"
                CCITT_HuffmanCodesB(83) = "0000001010010"
                CCITT_HuffmanCodesB(84) = "0000001010011"
                CCITT_HuffmanCodesB(85) = "0000001010100"
                CCITT_HuffmanCodesB(86) = "0000001010101"
                CCITT_HuffmanCodesB(87) = "0000001011010"
                CCITT_HuffmanCodesB(88) = "0000001011011"
                CCITT_HuffmanCodesB(89) = "0000001100100"
                CCITT_HuffmanCodesB(90) = "0000001100101"
                ' These last thirteen black entries repeat white entries 91 to 103 exactly.
                CCITT_HuffmanCodesB(91) = "00000001000"
                CCITT_HuffmanCodesB(92) = "00000001100"
                CCITT_HuffmanCodesB(93) = "00000001101"
                CCITT_HuffmanCodesB(94) = "000000010010"
                CCITT_HuffmanCodesB(95) = "000000010011"
                CCITT_HuffmanCodesB(96) = "000000010100"
                CCITT_HuffmanCodesB(97) = "000000010101"
                CCITT_HuffmanCodesB(98) = "000000010110"
                CCITT_HuffmanCodesB(99) = "000000010111"
                CCITT_HuffmanCodesB(100) = "000000011100"
                CCITT_HuffmanCodesB(101) = "000000011101"
                CCITT_HuffmanCodesB(102) = "000000011110"
                CCITT_HuffmanCodesB(103) = "000000011111"

                ' The string tables are complete at this point; each code string is now turned
                ' into a bit-array form, starting at bit 0, for the bit-level routines to use.
                If CCITT_InitComplete = False Then
                    SyncLock CCITT_Bits_HuffmanCodesW
                        ' Both bit tables are sized from the black table's length. This works only
                        ' because the two string tables were both given 104 entries above.
                        ReDim Preserve CCITT_Bits_HuffmanCodesB(0 To CCITT_HuffmanCodesB.Length - 1)
                        ReDim Preserve CCITT_Bits_HuffmanCodesW(0 To CCITT_HuffmanCodesB.Length - 1)

                        ' Entry i of each bit table corresponds to entry i of the matching string
                        ' table, so lookups by index stay in step between the two forms.
                        For i As Int32 = 0 To CCITT_HuffmanCodesB.Length - 1
                            BitArray_SetBitsByString(CCITT_Bits_HuffmanCodesB(i), CCITT_HuffmanCodesB(i), 0)
                        Next
                        For i As Int32 = 0 To CCITT_HuffmanCodesW.Length - 1
                            BitArray_SetBitsByString(CCITT_Bits_HuffmanCodesW(i), CCITT_HuffmanCodesW(i), 0)
                        Next
                    End SyncLock
                End If

                ' The flag is set last, after both the string and bit tables are filled. Setting
                ' it earlier would let another thread's outer check skip the lock and read tables
                ' that are still half-built.
                CCITT_InitComplete = True
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of bytes one row of pixels needs, rounding any partial byte up. Example:
    ''' width 10 at 1 bit per pixel gives 10/8 = 1.25, which becomes 2; width 1728 at 1 bit gives
    ''' exactly 216.
    ''' </summary>
    Function TIF_GetBytesPerScanLine(ByVal imgWidth As Int32, ByVal imgBitsPerPixel As Int32) As Int32

        Dim iWid As Int32
        ' The division by 8 is floating point, so a fractional byte count survives long enough to
        ' be detected.
        Dim iMod As Double = ((imgWidth * imgBitsPerPixel) / 8)
        iWid = CInt(Fix(iMod))
        ' Fix truncates, so any leftover fraction means a partly used byte, and the row needs one
        ' more byte.
        If iMod > iWid Then
            iWid = iWid + 1
        End If

        Return iWid

    End Function

    ''' <summary>
    ''' Combines four bytes into an Int32. The bytes are passed in file order, and reverseBytes says
    ''' whether the first byte is the least significant. A NumBitsForSIGN above 0 makes the result
    ''' two's-complement signed at that width. The ByRef parameters are read but never changed.
    ''' </summary>
    Private Function TIF_4BytesToINT(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
                                ByVal NumBitsForSIGN As Int32, ByVal reverseBytes As Boolean) As Int32

        Dim retValue As Int32 = 0
        Dim bb(0 To 3) As Byte

        ' On a little-endian host, BitConverter reads bb(0) as the least significant byte. With
        ' reverseBytes False, ByteHigh is therefore the top byte. With True, the first argument
        ' becomes the lowest byte: file bytes 04 00 00 00 give 4.
        If reverseBytes = False Then
            bb(0) = ByteLow
            bb(1) = ByteMidL
            bb(2) = ByteMidH
            bb(3) = ByteHigh
        Else
            bb(3) = ByteLow
            bb(2) = ByteMidL
            bb(1) = ByteMidH
            bb(0) = ByteHigh
        End If

        Dim value As UInt32 = BitConverter.ToUInt32(bb, 0)

        ' The 2 ^ operator yields a Double, so the comparison and the subtraction are done in
        ' Double. Example with 16 sign bits: 65535 is above 32767, so the result is 65535 - 65536
        ' = -1.
        If NumBitsForSIGN > 0 Then 'Then calc as a negative value
            If value > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                retValue = CInt(value - (2 ^ (NumBitsForSIGN)))
            Else
                retValue = CInt(value)
            End If
        Else
            retValue = CInt(value)
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Decodes a 32-bit single-precision float whose bytes are given most significant first. It
    ''' splits out the sign, the 8 exponent bits and the 23 fraction bits by hand and rebuilds the
    ''' value as a Double.
    ''' </summary>
    Private Function TIF_Float32_2_Double(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Double

        'TIF spec
        'IEEE standard: value = (1 + fraction) * 2 ^ ( exponent - 127 ) 
        'uses 4 bytes of memory 
        '   bit 31   = sign 
        '   bit 30-23 = exponent (bias 127= 2^0) 
        '   bit 22-0 = fraction   (fraction is a decimal fraction) 

        Dim isNegative As Boolean
        ' The top bit is the sign. It is cleared here so that ByteHigh holds only the upper 7
        ' exponent bits.
        If (ByteHigh And &H80) = &H80 Then isNegative = True : ByteHigh = CByte(ByteHigh Xor &H80) Else isNegative = False
        Dim fractionPart As Int32
        Dim decLeftPart As Int32
        ' The top bit of the second byte is the lowest exponent bit (decLeftPart). The remaining 7
        ' bits are the high part of the 23-bit fraction.
        If (ByteMidH And &H80) = &H80 Then fractionPart = ByteMidH Xor &H80 : decLeftPart = 1 Else fractionPart = ByteMidH : decLeftPart = 0
        Dim fractionInt, Exponent As Int32
        Dim b0 As Byte = 0
        ' A zero top byte plus the three fraction bytes, read with reverseBytes False, gives the
        ' fraction as an integer from 0 to 8388607 (2^23 - 1).
        fractionInt = TIF_4BytesToINT(b0, CByte(fractionPart), ByteMidL, ByteLow, 0, False)
        ' Shifting the 7 upper exponent bits left by one (times 2) and adding decLeftPart rebuilds
        ' the 8-bit stored exponent; subtracting 127 removes the bias. Example 1.0 (3F 80 00 00):
        ' 63*2 + 1 - 127 = 0, fraction 0, so (1 + 0) * 2^0 = 1.0.
        Exponent = ByteHigh * 2
        Exponent = Exponent + decLeftPart
        Exponent = Exponent - 127

        Dim retValue As Double
        ' A stored exponent of 0 shows up here as -127. That case uses the form with no leading 1
        ' and a fixed scale of 2^-126; every other exponent adds the implicit leading 1. Dividing
        ' by 8388608 turns the 23-bit fraction into a value from 0 up to, but not including, 1.
        If Exponent = -127 Then retValue = (fractionInt / 8388608.0R) * (2.0R ^ -126) Else retValue = (1.0R + fractionInt / 8388608.0R) * (2.0R ^ Exponent)
        If isNegative Then retValue = -retValue
        Return retValue

    End Function

    ''' <summary>
    ''' Turns a numeric TIFF tag code into a readable name for display. The cases are not in numeric
    ''' order, but each code appears once, so the order does not change the result.
    ''' </summary>
    Function TIF_GetValueTypeString(ByVal tifDataTypeCode As Integer) As String

        Select Case tifDataTypeCode
            Case 254
                TIF_GetValueTypeString = "NewSubFileType"
            Case 255
                TIF_GetValueTypeString = "SubFileType"
            Case 256
                TIF_GetValueTypeString = "ImageWidth"
            Case 257
                TIF_GetValueTypeString = "ImageHeight"
            Case 258
                TIF_GetValueTypeString = "BitsPerSample"
            Case 259
                TIF_GetValueTypeString = "CompressionCode"
            Case 262
                TIF_GetValueTypeString = "Photometric Interpretation"
            Case 263
                TIF_GetValueTypeString = "Threshholding"
            Case 264
                TIF_GetValueTypeString = "CellWidth"
            Case 265
                TIF_GetValueTypeString = "CellHeight"
            Case 266
                TIF_GetValueTypeString = "FillOrder"
            Case 269
                TIF_GetValueTypeString = "Document Name"
            Case 270
                TIF_GetValueTypeString = "Image Description"
            Case 271
                TIF_GetValueTypeString = "Make"
            Case 272
                TIF_GetValueTypeString = "Model"
            Case 273
                TIF_GetValueTypeString = "StripOffsets"
            Case 274
                TIF_GetValueTypeString = "Orientation"
            Case 277
                TIF_GetValueTypeString = "SamplesPerPixel"
            Case 278
                TIF_GetValueTypeString = "RowsPerStrip"
            Case 279
                TIF_GetValueTypeString = "StripByteCounts"
            Case 280
                TIF_GetValueTypeString = "MinSampleValue"
            Case 281
                TIF_GetValueTypeString = "MaxSampleValue"
            Case 282
                TIF_GetValueTypeString = "XResolution"
            Case 283
                TIF_GetValueTypeString = "YResolution"
            Case 284
                TIF_GetValueTypeString = "PlanarConfiguration"
            Case 285
                TIF_GetValueTypeString = "PageName"
            Case 286
                TIF_GetValueTypeString = "XPosition"
            Case 287
                TIF_GetValueTypeString = "YPosition"
            Case 288
                TIF_GetValueTypeString = "FreeOffsets"
            Case 289
                TIF_GetValueTypeString = "FreeByteCounts"
            Case 290
                TIF_GetValueTypeString = "GrayResponseUnit"
            Case 291
                TIF_GetValueTypeString = "GrayResponseCurve"
            Case 292
                TIF_GetValueTypeString = "T4Options"
            Case 293
                TIF_GetValueTypeString = "T6Options"
            Case 296
                TIF_GetValueTypeString = "ResolutionUnit"
            Case 297
                TIF_GetValueTypeString = "PageNumber"
            Case 301
                TIF_GetValueTypeString = "TransferFunction"
            Case 305
                TIF_GetValueTypeString = "Software"
            Case 306
                TIF_GetValueTypeString = "DateTime"
            Case 315
                TIF_GetValueTypeString = "Artist"
            Case 316
                TIF_GetValueTypeString = "HostComputer"
            Case 317
                TIF_GetValueTypeString = "Predictor"
            Case 318
                TIF_GetValueTypeString = "WhitePoint"
            Case 319
                TIF_GetValueTypeString = "PrimaryChromaticities"
            Case 320
                TIF_GetValueTypeString = "ColorMap"
            Case 321
                TIF_GetValueTypeString = "HalfToneHints"
            Case 322
                TIF_GetValueTypeString = "TileWidth"
            Case 323
                TIF_GetValueTypeString = "TileHeight"
            Case 324
                TIF_GetValueTypeString = "TileOffsets"
            Case 325
                TIF_GetValueTypeString = "TileByteCounts"
            Case 332
                TIF_GetValueTypeString = "InkSet"
            Case 333
                TIF_GetValueTypeString = "InkNames"
            Case 334
                TIF_GetValueTypeString = "NumberOfInks"
            Case 336
                TIF_GetValueTypeString = "DotRange"
            Case 337
                TIF_GetValueTypeString = "TargetPrinter"
            Case 338
                TIF_GetValueTypeString = "ExtraSamples"
            Case 339
                TIF_GetValueTypeString = "SampleFormat"
            Case 340
                TIF_GetValueTypeString = "SMinSampleValue"
            Case 341
                TIF_GetValueTypeString = "SMaxSampleValue"
            Case 342
                TIF_GetValueTypeString = "TransferRange"
            Case 512
                TIF_GetValueTypeString = "JPEGProc"
            Case 513
                TIF_GetValueTypeString = "JPEGInterchangeFormat"
            Case 514
                TIF_GetValueTypeString = "JPEGInterchangeFormatLength"
            Case 515
                TIF_GetValueTypeString = "JPEGRestartInterval"
            Case 517
                TIF_GetValueTypeString = "JPEGLosslessPredictors"
            Case 518
                TIF_GetValueTypeString = "JPEGPointTransforms"
            Case 519
                TIF_GetValueTypeString = "JPEGQTables"
            Case 520
                TIF_GetValueTypeString = "JPEGDCTables"
            Case 521
                TIF_GetValueTypeString = "JPEGACTables"
            Case 529
                TIF_GetValueTypeString = "YCbCrCoefficients"
            Case 530
                TIF_GetValueTypeString = "YCbCrSubSampling"
            Case 531
                TIF_GetValueTypeString = "YCbCrPositioning"
            Case 532
                TIF_GetValueTypeString = "ReferenceBlackWhite"
            Case 33432
                TIF_GetValueTypeString = "Copyright"
            Case 559
                TIF_GetValueTypeString = "StripRowCounts"
            Case 32781
                TIF_GetValueTypeString = "OPIimageID"
            Case 34732
                TIF_GetValueTypeString = "MixedRasterImageLayer"
            Case 700
                TIF_GetValueTypeString = "XMP"
            Case 34665
                TIF_GetValueTypeString = "ExifID"
            Case 34675
                TIF_GetValueTypeString = "ICCprofile"
            Case Else
                ' Any code not listed still returns a string, with the number included, so callers
                ' always get something to show.
                TIF_GetValueTypeString = "Unknown (" & tifDataTypeCode & ")"
        End Select

    End Function

    ''' <summary>
    ''' Maps a compression code to a label by comparing it with the module's compression constants.
    ''' Select Case takes the first matching case.
    ''' </summary>
    Function TIF_GetCompressionString(ByVal tifCompressionCode As Integer) As String

        Select Case tifCompressionCode
            Case TIF_Compression_Group3
                Return "Group3 Fax"
            Case TIF_Compression_Group4
                Return "Group4 Fax"
            Case TIF_Compression_Huffman
                Return "Huffman RLE"
            Case TIF_Compression_Jpeg_Old
                Return "JPEG (old format)"
            Case TIF_Compression_Jpeg
                Return "JPEG"
            Case TIF_Compression_LZW
                Return "LZW"
            Case TIF_Compression_NeXT
                Return "NeXT"
            Case TIF_Compression_None
                Return "None"
            Case TIF_Compression_PackBits
                Return "PackBits"
            Case TIF_Compression_SGILog24
                Return "SGILog24"
            Case TIF_Compression_SGILog32
                Return "SGILog32"
            Case TIF_Compression_ThunderScan
                Return "ThunderScan"
            Case TIF_Compression_ZIP
                Return "ZIP"
            ' Codes that match none of the constants return "Unknown" rather than failing.
            Case Else
                Return "Unknown"
        End Select

    End Function

    ''' <summary>
    ''' Returns how many bytes one value of a TIFF field data type takes, so a caller can multiply
    ''' by the value count to find the field's size.
    ''' </summary>
    Private Function TIF_GetDataTypeSize(ByVal tifDataType As Integer) As Integer

        Select Case tifDataType
            Case TIF_DataType_Byte
                Return 1 '8-bit unsigned integer
            Case TIF_DataType_ASCII
                Return 1 '8-bit byte that contains a 7-bit ASCII code; the last byte must be NUL (binary zero)
            Case TIF_DataType_Short
                Return 2 '16-bit (2-byte) unsigned integer
            Case TIF_DataType_Long
                Return 4 '32-bit (4-byte) unsigned integer
            Case TIF_DataType_Rational
                Return 8 '8-byte rational
            Case TIF_DataType_SByte
                Return 1 '8-bit signed integer
            Case TIF_DataType_Undefined
                Return 1 '8-bit byte that may contain anything, depending on the definition of the field
            Case TIF_DataType_SShort
                Return 2 '16-bit (2-byte) signed integer
            Case TIF_DataType_SLong
                Return 4 '32-bit (4-byte) signed integer (2's complement notation)
            Case TIF_DataType_SRational
                Return 8 '8-byte signed rational
            Case TIF_DataType_Float
                Return 4 '4-byte single precision (32-bit) floating point (IEEE format)
            Case TIF_DataType_Double
                Return 8 '8-byte double precision (64-bit) floating point (IEEE format)
            ' 0 marks a data type this code does not know. A size of 0 makes any count times size
            ' equal 0, so callers can test for it.
            Case Else
                Return 0 'tifDataType invalid
        End Select

    End Function

    ''' <summary>
    ''' Reads the 12-byte header of a TIFF file and checks the byte-order mark and the value 42. It
    ''' returns the byte order, the first image directory position and the file length. It uses a
    ''' file it opens itself, or the caller's already-open file number when one above 0 is passed.
    ''' </summary>
    Function TIFfile_GetFileInfo(ByVal tifFileName As String,
                                   ByRef tifReverseBytes As Boolean, 'lib returns whether the bytes need to be reversed (for INTEL byte alignment)
                                   ByRef tifFirstImageDirOffset As Int64, 'lib returns first image directory offset
                                   ByRef tifFileLength As Int64, 'lib returns file length
                                   Optional ByVal openFileNumber As Int64 = 0 '(Optional) file must be already set-up for binary
                                   ) As Boolean
        'open the file
        Dim bytes(0 To 11) As Byte
        Dim fNum As Int64

        ' The file is opened and closed here only when the caller has not supplied an open file
        ' number. An error while opening jumps to L1, which returns False.
        If openFileNumber < 1 Then
            On Error GoTo L1
            FileNum_OpenBINARY_ReadOnly(tifFileName, fNum, 100000)
            On Error GoTo 0
        Else
            fNum = openFileNumber
        End If

        ' The header is read starting at position 1 into the 12-byte buffer. This file-number
        ' interface numbers positions from 1, which is why the directory offset below gets +1.
        FileNum_Binary_GetBytes(fNum, 1, -1, bytes)

        ' A valid mark is two equal bytes, either "II" or "MM"; anything else falls through to the
        ' failure values at L1.
        If bytes(0) = bytes(1) Then 'first 2 bytes are the reverse of each other (they must match)

            'get file length
            tifFileLength = FileNum_GetFileSize(fNum)

            'close the file
            If openFileNumber < 1 Then FileNum_Close(fNum)

            'first byte must be = to 'I' or 'M'
            Dim reverseBytes As Boolean
            ' "II" means the least significant byte comes first, so reverseBytes is True and
            ' TIF_2BytesToINT and TIF_4BytesToINT put the first byte low. "MM" keeps the most
            ' significant byte first.
            If Chr(bytes(0)) = "I" Then 'INTEL aligned bytes
                reverseBytes = True
            ElseIf Chr(bytes(0)) = "M" Then 'MOTOROLA aligned bytes
                reverseBytes = False
            Else
                GoTo L1
            End If


            ' Bytes 2 and 3 must decode to 42 in the chosen byte order. The 4-byte directory
            ' offset then gets +1 to match the 1-based positions used by the FileNum_ reads. The
            ' stream version below returns it unchanged.
            If TIF_2BytesToINT(bytes(2), bytes(3), 0, reverseBytes) = 42 Then

                'get position which first image directory begins
                tifFirstImageDirOffset = TIF_4BytesToINT(bytes(4), bytes(5), bytes(6), bytes(7), 0, reverseBytes) + 1

                'return reverse byte order flag 
                tifReverseBytes = reverseBytes

                Return True

            End If 'check for 42 the "magic number"

        End If 'check for file header

' Shared failure exit, reached by a bad header, an unknown byte-order mark or an error while
' opening.
L1:
        If openFileNumber < 1 Then FileNum_Close(fNum)
        TIFfile_GetFileInfo = False

        ' On failure the ByRef outputs are set to False, -1 and -1, so callers can test the offset
        ' or length for -1 as well as the return value.
        tifReverseBytes = False
        tifFirstImageDirOffset = -1
        tifFileLength = -1

    End Function

    ''' <summary>
    ''' Stream version of the header check. It reads 12 bytes starting at tifOffset, so the TIFF
    ''' data can sit anywhere inside a larger stream. Unlike the file version, it does not return
    ''' the file length.
    ''' </summary>
    Function TIFstream_GetFileInfo(ByVal tifStream As System.IO.Stream, _
                       ByVal tifOffset As Long, _
                       ByRef tifReverseBytes As Boolean, _
                       ByRef tifFirstImageDirOffset As Int64 _
                       ) As Boolean
        'open the file
        Dim tBytes(0 To 11) As Byte

        ' The stream position is moved to tifOffset, and the read leaves it 12 bytes further on.
        ' Callers must not assume the position is unchanged after this call.
        tifStream.Position = tifOffset
        tifStream.Read(tBytes, 0, tBytes.Length)

        ' Same "II"/"MM" test as in the file version. Here a bad mark or a missing 42 simply
        ' returns False, and the ByRef outputs are left as they were.
        If tBytes(0) = tBytes(1) Then 'first 2 bytes are the reverse of each other (they must match)


            'first byte must be = to 'I' or 'M'
            Dim reverseBytes As Boolean
            If Chr(tBytes(0)) = "I" Then 'INTEL aligned bytes
                reverseBytes = True
            ElseIf Chr(tBytes(0)) = "M" Then 'MOTOROLA aligned bytes
                reverseBytes = False
            Else
                Return False
            End If


            ' The directory offset is returned exactly as stored in the header, with no +1 and
            ' without adding tifOffset.
            If TIF_2BytesToINT(tBytes(2), tBytes(3), 0, reverseBytes) = 42 Then

                'get position which first image directory begins
                tifFirstImageDirOffset = TIF_4BytesToINT(tBytes(4), tBytes(5), tBytes(6), tBytes(7), 0, reverseBytes)

                'return reverse byte order flag 
                tifReverseBytes = reverseBytes

                Return True

            End If 'check for 42 the "magic number"

        End If 'check for file header

        ' On failure the outputs are not reset, so only the return value shows the result.
        Return False

    End Function

    ''' <summary>
    ''' Combines two bytes, given in file order, into an integer, with an optional two's-complement
    ''' sign at NumBitsForSIGN bits. Example: the "II" header bytes 2A 00 with reverseBytes True
    ''' give 0*256 + 42 = 42.
    ''' </summary>
    Private Function TIF_2BytesToINT(ByRef ByteHigh As Byte, ByRef ByteLow As Byte, ByVal NumBitsForSIGN As Int32, ByVal reverseBytes As Boolean) As Int32

        Dim retValue As Int32

        ' With reverseBytes False the first byte is the high byte ("MM" order). With True the
        ' second byte is, which is what "II" files need.
        If reverseBytes = False Then
            retValue = ByteHigh * 256 + ByteLow
        Else
            retValue = ByteLow * 256 + ByteHigh
        End If

        If NumBitsForSIGN > 0 Then 'Then calc as a negative value
            ' With 16 sign bits, 65535 is above 32767 and becomes 65535 - 65536 = -1. Values at or
            ' below the limit are returned unchanged.
            If retValue > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                retValue = CInt(retValue - (2 ^ (NumBitsForSIGN)))
            End If
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Reports whether the first image in the file is stored as a single Group4-compressed strip.
    ''' If it is, it also returns that strip's file position and byte size.
    ''' </summary>
    Function TIFfile_IsSingleStripG4(ByVal tifFileName As String, ByRef yesOffset As Int64, ByRef yesSize As Int32) As Boolean

        Dim retVAL As Boolean
        ' The outputs are reset first, so when the answer is False they read 0, not values left
        ' over from an earlier call.
        yesOffset = 0
        yesSize = 0

        'get offset to first image header
        Dim imgOffsets(0 To 0) As Long, imgCount As Int32
        ' Only the first image is looked at. The helper is asked for one offset, and -1 is passed
        ' for its open file number.
        Call TIFread_GetImageOffsetArray(tifFileName, imgOffsets, imgCount, 1, -1)

        Dim imgStripOffset(0 To 0) As Int64, imgStripSize(0 To 0) As Int32
        Dim stripCount, imgFillOrder As Int32

        ' The strip positions and sizes are read from the first image's directory. Only element 0
        ' is used later, and only when stripCount is 1.
        Call TIFread_GetImageDataPositions(tifFileName, imgOffsets(0), imgStripOffset, imgStripSize, stripCount, imgFillOrder, -1)

        Dim imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP As Int32
        Dim imgCompressionString As String = ""
        ' Only the compression text from this call is used for the decision. Width, height,
        ' resolution and bits per pixel are read but not checked.
        Call TIFread_GetImageInfo(tifFileName, imgOffsets(0), imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP, imgCompressionString, -1)

        ' The compression test looks for "Group4" anywhere in the text, ignoring case
        ' (CompareMethod.Text). Both conditions must hold for the answer to be True.
        If stripCount = 1 And (InStr(1, imgCompressionString, "Group4", CompareMethod.Text) <> 0) Then

            yesOffset = imgStripOffset(0)
            yesSize = imgStripSize(0)
            retVAL = True

        End If


        Return retVAL

    End Function

    ''' <summary>
    ''' Reads the raw compressed bytes of a first image stored as a single Group4 strip into
    ''' retImgBytes. It runs the same three lookups as TIFfile_IsSingleStripG4.
    ''' </summary>
    Function TIFfile_SingleStripG4_GetImageData(ByVal tifFileName As String, _
                                                ByRef retImgBytes() As Byte, _
                                                ByRef retImgByteCount As Int32 _
                                                ) As Boolean

        'get offset to first image header
        Dim imgOffsets(0 To 0) As Long, imgCount As Int32
        ' This is the same lookup order as TIFfile_IsSingleStripG4. The strip offset used later
        ' comes from the second call, and it is passed straight to FileNum_Binary_GetBytes as the
        ' read position.
        Call TIFread_GetImageOffsetArray(tifFileName, imgOffsets, imgCount, 1, -1)

        Dim imgStripOffset(0 To 0) As Int64, imgStripSize(0 To 0) As Int32
        Dim stripCount, imgFillOrder As Int32

        Call TIFread_GetImageDataPositions(tifFileName, imgOffsets(0), imgStripOffset, imgStripSize, stripCount, imgFillOrder, -1)

        Dim imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP As Int32
        Dim imgCompressionString As String = ""
        Call TIFread_GetImageInfo(tifFileName, imgOffsets(0), imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP, imgCompressionString, -1)

        ' If the image has more than one strip or is not Group4, the function returns False and
        ' leaves retImgBytes and retImgByteCount untouched.
        If stripCount = 1 And (InStr(1, imgCompressionString, "Group4", CompareMethod.Text) <> 0) Then

            Dim fNum As Int64 = 0
            Dim fOpen As Boolean = FileNum_OpenBINARY_ReadOnly(tifFileName, fNum, 100000)
            ' The strip size is checked against 0 and the file length before the buffer is
            ' allocated, so a negative or oversized count from the directory cannot set the array
            ' size.
            If imgStripSize(0) < 0 OrElse imgStripSize(0) > FileNum_GetFileSize(fNum) Then
                Call FileNum_Close(fNum)
                Return False
            End If
            ' A strip size of 0 gives the range 0 to -1, which makes an empty array, and the count
            ' is then 0.
            ReDim retImgBytes(0 To imgStripSize(0) - 1)
            Call FileNum_Binary_GetBytes(fNum, imgStripOffset(0), imgStripSize(0), retImgBytes)

            ' The count is taken from the array length, so it always matches the buffer handed
            ' back.
            retImgByteCount = retImgBytes.Length

            Call FileNum_Close(fNum)

            Return True

        End If


        Return False

    End Function

    ''' <summary>
    ''' A quick TIFF test that reads only the first four bytes: a two-character byte-order mark
    ''' followed by the 16-bit value 42 in that byte order.
    ''' </summary>
    Function TIFfile_IsTIF(ByVal tifFileName As String) As Boolean

        Dim fNum As Int64
        Dim retVAL As Boolean = False
        ' Both buffers are given a length of two before reading, and the reads pass -1 for the
        ' count, the same way the header read in TIFfile_GetFileInfo uses its 12-byte buffer.
        Dim txtVAL As String = New String(Chr(0), 2)
        Dim chrVAL(0 To 1) As Byte
        On Error GoTo L0
        Call FileNum_OpenBINARY_ReadOnly(tifFileName, fNum, 100000)
        On Error GoTo 0
        ' Position 1 holds the byte-order mark and position 3 holds the two bytes of the value 42.
        ' This module's file reads number positions from 1.
        Call FileNum_Binary_GetString(fNum, 1, -1, txtVAL)
        Call FileNum_Binary_GetBytes(fNum, 3, -1, chrVAL)
        Call FileNum_Close(fNum)

        ' chrVAL(0) is the third byte in the file and chrVAL(1) is the fourth. The names only fit
        ' the "II" case.
        Dim lowbyte As Int32 = chrVAL(0)
        Dim highbyte As Int32 = chrVAL(1)

        'check first 2 bytes for file type ("II" or "MM")
        If txtVAL = "II" Then 'Intel Byte Order
            ' In "II" order the fourth byte is the high byte, so bytes 2A 00 give 0*256 + 42.
            If (highbyte * 256 + lowbyte) = 42 Then retVAL = True
        ElseIf txtVAL = "MM" Then 'Motorola Byte Order
            ' In "MM" order the third byte is the high byte, so bytes 00 2A give 42.
            If (lowbyte * 256 + highbyte) = 42 Then retVAL = True
        End If

        Return retVAL

' Reached only when opening the file raises an error; the result is then False.
L0:
        Call FileNum_Close(fNum)
        Return False

    End Function

    ''' <summary>
    ''' Reads the compression code of one image. For code 3 it returns group 3 and the T4Options
    ''' value; for code 4 it returns group 4 and the T6Options value; anything else gives 0 for
    ''' both.
    ''' </summary>
    Function TIFread_GetImageCCITTflags(ByVal tifFileName As String, ByVal tifImageOffset As Int64, _
                                        ByRef tifCCITTgroupNumber As Int32, ByRef tifCCITTflags As Int32, _
                                        Optional ByVal tifOpenFileNumber As Int64 = -1) As Boolean
        Dim tmpVal As String
        Dim optVal As String
        ' The value comes back as text and is compared as a string, so only exactly "3" or "4"
        ' selects a fax group.
        tmpVal = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_Compression, tifOpenFileNumber)
        If tmpVal = "3" Then 'CCITT GROUP3
            optVal = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_T4Options, tifOpenFileNumber)
            ' Val turns an empty or non-numeric string into 0, so a missing options field gives
            ' flags of 0 and not an error.
            tifCCITTflags = CInt(Val(optVal))
            tifCCITTgroupNumber = 3
        ElseIf tmpVal = "4" Then 'CCITT GROUP4
            optVal = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_T6Options, tifOpenFileNumber)
            tifCCITTflags = CInt(Val(optVal))
            tifCCITTgroupNumber = 4
        Else
            tifCCITTflags = 0
            tifCCITTgroupNumber = 0
        End If

        ' "-1" is treated as the sign of a missing or unreadable file. The outputs have already
        ' been set to 0 by the Else branch before False is returned.
        If tmpVal = "-1" Then
            Return False 'file not found or is invalid
        End If

        Return True 'file is ok

    End Function

End Module
