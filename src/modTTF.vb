' Declares the GDI and user32 calls that add or remove font files and broadcast font-change
' messages, together with TrueType table tags, name-table IDs and composite-glyph flags. Also
' holds helpers that turn big-endian TrueType bytes into host values and back. The marshal
' functions pin a caller's byte array, copy it into a layout structure, then swap each multi-byte
' field with the ReverseBytes helpers. The ToBytes functions do the same in reverse. The cmap
' routines read the cmap header to find subtable offsets, and then fill a character-code-to-glyph
' array from a chosen subtable.
Imports System.Runtime.InteropServices
Partial Module modTTF

#Region "Structures"
    ''' <summary>
    ''' The Ansi declarations bind the A entry points, so the file name is passed as an ANSI string.
    ''' dwFl takes the FR_ flags below.
    ''' </summary>
    Private Declare Ansi Function AddFontResourceEx Lib "gdi32" Alias "AddFontResourceExA" (ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
    Private Declare Ansi Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" (ByVal lpFileName As String) As Integer
    Private Declare Ansi Function RemoveFontResourceEx Lib "gdi32" Alias "RemoveFontResourceExA" (ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
    ''' <summary>
    ''' lParam is ByRef, so the call receives the address of the IntPtr rather than its value.
    ''' </summary>
    Private Declare Ansi Function SendMessage_Long Lib "user32" Alias "SendMessageA" ( _
       ByVal hWnd As IntPtr, _
       ByVal Msg As Integer, _
       ByVal wParam As Integer, ByRef lParam As IntPtr) _
       As IntPtr
    Private Declare Ansi Function PostMessage_Long Lib "user32" Alias "PostMessageA" ( _
      ByVal hWnd As IntPtr, _
      ByVal Msg As Integer, _
      ByVal wParam As IntPtr, _
      ByVal lParam As IntPtr) _
      As IntPtr

    ''' <summary>
    ''' These are GDI font-resource flags. FR_PRIVATE keeps an added font to the calling process,
    ''' and FR_NOT_ENUM hides it from font enumeration.
    ''' </summary>
    Private Const FR_PRIVATE As Integer = &H10
    Private Const FR_NOT_ENUM As Integer = &H20

    Private Const HWND_BROADCAST As Integer = &HFFFFFFFF
    ''' <summary>
    ''' WM_FONTCHANGE is the message windows receive after the set of installed fonts changes.
    ''' </summary>
    Private Const WM_FONTCHANGE As Integer = &H1D

    Private Const SMTO_NORMAL As Integer = &H0
    Private Const SMTO_BLOCK As Integer = &H1
    Private Const SMTO_ABORTIFHUNG As Integer = &H2

#Region "GLYF flags"
    ''' <summary>
    ''' These are the component flags of a composite glyph in the glyf table. Each one is a single
    ''' bit, so they are tested or combined with And and Or.
    ''' </summary>
    Private Const GLYFflag_ARG_1_AND_2_ARE_WORDS As Integer = &H1
    Private Const GLYFflag_ARGS_ARE_XY_VALUES As Integer = &H2
    Private Const GLYFflag_ROUND_XY_TO_GRID As Integer = &H4
    Private Const GLYFflag_WE_HAVE_A_SCALE As Integer = &H8
    Private Const GLYFflag_RESERVED As Integer = &H10
    Private Const GLYFflag_MORE_COMPONENTS As Integer = &H20
    Private Const GLYFflag_WE_HAVE_A_TWO_BY_TWO As Integer = &H80
    Private Const GLYFflag_WE_HAVE_INSTRUCTIONS As Integer = &H100
    Private Const GLYFflag_USE_MY_METRICS As Integer = &H200
#End Region

#Region "TTF table names"
    ''' <summary>
    ''' Table tags are exactly four characters and case matters. This is why the cvt tag keeps its
    ''' trailing space.
    ''' </summary>
    Private Const TTF_CMAP As String = "cmap"
    Private Const TTF_GLYF As String = "glyf"
    Private Const TTF_HEAD As String = "head"
    Private Const TTF_HHEA As String = "hhea"
    Private Const TTF_HMTX As String = "hmtx"
    Private Const TTF_LOCA As String = "loca"
    Private Const TTF_MAXP As String = "maxp"
    Private Const TTF_NAME As String = "name"
    Private Const TTF_POST As String = "post"
    Private Const TTF_OS2 As String = "OS/2"
    Private Const TTF_CVT As String = "cvt "
    Private Const TTF_EBDT As String = "EBDT"
    Private Const TTF_EBLC As String = "EBLC"
    Private Const TTF_EBSC As String = "EBSC"
    Private Const TTF_FPGM As String = "fpgm"
    Private Const TTF_GASP As String = "gasp"
    Private Const TTF_HDMX As String = "hdmx"
    Private Const TTF_KERN As String = "kern"
    Private Const TTF_LTSH As String = "LTSH"
    Private Const TTF_PREP As String = "prep"
    Private Const TTF_PCLT As String = "PCLT"
    Private Const TTF_VDMX As String = "VDMX"
    Private Const TTF_VHEA As String = "vhea"
    Private Const TTF_VMTX As String = "vmtx"
#End Region

#Region "TTF NameID and PlatformID table constants"
    ''' <summary>
    ''' Platform IDs and name IDs select records in the name table. The pair of platform and
    ''' encoding decides how a record's string bytes are read.
    ''' </summary>
    Private Const TTF_PlatformID_AppleUnicode As Integer = 0
    Private Const TTF_PlatformID_Macintosh As Integer = 1
    Private Const TTF_PlatformID_ISO As Integer = 2
    Private Const TTF_PlatformID_Microsoft As Integer = 3
    Private Const TTF_NameID_Copyright As Integer = 0
    Private Const TTF_NameID_FontFamily As Integer = 1
    Private Const TTF_NameID_FontSubFamily As Integer = 2
    Private Const TTF_NameID_FontUniqueID As Integer = 3
    Private Const TTF_NameID_FontFullName As Integer = 4
    Private Const TTF_NameID_FontVersion As Integer = 5
    Private Const TTF_NameID_PostScriptName As Integer = 6
    Private Const TTF_NameID_Trademark As Integer = 7
#End Region

#Region "Handy Table structures for TTF adjustments"
#End Region

#End Region

#Region "TTFspecific functions"

    ''' <summary>
    ''' TrueType stores numbers big-endian, while BitConverter uses host order. Reversing the bytes
    ''' in place converts between the two, and a second call restores the first value. This relies
    ''' on a little-endian host.
    ''' </summary>
    Private Sub TTF_ReverseBytes_INT32(ByRef inpInt32 As Int32)
        Dim tmpBytes() As Byte
        tmpBytes = BitConverter.GetBytes(inpInt32)
        Array.Reverse(tmpBytes)
        inpInt32 = BitConverter.ToInt32(tmpBytes, 0)
    End Sub
    Private Sub TTF_ReverseBytes_UINT32(ByRef inpInt32 As UInt32)
        Dim tmpBytes() As Byte
        tmpBytes = BitConverter.GetBytes(inpInt32)
        Array.Reverse(tmpBytes)
        inpInt32 = BitConverter.ToUInt32(tmpBytes, 0)
    End Sub
    Private Sub TTF_ReverseBytes_UINT16(ByRef inpInt16 As UInt16)
        Dim tmpBytes() As Byte
        tmpBytes = BitConverter.GetBytes(inpInt16)
        Array.Reverse(tmpBytes)
        inpInt16 = BitConverter.ToUInt16(tmpBytes, 0)
    End Sub
    Private Sub TTF_ReverseBytes_INT16(ByRef inpInt16 As Int16)
        Dim tmpBytes() As Byte
        tmpBytes = BitConverter.GetBytes(inpInt16)
        Array.Reverse(tmpBytes)
        inpInt16 = BitConverter.ToInt16(tmpBytes, 0)
    End Sub

    ''' <summary>
    ''' Pinning stops the garbage collector from moving the array while PtrToStructure reads from
    ''' its address. inpBytes must hold at least Marshal.SizeOf of the structure. Only the fields
    ''' listed below are swapped to host order; every other field stays exactly as read.
    ''' </summary>
    Private Function TTFmarshal_BITMAPSIZETABLE_FromBytes(ByRef inpBytes As Byte()) As TTF_bitmapSizeTable
        Dim myT As New TTF_bitmapSizeTable
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        TTF_ReverseBytes_UINT32(myT.indexSubTblArrayOffset)
        TTF_ReverseBytes_UINT32(myT.indexTablesSize)
        TTF_ReverseBytes_UINT32(myT.numberOfIndexSubTables)
        TTF_ReverseBytes_UINT32(myT.colorRef)
        TTF_ReverseBytes_UINT16(myT.startGlyphIndex)
        TTF_ReverseBytes_UINT16(myT.endGlyphIndex)
        Return myT
    End Function
    ''' <summary>
    ''' This reads one entry of an index subtable array. The two 16-bit glyph bounds and the 32-bit
    ''' offset are swapped to host order.
    ''' </summary>
    Private Function TTFmarshal_INDEXSUBTABLEARRAY_FromBytes(ByRef inpBytes As Byte()) As TTF_IndexSubTableArray
        Dim myT As New TTF_IndexSubTableArray
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        TTF_ReverseBytes_UINT16(myT.FirstGlyphIndex)
        TTF_ReverseBytes_UINT16(myT.LastGlyphIndex)
        TTF_ReverseBytes_UINT32(myT.AdditionalOffsetToIdxSubtable)
        Return myT
    End Function
    ''' <summary>
    ''' The format stored in the header at offsetIndexSubTable sets the layout. For example, glyphs
    ''' 10 to 14 in format 1 give five 4-byte offsets plus one extra, so the size is hdrSize + 24.
    ''' In format 3 they give hdrSize + 12. Any other format number leaves the result at 0.
    ''' </summary>
    Private Function TTFmarshal_GetSizeOfIndexSubTable(firstGlyphIndex As Integer, lastGlyphIndex As Integer, ByRef eblcBytes As Byte(), offsetIndexSubTable As Integer) As Integer
        'nb: computes size of just the INDEXSUBTABLE; not including all the bitmap data,
        'just the tables listing the offset addresses for each bitmap!

        Dim hdrSize As Integer = Runtime.InteropServices.Marshal.SizeOf(New TTF_IndexSubHeader)
        ' Array.Copy throws if fewer than hdrSize bytes follow offsetIndexSubTable in eblcBytes.
        Dim tmpBytes As Byte() = New Byte(hdrSize - 1) {}
        Array.Copy(eblcBytes, offsetIndexSubTable, tmpBytes, 0, tmpBytes.Length)
        Dim hdrIndexSubTable As TTF_IndexSubHeader = TTFmarshal_INDEXSUBHEADER_FromBytes(tmpBytes)

        Dim sizeOfIndexSubTable As Integer
        Select Case hdrIndexSubTable.IndexFormat
            Case 1
                ' One more offset than there are glyphs is stored, so the length of the last
                ' glyph's bitmap can be found from the difference.
                sizeOfIndexSubTable = hdrSize + (((lastGlyphIndex - firstGlyphIndex + 1) + 1) * 4)
            Case 2
                ' Format 2 has a 4-byte image size and one shared big-metrics record, and no
                ' per-glyph array, so its size does not depend on the glyph range.
                sizeOfIndexSubTable = hdrSize + 4 + Runtime.InteropServices.Marshal.SizeOf(New TTF_bigGlyphMetrics)
            Case 3
                sizeOfIndexSubTable = hdrSize + (((lastGlyphIndex - firstGlyphIndex + 1) + 1) * 2)
            Case 4
                ' Format 4 stores its glyph count right after the header. Each of the count + 1
                ' entries takes 4 bytes.
                Dim numGlyphs As Integer
                Dim vcIdxPart As Integer
                vcIdxPart = offsetIndexSubTable + hdrSize
                Dim tmpBytes2 As Byte() = New Byte(3) {}
                Array.Copy(eblcBytes, vcIdxPart, tmpBytes2, 0, tmpBytes2.Length)
                ' A sign width of 0 means the four bytes are read as an unsigned big-endian value.
                numGlyphs = TTF_4BytesToINT(tmpBytes2(0), tmpBytes2(1), tmpBytes2(2), tmpBytes2(3), 0)
                sizeOfIndexSubTable = hdrSize + 4 + ((numGlyphs + 1) * 4)
            Case 5
                Dim numGlyphs As Integer
                Dim vcIdxPart As Integer
                vcIdxPart = offsetIndexSubTable + hdrSize
                Dim tmpBytes2 As Byte() = New Byte(3) {}
                Array.Copy(eblcBytes, vcIdxPart, tmpBytes2, 0, tmpBytes2.Length)

                numGlyphs = TTF_4BytesToINT(tmpBytes2(0), tmpBytes2(1), tmpBytes2(2), tmpBytes2(3), 0)
                ' This skips the 4-byte image size and the big-metrics record to reach the count
                ' that is actually used. That count is followed by one 2-byte glyph ID per glyph.
                vcIdxPart += 4 + Runtime.InteropServices.Marshal.SizeOf(New TTF_bigGlyphMetrics)
                Array.Copy(eblcBytes, vcIdxPart, tmpBytes2, 0, tmpBytes2.Length)

                numGlyphs = TTF_4BytesToINT(tmpBytes2(0), tmpBytes2(1), tmpBytes2(2), tmpBytes2(3), 0)
                sizeOfIndexSubTable = hdrSize + 4 + Runtime.InteropServices.Marshal.SizeOf(New TTF_bigGlyphMetrics) + 4 + (numGlyphs * 2)
        End Select
        Return sizeOfIndexSubTable
    End Function
    ''' <summary>
    ''' After the swaps, IndexFormat chooses the subtable layout and ImageFormat tells how the
    ''' bitmaps in EBDT are stored. ImageDataOffsetInEBDT is where those bitmaps start.
    ''' </summary>
    Private Function TTFmarshal_INDEXSUBHEADER_FromBytes(ByRef inpBytes As Byte()) As TTF_IndexSubHeader
        Dim myT As New TTF_IndexSubHeader
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        TTF_ReverseBytes_UINT16(myT.IndexFormat)
        TTF_ReverseBytes_UINT16(myT.ImageFormat)
        TTF_ReverseBytes_UINT32(myT.ImageDataOffsetInEBDT)
        Return myT
    End Function

    ''' <summary>
    ''' The structure's fields are swapped to big-endian before marshalling, so the bytes come out
    ''' in file order. The second round of swaps after the copy puts the fields back in host order,
    ''' so the argument's fields end as they started.
    ''' </summary>
    Private Function TTFmarshal_BITMAPSIZETABLE_ToBytes(ByVal inpBITMAPSIZETABLE As TTF_bitmapSizeTable) As Byte()
        Dim retBytes As Byte()
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.indexSubTblArrayOffset)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.indexTablesSize)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.numberOfIndexSubTables)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.colorRef)
        TTF_ReverseBytes_UINT16(inpBITMAPSIZETABLE.startGlyphIndex)
        TTF_ReverseBytes_UINT16(inpBITMAPSIZETABLE.endGlyphIndex)

        ' The unmanaged buffer exists only long enough for Marshal.Copy to move the laid-out bytes
        ' into a managed array of the same size.
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(inpBITMAPSIZETABLE))
        Marshal.StructureToPtr(inpBITMAPSIZETABLE, ptr, True)

        ReDim retBytes(Marshal.SizeOf(inpBITMAPSIZETABLE) - 1)

        Marshal.Copy(ptr, retBytes, 0, Marshal.SizeOf(inpBITMAPSIZETABLE))

        Marshal.FreeHGlobal(ptr)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.indexSubTblArrayOffset)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.indexTablesSize)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.numberOfIndexSubTables)
        TTF_ReverseBytes_UINT32(inpBITMAPSIZETABLE.colorRef)
        TTF_ReverseBytes_UINT16(inpBITMAPSIZETABLE.startGlyphIndex)
        TTF_ReverseBytes_UINT16(inpBITMAPSIZETABLE.endGlyphIndex)
        Return retBytes
    End Function
    ''' <summary>
    ''' No byte swapping is done here. The bytes appear in whatever order the structure's fields
    ''' hold when marshalled.
    ''' </summary>
    Private Function TTFmarshal_SBITLINEMETRICS_ToBytes(ByVal inpSbitLineMetrics As TTF_sbitLineMetrics) As Byte()
        Dim retBytes As Byte()
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(inpSbitLineMetrics))
        Marshal.StructureToPtr(inpSbitLineMetrics, ptr, True)

        ReDim retBytes(Marshal.SizeOf(inpSbitLineMetrics) - 1)

        Marshal.Copy(ptr, retBytes, 0, Marshal.SizeOf(inpSbitLineMetrics))

        Marshal.FreeHGlobal(ptr)

        Return retBytes
    End Function
    Private Function TTFmarshal_SMALLGLYPHMETRICS_ToBytes(ByVal inpSmallGlyphMetrics As TTF_smallGlyphMetrics) As Byte()
        Dim retBytes As Byte()
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(inpSmallGlyphMetrics))
        Marshal.StructureToPtr(inpSmallGlyphMetrics, ptr, True)

        ReDim retBytes(Marshal.SizeOf(inpSmallGlyphMetrics) - 1)

        Marshal.Copy(ptr, retBytes, 0, Marshal.SizeOf(inpSmallGlyphMetrics))

        Marshal.FreeHGlobal(ptr)

        Return retBytes
    End Function

    ''' <summary>
    ''' The other FromBytes functions that follow pin and copy in the same way but do no byte
    ''' swapping. Any multi-byte field in these structures keeps file byte order.
    ''' </summary>
    Private Function TTFmarshal_BITMAPSCALETABLE_FromBytes(ByRef inpBytes As Byte()) As TTF_bitmapScaleTable
        Dim myT As New TTF_bitmapScaleTable
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        Return myT
    End Function
    Private Function TTFmarshal_SBITLINEMETRICS_FromBytes(ByRef inpBytes As Byte()) As TTF_sbitLineMetrics
        Dim myT As New TTF_sbitLineMetrics
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        Return myT
    End Function
    Private Function TTFmarshal_BIGGLYPHMETRICS_FromBytes(ByRef inpBytes As Byte()) As TTF_bigGlyphMetrics
        Dim myT As New TTF_bigGlyphMetrics
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        Return myT
    End Function
    Private Function TTFmarshal_SMALLGLYPHMETRICS_FromBytes(ByRef inpBytes As Byte()) As TTF_smallGlyphMetrics
        Dim myT As New TTF_smallGlyphMetrics
        Dim handle As GCHandle = GCHandle.Alloc(inpBytes, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), myT)
        handle.Free()
        Return myT
    End Function

    ''' <summary>
    ''' This splits a 32-bit value into four bytes, most significant first. BitConverter gives host
    ''' order, so on a little-endian host index 0 is the lowest byte. For example, &amp;H01020304
    ''' gives High 1, MidH 2, MidL 3 and Low 4.
    ''' </summary>
    Private Sub TTF_4BytesFromLONG(ByRef longVar As UInt32, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        Dim bytesUINT32(3) As Byte
        bytesUINT32 = BitConverter.GetBytes(longVar)
        ByteLow = bytesUINT32(0)
        ByteMidL = bytesUINT32(1)
        ByteMidH = bytesUINT32(2)
        ByteHigh = bytesUINT32(3)
    End Sub
    Private Sub TTF_4BytesFromLONG(ByRef longVar As Int32, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        Dim bytesUINT32(3) As Byte
        bytesUINT32 = BitConverter.GetBytes(longVar)
        ByteLow = bytesUINT32(0)
        ByteMidL = bytesUINT32(1)
        ByteMidH = bytesUINT32(2)
        ByteHigh = bytesUINT32(3)
    End Sub
    ''' <summary>
    ''' Unlike the 4-byte helpers, this one does not reverse anything. The eight bytes are read in
    ''' host order, so on a little-endian host the byte at byteStartIdx is the least significant. It
    ''' needs eight bytes from byteStartIdx.
    ''' </summary>
    Private Function TTF_8BytesToUINT64(ByRef inpByteArray() As Byte, byteStartIdx As Integer) As UInt64
        Dim bytesUINT64(7) As Byte
        For i = 0 To 7
            bytesUINT64(i) = inpByteArray(byteStartIdx + i)
        Next
        Dim ret64 As UInt64
        ret64 = BitConverter.ToUInt64(bytesUINT64, 0)
        Return ret64
    End Function

    ''' <summary>
    ''' The bytes are passed most significant first and written into the array low byte first. On a
    ''' little-endian host, BitConverter then rebuilds the big-endian value.
    ''' </summary>
    Private Function TTF_4BytesToUINT(ByteHigh As Byte, ByteMidH As Byte, ByteMidL As Byte, ByteLow As Byte) As UInt32
        Dim retVal As UInt32
        Dim bytesUINT32(3) As Byte
        bytesUINT32(0) = ByteLow
        bytesUINT32(1) = ByteMidL
        bytesUINT32(2) = ByteMidH
        bytesUINT32(3) = ByteHigh
        retVal = BitConverter.ToUInt32(bytesUINT32, 0)
        Return retVal
    End Function
    ''' <summary>
    ''' With NumBitsForSIGN set to n greater than 0, values above 2^(n-1) - 1 are treated as
    ''' negative in n bits. For example, with n = 16 the bytes 0, 0, &amp;HFF, &amp;HFE give 65534,
    ''' and 65534 - 65536 = -2.
    ''' </summary>
    Private Function TTF_4BytesToINT(ByteHigh As Byte, ByteMidH As Byte, ByteMidL As Byte, ByteLow As Byte, NumBitsForSIGN As Integer) As Int32
        Dim retVal As Int32 = 0
        Dim bytesINT32(3) As Byte
        bytesINT32(0) = ByteLow
        bytesINT32(1) = ByteMidL
        bytesINT32(2) = ByteMidH
        bytesINT32(3) = ByteHigh
        Dim tmpUINT As UInt32
        tmpUINT = BitConverter.ToUInt32(bytesINT32, 0)
        If NumBitsForSIGN > 0 Then
            If tmpUINT > ((2 ^ (NumBitsForSIGN - 1)) - 1) Then
                retVal = tmpUINT - (2 ^ NumBitsForSIGN)
            Else
                retVal = tmpUINT
            End If
        Else
            retVal = tmpUINT
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' An F2Dot14 number keeps a two's-complement integer in its top two bits and a fraction over
    ''' 16384 in the low 14 bits. For example, &amp;H7F, &amp;HFF gives 1 + 16383/16384, about
    ''' 1.99994, and &amp;HE0, &amp;H00 gives -1 + 8192/16384 = -0.5.
    ''' </summary>
    Public Function TTF_F2DOT14toDOUBLE(fHigh As Byte, fLow As Byte) As Double
        Dim intPortion As Integer
        Dim fracPortion As Integer
        fracPortion = fLow
        fracPortion += (fHigh And &H3F) * &H100
        intPortion = (fHigh And &HC0) \ &H40
        ' Top-bit values 2 and 3 stand for -2 and -1 in two-bit two's complement.
        If intPortion > 1 Then intPortion -= 4
        Return intPortion + (fracPortion / 16384D) ' &H4000
    End Function

    Private Sub TTF_DoubleToFIXED_Ints(inpDbl As Double, ByRef retFixedHI As Int32, ByRef retFixedLO As Int32)
        Dim tmpStr As String, tmpPtPos As Integer
        Dim tmpHI As Int16, tmpLO As UInt16
        ' The value is scaled by 65536 and rounded. The upper word becomes the high part and the
        ' lower word the fraction of 65536, so 2.25 gives 2 and 16384.
        Dim tmpFixed As Int32 = CInt(Math.Round(inpDbl * 65536))
        ' The arithmetic shift keeps the sign, so negative values still split correctly. For
        ' example, -1.5 scales to -98304, which gives a high part of -2 and a low part of 32768,
        ' and -2 + 32768/65536 = -1.5. The high part must fit an Int16.
        tmpHI = tmpFixed >> 16
        tmpLO = tmpFixed And &HFFFF
        retFixedHI = tmpHI
        retFixedLO = tmpLO
    End Sub
    ''' <summary>
    ''' This follows the same split as TTF_DoubleToFIXED_Ints but returns the halves with their
    ''' Int16 and UInt16 types.
    ''' </summary>
    Private Sub TTF_DoubleToFIXED_Shorts(inpDbl As Double, ByRef retFixedHI As Int16, ByRef retFixedLO As UInt16)
        Dim tmpStr As String, tmpPtPos As Integer
        Dim tmpHI As Int16, tmpLO As UInt16
        Dim tmpFixed As Int32 = CInt(Math.Round(inpDbl * 65536))
        tmpHI = tmpFixed >> 16
        tmpLO = tmpFixed And &HFFFF
        retFixedHI = tmpHI
        retFixedLO = tmpLO
    End Sub
    Private Sub TTF_DoubleToFIXED_Bytes(inpDbl As Double, ByRef ret4Bytes() As Byte)
        Dim tmpStr As String, tmpPtPos As Integer
        Dim tmpHI As Int16, tmpLO As Double
        Dim tmpFixed As Int32 = CInt(Math.Round(inpDbl * 65536))
        tmpHI = tmpFixed >> 16
        tmpLO = tmpFixed And &HFFFF
        Dim tmpL As UInt16
        ' The low part is clamped to 65535 before the UInt16 conversion.
        If tmpLO > 65535 Then tmpLO = 65535
        tmpL = (tmpLO)
        Dim tmpHIbytes() As Byte, tmpLObytes() As Byte
        ' BitConverter yields host-order bytes, so on a little-endian host index 1 holds each
        ' half's high byte. This is why the indices are swapped below.
        tmpHIbytes = BitConverter.GetBytes(tmpHI)
        tmpLObytes = BitConverter.GetBytes(tmpL)
        ' Each half is laid out big-endian, high half first. 2.25 gives {0, 2, 64, 0}.
        ReDim ret4Bytes(3)
        ret4Bytes(0) = tmpHIbytes(1)
        ret4Bytes(1) = tmpHIbytes(0)
        ret4Bytes(2) = tmpLObytes(1)
        ret4Bytes(3) = tmpLObytes(0)
    End Sub
    ''' <summary>
    ''' This is the inverse of the DoubleToFIXED splits. For example, 2 and 16384 give 2.25, and -2
    ''' and 32768 give -1.5.
    ''' </summary>
    Private Function TTF_FIXEDtoDOUBLE(fixedHI As Int32, fixedLO As Int32) As Double
        Dim tmpDbl As Double
        tmpDbl = fixedHI + (fixedLO / 65536)
        Return tmpDbl
    End Function
#Region "TTF_GetCMAP info"
    ''' <summary>
    ''' cmapBytes must start at the cmap table's own offset. Bytes 2 and 3 hold the number of
    ''' subtables, and each 8-byte record from byte 4 holds a platform ID, an encoding ID and a
    ''' 32-bit offset. Adding cmapOffset makes each offset absolute.
    ''' </summary>
    Public Sub TTF_GetCMAPinfo(ByRef cmapBytes() As Byte, cmapOffset As Long, ByRef cmapSubTablePlatformIDs() As Integer, ByRef cmapSubTableEncodingIDs() As Integer, ByRef cmapSubTableOffsets() As Long, ByRef cmapSubTableCount As Integer)
        Dim i As Integer, idx As Integer, cmapST As Integer

        cmapST = TTF_4BytesToINT(0, 0, cmapBytes(2), cmapBytes(3), 0)
        ' A count of 0 turns these into zero-length arrays and skips the loop.
        ReDim cmapSubTablePlatformIDs(cmapST - 1)
        ReDim cmapSubTableEncodingIDs(cmapST - 1)
        ReDim cmapSubTableOffsets(cmapST - 1)
        idx = 4
        For i = 0 To cmapST - 1
            cmapSubTablePlatformIDs(i) = TTF_4BytesToINT(0, 0, cmapBytes(idx), cmapBytes(idx + 1), 0)
            cmapSubTableEncodingIDs(i) = TTF_4BytesToINT(0, 0, cmapBytes(idx + 2), cmapBytes(idx + 3), 0)
            cmapSubTableOffsets(i) = cmapOffset + TTF_4BytesToINT(cmapBytes(idx + 4), cmapBytes(idx + 5), cmapBytes(idx + 6), cmapBytes(idx + 7), 0)
            idx += 8
        Next
        cmapSubTableCount = cmapST
    End Sub
    ''' <summary>
    ''' cmapSubTableOffset is an absolute offset from TTF_GetCMAPinfo. Subtracting cmapOffset turns
    ''' it back into an index into cmapBytes, and the first two bytes there hold the subtable
    ''' format.
    ''' </summary>
    Public Sub TTF_GetCMAPsubTableInfo(ByRef cmapBytes() As Byte, cmapOffset As Long, cmapSubTableOffset As Long, ByRef cmapSubTableVersion As Integer, ByRef cmapSubTableGlyphIndex() As Integer, ByRef cmapSubTableIndexMax As Integer)
        Dim idx As Integer, cmapSubTableFmt As Integer

        idx = cmapSubTableOffset - cmapOffset
        cmapSubTableFmt = TTF_4BytesToINT(0, 0, cmapBytes(idx), cmapBytes(idx + 1), 0)
        ' Formats with no Case branch leave cmapSubTableGlyphIndex and cmapSubTableIndexMax as
        ' they were passed in.
        Select Case cmapSubTableFmt
            Case 0 : TTF_GetCMAPsubTableInfo_Format0(cmapBytes, idx, cmapSubTableVersion, cmapSubTableGlyphIndex, cmapSubTableIndexMax)
            Case 2 : ReDim cmapSubTableGlyphIndex(0) : cmapSubTableIndexMax = 0 'The cmap can also be called with format 2, which is an odd and horrible to implement standard for Asian double-byte characters. Probably best not to support this at all.
            Case 4 : TTF_GetCMAPsubTableInfo_Format4(cmapBytes, idx, cmapSubTableVersion, cmapSubTableGlyphIndex, cmapSubTableIndexMax)
            Case 6 : TTF_GetCMAPsubTableInfo_Format6(cmapBytes, idx, cmapSubTableVersion, cmapSubTableGlyphIndex, cmapSubTableIndexMax)
        End Select
        TTF_GetCMAPsubTableInfo_FixUnmappedUnicodeChars(cmapSubTableGlyphIndex)
    End Sub

    ''' <summary>
    ''' Each pair links a code from 128 to 159 with the Unicode code point that Windows-1252 places
    ''' at that code. An example is 128 with U+20AC, the euro sign. Codes 129, 141, 143, 144 and 157
    ''' have no Windows-1252 character and are not listed.
    ''' </summary>
    Private Sub TTF_GetCMAPsubTableInfo_FixUnmappedUnicodeChars(ByRef cmapSubTableGlyphIndex() As Integer)
        'Since the TTF specification has not and will never be able to fully support unicode
        'fix empty unmapped chars:
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 128, &H20AC)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 130, &H201A)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 131, &H192)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 132, &H201E)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 133, &H2026)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 134, &H2020)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 135, &H2021)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 136, &H2C6)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 137, &H2030)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 138, &H160)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 139, &H2039)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 140, &H152)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 142, &H17D)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 145, &H2018)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 146, &H2019)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 147, &H201C)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 148, &H201D)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 149, &H2022)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 150, &H2013)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 151, &H2014)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 152, &H2DC)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 153, &H2122)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 154, &H161)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 155, &H203A)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 156, &H153)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 158, &H17E)
        TTF_GetCMAPsubtableInfo_CorrectChar(cmapSubTableGlyphIndex, 159, &H178)
    End Sub

    ''' <summary>
    ''' Format 0 is a fixed 262-byte layout. It has format, length and language words, followed by a
    ''' one-byte glyph index for each of the codes 0 to 255. For this reason the array always has
    ''' 256 entries, whatever the length field holds.
    ''' </summary>
    Private Sub TTF_GetCMAPsubTableInfo_Format0(ByRef cmapBytes() As Byte, cmapSubTablePos As Integer, ByRef cmapSubTableVersion As Integer, ByRef cmapSubTableGlyphIndex() As Integer, ByRef cmapSubTableIndexMax As Integer)
        Dim cmapSubTableLen As Integer, i As Integer
        'cmap format #0:
        cmapSubTableLen = TTF_4BytesToINT(0, 0, cmapBytes(2 + cmapSubTablePos), cmapBytes(3 + cmapSubTablePos), 0)
        cmapSubTableVersion = TTF_4BytesToINT(0, 0, cmapBytes(4 + cmapSubTablePos), cmapBytes(5 + cmapSubTablePos), 0) 'apparently it is merely always 0
        'Entries from 0-255: number of ascending chars in unicode: 1-255. 0 = first char not allowed in postscript, last char unicode 255
        ReDim cmapSubTableGlyphIndex(255)
        For i = 0 To 255
            ' The glyph IDs begin 6 bytes into the subtable, right after the three 2-byte header
            ' words.
            cmapSubTableGlyphIndex(i) = cmapBytes(i + 6 + cmapSubTablePos)
        Next i
        cmapSubTableIndexMax = 255
    End Sub

#End Region


#End Region

End Module
