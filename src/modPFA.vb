Option Strict Off
Option Explicit On
''' <summary>
''' Reads and writes Type 1 font files. It parses PFM metric files field by field and turns a PFB
''' binary into PFA text, optionally decrypting the body and decoding each charstring. It can also
''' rewrite the font names inside a PFB, and build a PFM from the widths found in a decrypted PFA.
''' It installs or removes a PFM/PFB pair for the current process only.
''' </summary>
Module modPFA

	#Region "PFM (Printer Font Metric) files and PFB (Printer Font Binary) files SECTION"

#Region "Declarations"

	''' <summary>
	''' These are Ansi declarations of the GDI and user32 entry points, so each String argument is
	''' marshalled as a zero-terminated string in the system ANSI code page.
	''' </summary>
	Private Declare Ansi Function AddFontResource Lib "gdi32"  Alias "AddFontResourceA"(ByVal lpFileName As String) As Integer
	Private Declare Ansi Function AddFontResourceEx Lib "gdi32"  Alias "AddFontResourceExA"(ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
	Private Declare Ansi Function RemoveFontResourceEx Lib "gdi32" Alias "RemoveFontResourceExA"(ByVal lpFileName As String,ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
    Private Declare Ansi Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA"(ByVal hWnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer
	Private Declare Ansi Function SendMessage_Long Lib "user32" Alias "SendMessageA"(ByVal hWnd As Integer,ByVal wMsg As Integer, ByVal wParam As Integer, ByRef LParam As Integer) As Integer

	''' <summary>
	''' FR_PRIVATE makes AddFontResourceEx register the font for the calling process only, and
	''' Windows drops it when the process ends. RemoveFontResourceEx must be given the same flag to
	''' undo it.
	''' </summary>
	Private Const FR_PRIVATE As Integer = &H10
	Private Const FR_NOT_ENUM As Integer = &H20
    ''' <summary>
    ''' Using HWND_BROADCAST as the target window sends the message to every top-level window, so
    ''' running applications learn that the font table changed.
    ''' </summary>
    Private Const HWND_BROADCAST As Integer = &HFFFF
    Private Const WM_FONTCHANGE As Integer = &H1D
    Private Const SMTO_NORMAL As Integer = 0
	Private Const SMTO_BLOCK As Integer = 1
	Private Const SMTO_ABORTIFHUNG As Integer = 2

#End Region

#Region "PFM File GetInfo procedures"

    ''' <summary>
    ''' Reads the width table as signed 16-bit little-endian words, from extentTableOffset up to
    ''' pfmFileLen, into tblWidths.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtentTable(ByVal pfmStream As System.IO.Stream, ByVal pfmFileLen As Integer, ByVal extentTableOffset As Integer, ByRef tblWidths() As Integer)
        Dim i As Integer
        ' Example: pfmFileLen 666 and offset 218 give (666 - 218 + 1) \ 2 = 224 widths, i.e. 448
        ' bytes. The +1 rounds an odd remainder up by one entry, and that entry's missing high
        ' byte stays zero when the read comes up short.
        Dim numWidths As Integer = (pfmFileLen - extentTableOffset + 1) \ 2
        Dim tblBytes(0 To numWidths * 2 - 1) As Byte
        ' The position is set explicitly because the other readers leave the stream elsewhere.
        ' pfmFileLen is the header's size field, so if it exceeds the real stream the trailing
        ' entries simply stay zero.
        pfmStream.Position = extentTableOffset
        pfmStream.Read(tblBytes, 0, tblBytes.Length)
        ' ReDim replaces the caller's array, so whatever was passed in ByRef is dropped.
        ReDim tblWidths(0 To numWidths - 1)
        For i = 0 To numWidths - 1
            ' Entry i occupies bytes 2i (low) and 2i+1 (high). With 16 sign bits, a stored pair 0C
            ' FE comes back as -500.
            tblWidths(i) = PFA_4BytesToLONG(0, 0, tblBytes(i * 2 + 1), tblBytes(i * 2), 16, False)
        Next
    End Sub

    ''' <summary>
    ''' Reads the 52-byte extended-metrics block that PFM_BuildExtendedTextMetricsBytes writes. Each
    ''' field is a little-endian 16-bit word. Fields read with 16 sign bits (lowercase ascent and
    ''' descent, slant, super/subscript offsets, underline and strikeout offsets) come back signed;
    ''' the rest come back as 0..65535.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtendedTextMetrics(ByVal pfmStream As System.IO.Stream, ByRef pfmEtmSize As Integer, ByRef pfmPtSizeX20 As Integer, _
                                                   ByRef pfmOrientation As Integer, ByRef pfmMasterHeight As Integer, ByRef pfmMinScale As Integer, _
                                                   ByRef pfmMaxScale As Integer, ByRef pfmMasterUnits As Integer, ByRef pfmCapHeight As Integer, _
                                                   ByRef pfmXheight As Integer, ByRef pfmLowcaseAscent As Integer, ByRef pfmLowcaseDescent As Integer, _
                                                   ByRef pfmSlant As Integer, ByRef pfmSuperScript As Integer, ByRef pfmSubScript As Integer, _
                                                   ByRef pfmSuperScriptSize As Integer, ByRef pfmSubScriptSize As Integer, ByRef pfmUnderlineOffset As Integer, _
                                                   ByRef pfmUnderlineWidth As Integer, ByRef pfmDoubleUpperUnderlineOffset As Integer, _
                                                   ByRef pfmDoubleLowerUnderlineOffset As Integer, ByRef pfmDoubleUpperUnderlineWidth As Integer, _
                                                   ByRef pfmDoubleLowerUnderlineWidth As Integer, ByRef pfmStrikeOutOffset As Integer, _
                                                   ByRef pfmStrikeOutWidth As Integer, ByRef pfmKernPairs As Integer, ByRef pfmKernTracks As Integer)
        Dim etmBytes(0 To 51) As Byte
        ' 147 = 117 header bytes + 30 extension bytes. The block is always read at this fixed
        ' place, and the extension's own metrics-offset field is not consulted.
        pfmStream.Position = 147
        pfmStream.Read(etmBytes, 0, etmBytes.Length)
        ' Example: bytes 34 00 at positions 0..1 give pfmEtmSize = 0x0034 = 52.
        pfmEtmSize = PFA_4BytesToLONG(0, 0, etmBytes(1), etmBytes(0), 0, False)
        pfmPtSizeX20 = PFA_4BytesToLONG(0, 0, etmBytes(3), etmBytes(2), 0, False)
        pfmOrientation = PFA_4BytesToLONG(0, 0, etmBytes(5), etmBytes(4), 0, False)
        pfmMasterHeight = PFA_4BytesToLONG(0, 0, etmBytes(7), etmBytes(6), 0, False)
        pfmMinScale = PFA_4BytesToLONG(0, 0, etmBytes(9), etmBytes(8), 0, False)
        pfmMaxScale = PFA_4BytesToLONG(0, 0, etmBytes(11), etmBytes(10), 0, False)
        pfmMasterUnits = PFA_4BytesToLONG(0, 0, etmBytes(13), etmBytes(12), 0, False)
        pfmCapHeight = PFA_4BytesToLONG(0, 0, etmBytes(15), etmBytes(14), 0, False)
        pfmXheight = PFA_4BytesToLONG(0, 0, etmBytes(17), etmBytes(16), 0, False)
        pfmLowcaseAscent = PFA_4BytesToLONG(0, 0, etmBytes(19), etmBytes(18), 16, False)
        pfmLowcaseDescent = PFA_4BytesToLONG(0, 0, etmBytes(21), etmBytes(20), 16, False)
        pfmSlant = PFA_4BytesToLONG(0, 0, etmBytes(23), etmBytes(22), 16, False)
        ' The builder stores -500 here as 0C FE. 0xFE0C = 65036 exceeds 32767, so the 16-bit sign
        ' rule returns 65036 - 65536 = -500.
        pfmSuperScript = PFA_4BytesToLONG(0, 0, etmBytes(25), etmBytes(24), 16, False)
        pfmSubScript = PFA_4BytesToLONG(0, 0, etmBytes(27), etmBytes(26), 16, False)
        pfmSuperScriptSize = PFA_4BytesToLONG(0, 0, etmBytes(29), etmBytes(28), 0, False)
        pfmSubScriptSize = PFA_4BytesToLONG(0, 0, etmBytes(31), etmBytes(30), 0, False)
        pfmUnderlineOffset = PFA_4BytesToLONG(0, 0, etmBytes(33), etmBytes(32), 16, False)
        pfmUnderlineWidth = PFA_4BytesToLONG(0, 0, etmBytes(35), etmBytes(34), 0, False)
        pfmDoubleUpperUnderlineOffset = PFA_4BytesToLONG(0, 0, etmBytes(37), etmBytes(36), 16, False)
        pfmDoubleLowerUnderlineOffset = PFA_4BytesToLONG(0, 0, etmBytes(39), etmBytes(38), 16, False)
        pfmDoubleUpperUnderlineWidth = PFA_4BytesToLONG(0, 0, etmBytes(41), etmBytes(40), 0, False)
        pfmDoubleLowerUnderlineWidth = PFA_4BytesToLONG(0, 0, etmBytes(43), etmBytes(42), 0, False)
        pfmStrikeOutOffset = PFA_4BytesToLONG(0, 0, etmBytes(45), etmBytes(44), 16, False)
        pfmStrikeOutWidth = PFA_4BytesToLONG(0, 0, etmBytes(47), etmBytes(46), 0, False)
        pfmKernPairs = PFA_4BytesToLONG(0, 0, etmBytes(49), etmBytes(48), 0, False)
        pfmKernTracks = PFA_4BytesToLONG(0, 0, etmBytes(51), etmBytes(50), 0, False)
    End Sub

    ''' <summary>
    ''' Reads the 30-byte extension at offset 117: a 16-bit size followed by seven 32-bit
    ''' little-endian offsets, in the same layout PFM_BuildExtensionBytes writes.
    ''' </summary>
    Public Sub PFMfile_GetInfo_Extension(ByVal pfmStream As System.IO.Stream, ByRef pfmXtnSize As Integer, ByRef pfmExtMetricsOffset As Integer, _
                                         ByRef pfmExtentTableOffset As Integer, ByRef pfmOriginTableOffset As Integer, _
                                         ByRef pfmPairKernTableOffset As Integer, ByRef pfmTrackKernTableOffset As Integer, _
                                         ByRef pfmDriverInfoPSnameOffset As Integer, ByRef pfmReserved As Integer)
        Dim extBytes(0 To 29) As Byte
        pfmStream.Position = 117
        pfmStream.Read(extBytes, 0, extBytes.Length)
        pfmXtnSize = PFA_4BytesToLONG(0, 0, extBytes(1), extBytes(0), 0, False)
        ' From here on each field spans four bytes (2..5, 6..9, and so on), with the
        ' highest-numbered byte the most significant. No sign bits are applied.
        pfmExtMetricsOffset = PFA_4BytesToLONG(extBytes(5), extBytes(4), extBytes(3), extBytes(2), 0, False)
        pfmExtentTableOffset = PFA_4BytesToLONG(extBytes(9), extBytes(8), extBytes(7), extBytes(6), 0, False)
        pfmOriginTableOffset = PFA_4BytesToLONG(extBytes(13), extBytes(12), extBytes(11), extBytes(10), 0, False)
        pfmPairKernTableOffset = PFA_4BytesToLONG(extBytes(17), extBytes(16), extBytes(15), extBytes(14), 0, False)
        pfmTrackKernTableOffset = PFA_4BytesToLONG(extBytes(21), extBytes(20), extBytes(19), extBytes(18), 0, False)
        pfmDriverInfoPSnameOffset = PFA_4BytesToLONG(extBytes(25), extBytes(24), extBytes(23), extBytes(22), 0, False)
        pfmReserved = PFA_4BytesToLONG(extBytes(29), extBytes(28), extBytes(27), extBytes(26), 0, False)
    End Sub

    ''' <summary>
    ''' Reads the driver-info area at the fixed offset 199 as three zero-terminated strings laid end
    ''' to end: device type, Windows name, PostScript name. Each string starts right after the zero
    ''' that ended the previous one.
    ''' </summary>
    Public Sub PFMfile_GetInfo_PSDriverInfo(ByVal pfmStream As System.IO.Stream, ByRef drvDeviceType As String, ByRef drvWindowsName As String, ByRef drvPSname As String)
        ' 1001 bytes are read in one call. If the stream ends sooner, the rest of the buffer stays
        ' zero, which closes any string still open.
        Dim drvBytes(0 To 1000) As Byte
        pfmStream.Position = 199
        pfmStream.Read(drvBytes, 0, drvBytes.Length)
        Dim i As Integer
        Dim startPos As Integer = 0
        drvDeviceType = ""
        ' The device type is searched only within the first 100 bytes; the other two strings are
        ' searched up to index 999. If no zero turns up within a limit, startPos keeps its old
        ' value and the next string starts scanning from there again.
        For i = startPos To 99
            If drvBytes(i) = 0 Then
                startPos = i + 1
                Exit For
            End If
            ' Chr maps each byte to one character through the current ANSI code page.
            drvDeviceType = drvDeviceType & Chr(drvBytes(i))
        Next
        drvWindowsName = ""
        For i = startPos To 999
            If drvBytes(i) = 0 Then
                startPos = i + 1
                Exit For
            End If
            drvWindowsName = drvWindowsName & Chr(drvBytes(i))
        Next
        drvPSname = ""
        For i = startPos To 999
            If drvBytes(i) = 0 Then
                startPos = i + 1
                Exit For
            End If
            drvPSname = drvPSname & Chr(drvBytes(i))
        Next
    End Sub

    ''' <summary>
    ''' Reads the fixed 117-byte header at the start of the stream. It takes 16-bit words, single
    ''' bytes and 32-bit offsets at the same positions PFM_BuildHeaderBytes writes them.
    ''' </summary>
    Public Sub PFMfile_GetInfo_Header(ByVal pfmStream As System.IO.Stream, ByRef pfmVersion As Integer, ByRef pfmFileSize As Integer, _
                                      ByRef pfmCopyright As String, ByRef pfmType As Integer, ByRef pfmPoint As Integer, _
                                      ByRef pfmResVert As Integer, ByRef pfmResHorz As Integer, ByRef pfmAscent As Integer, _
                                      ByRef pfmIntLeading As Integer, ByRef pfmExtLeading As Integer, ByRef pfmItalic As Integer, _
                                      ByRef pfmUnderline As Integer, ByRef pfmStrikeout As Integer, ByRef pfmWeight As Integer, _
                                      ByRef pfmCharSet As Integer, ByRef pfmPixWidth As Integer, ByRef pfmPixHeight As Integer, _
                                      ByRef pfmPitchAndFamily As Integer, ByRef pfmAvgWidth As Integer, ByRef pfmMaxWidth As Integer, _
                                      ByRef pfmFirstChar As Integer, ByRef pfmLastChar As Integer, ByRef pfmDefaultChar As Integer, _
                                      ByRef pfmBreakChar As Integer, ByRef pfmWidthBytes As Integer, ByRef pfmDeviceOffset As Integer, _
                                      ByRef pfmFaceOffset As Integer, ByRef pfmBitsPointer As Integer, ByRef pfmBitsOffset As Integer)
        Dim hdrBytes(0 To 116) As Byte
        pfmStream.Position = 0
        pfmStream.Read(hdrBytes, 0, hdrBytes.Length)
        Dim i As Integer
        pfmVersion = PFA_4BytesToLONG(0, 0, hdrBytes(1), hdrBytes(0), 0, False)
        ' Bytes 2..5 hold the total file size. PFMfile_GetInfo later passes this on as the end of
        ' the width table.
        pfmFileSize = PFA_4BytesToLONG(hdrBytes(5), hdrBytes(4), hdrBytes(3), hdrBytes(2), 0, False)
        pfmCopyright = ""
        For i = 1 To 60
            If hdrBytes(6 + i - 1) = 0 Then Exit For
            pfmCopyright = pfmCopyright & Chr(hdrBytes(6 + i - 1))
        Next
        pfmType = PFA_4BytesToLONG(0, 0, hdrBytes(67), hdrBytes(66), 0, False)
        pfmPoint = PFA_4BytesToLONG(0, 0, hdrBytes(69), hdrBytes(68), 0, False)
        pfmResVert = PFA_4BytesToLONG(0, 0, hdrBytes(71), hdrBytes(70), 0, False)
        pfmResHorz = PFA_4BytesToLONG(0, 0, hdrBytes(73), hdrBytes(72), 0, False)
        ' Ascent and the two leadings are the only signed header words. Example: bytes 74..75 = 82
        ' 03 give 0x0382 = 898.
        pfmAscent = PFA_4BytesToLONG(0, 0, hdrBytes(75), hdrBytes(74), 16, False)
        pfmIntLeading = PFA_4BytesToLONG(0, 0, hdrBytes(77), hdrBytes(76), 16, False)
        pfmExtLeading = PFA_4BytesToLONG(0, 0, hdrBytes(79), hdrBytes(78), 16, False)
        ' Italic, underline and strikeout are single flag bytes, taken as they are (0..255).
        pfmItalic = hdrBytes(80)
        pfmUnderline = hdrBytes(81)
        pfmStrikeout = hdrBytes(82)
        pfmWeight = PFA_4BytesToLONG(0, 0, hdrBytes(84), hdrBytes(83), 0, False)
        ' Single-byte fields pass zeros for the three upper bytes, so the result is just that
        ' byte. The same holds for pitch/family and the four character codes below.
        pfmCharSet = PFA_4BytesToLONG(0, 0, 0, hdrBytes(85), 0, False)
        pfmPixWidth = PFA_4BytesToLONG(0, 0, hdrBytes(87), hdrBytes(86), 0, False)
        pfmPixHeight = PFA_4BytesToLONG(0, 0, hdrBytes(89), hdrBytes(88), 0, False)
        pfmPitchAndFamily = PFA_4BytesToLONG(0, 0, 0, hdrBytes(90), 0, False)
        pfmAvgWidth = PFA_4BytesToLONG(0, 0, hdrBytes(92), hdrBytes(91), 0, False)
        pfmMaxWidth = PFA_4BytesToLONG(0, 0, hdrBytes(94), hdrBytes(93), 0, False)
        pfmFirstChar = PFA_4BytesToLONG(0, 0, 0, hdrBytes(95), 0, False)
        pfmLastChar = PFA_4BytesToLONG(0, 0, 0, hdrBytes(96), 0, False)
        pfmDefaultChar = PFA_4BytesToLONG(0, 0, 0, hdrBytes(97), 0, False)
        pfmBreakChar = PFA_4BytesToLONG(0, 0, 0, hdrBytes(98), 0, False)
        pfmWidthBytes = PFA_4BytesToLONG(0, 0, hdrBytes(100), hdrBytes(99), 0, False)
        ' The device and face offsets point into the driver-info area. The builder in this module
        ' writes 199 and 210 here.
        pfmDeviceOffset = PFA_4BytesToLONG(hdrBytes(104), hdrBytes(103), hdrBytes(102), hdrBytes(101), 0, False)
        pfmFaceOffset = PFA_4BytesToLONG(hdrBytes(108), hdrBytes(107), hdrBytes(106), hdrBytes(105), 0, False)
        pfmBitsPointer = PFA_4BytesToLONG(hdrBytes(112), hdrBytes(111), hdrBytes(110), hdrBytes(109), 0, False)
        pfmBitsOffset = PFA_4BytesToLONG(hdrBytes(116), hdrBytes(115), hdrBytes(114), hdrBytes(113), 0, False)
    End Sub

    ''' <summary>
    ''' Reads a whole PFM in the order the last step needs. The header supplies pfmFileSize and the
    ''' extension supplies pfmExtentTableOffset, and the width-table read depends on both. The
    ''' metrics and driver-info readers seek to fixed offsets themselves, so their place in the
    ''' sequence doesn't matter.
    ''' </summary>
    Public Sub PFMfile_GetInfo(ByVal pfmStream As System.IO.Stream)
        Dim drvDeviceType, drvPSname, drvWindowsName As String
        Dim pfmEtmSize, pfmPtSizeX20, pfmOrientation, pfmMasterHeight, pfmMinScale, pfmMaxScale, pfmMasterUnits As Integer
        Dim pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent, pfmSlant, pfmSuperScript, pfmSubScript As Integer
        Dim pfmSuperScriptSize, pfmSubScriptSize, pfmUnderlineOffset, pfmUnderlineWidth As Integer
        Dim pfmDoubleUpperUnderlineOffset, pfmDoubleLowerUnderlineOffset, pfmDoubleUpperUnderlineWidth, pfmDoubleLowerUnderlineWidth As Integer
        Dim pfmStrikeOutOffset, pfmStrikeOutWidth, pfmKernPairs, pfmKernTracks As Integer
        Dim pfmCopyright As String = ""
        Dim pfmVersion, pfmFileSize, pfmType, pfmPoint, pfmResVert, pfmResHorz, pfmAscent, pfmIntLeading, pfmExtLeading As Integer
        Dim pfmItalic, pfmUnderline, pfmStrikeout, pfmWeight, pfmCharSet, pfmPixWidth, pfmPixHeight, pfmPitchAndFamily As Integer
        Dim pfmAvgWidth, pfmMaxWidth, pfmFirstChar, pfmLastChar, pfmDefaultChar, pfmBreakChar, pfmWidthBytes As Integer
        Dim pfmDeviceOffset, pfmFaceOffset, pfmBitsPointer, pfmBitsOffset As Integer
        PFMfile_GetInfo_Header(pfmStream, pfmVersion, pfmFileSize, pfmCopyright, pfmType, pfmPoint, pfmResVert, pfmResHorz, _
                               pfmAscent, pfmIntLeading, pfmExtLeading, pfmItalic, pfmUnderline, pfmStrikeout, pfmWeight, _
                               pfmCharSet, pfmPixWidth, pfmPixHeight, pfmPitchAndFamily, pfmAvgWidth, pfmMaxWidth, _
                               pfmFirstChar, pfmLastChar, pfmDefaultChar, pfmBreakChar, pfmWidthBytes, pfmDeviceOffset, _
                               pfmFaceOffset, pfmBitsPointer, pfmBitsOffset)
        Dim tblWidths() As Integer
        Dim pfmXtnSize, pfmExtMetricsOffset, pfmExtentTableOffset, pfmOriginTableOffset As Integer
        Dim pfmPairKernTableOffset, pfmTrackKernTableOffset, pfmDriverInfoPSnameOffset, pfmReserved As Integer
        PFMfile_GetInfo_Extension(pfmStream, pfmXtnSize, pfmExtMetricsOffset, pfmExtentTableOffset, pfmOriginTableOffset, _
                                  pfmPairKernTableOffset, pfmTrackKernTableOffset, pfmDriverInfoPSnameOffset, pfmReserved)
        PFMfile_GetInfo_ExtendedTextMetrics(pfmStream, pfmEtmSize, pfmPtSizeX20, pfmOrientation, pfmMasterHeight, pfmMinScale, _
                                            pfmMaxScale, pfmMasterUnits, pfmCapHeight, pfmXheight, pfmLowcaseAscent, _
                                            pfmLowcaseDescent, pfmSlant, pfmSuperScript, pfmSubScript, pfmSuperScriptSize, _
                                            pfmSubScriptSize, pfmUnderlineOffset, pfmUnderlineWidth, pfmDoubleUpperUnderlineOffset, _
                                            pfmDoubleLowerUnderlineOffset, pfmDoubleUpperUnderlineWidth, pfmDoubleLowerUnderlineWidth, _
                                            pfmStrikeOutOffset, pfmStrikeOutWidth, pfmKernPairs, pfmKernTracks)
        drvDeviceType = ""
        drvWindowsName = ""
        drvPSname = ""
        PFMfile_GetInfo_PSDriverInfo(pfmStream, drvDeviceType, drvWindowsName, drvPSname)
        ReDim tblWidths(0 To 0)
        ' The table runs to the file size recorded in the header, not to the length of the stream.
        PFMfile_GetInfo_ExtentTable(pfmStream, pfmFileSize, pfmExtentTableOffset, tblWidths)
    End Sub

#End Region

#Region "Convert from PFB to PFA functions"
    ''' <summary>
    ''' Copies header of PFA file to output stream
    ''' Creates, decrypts and writes PFA stream for all segments of PFB file.
    ''' This function not tested for Multiple Master fonts.
    ''' </summary>
    ''' <param name="inpStream">The input PFB stream.</param>
    ''' <param name="outStream">The output PFA stream.</param>
    ''' <param name="decryptData">if set to <c>true</c> decryptData.</param>
    Public Function PFBfile_ConvertToPFAfile(ByVal inpStream As System.IO.Stream, ByVal outStream As System.IO.Stream, ByVal decryptData As Boolean) As Boolean
        ' Each PFB segment starts with 6 bytes: a marker byte, a type byte (1 for ASCII) and a
        ' 32-bit little-endian length. The code walks the ASCII header, the binary body and the
        ' closing ASCII part in that order, writing them to outStream from position 0. Without
        ' decryptData the body becomes hex text; with it the body is decrypted and each charstring
        ' is rewritten as readable tokens.
        Dim i As Integer, j As Integer, LineLen As Integer
        Dim p As Integer, q As Integer, r As Integer
        Dim BodyLen As Integer
        Dim InpStr As String
        Dim ByteArr_06(0 To 5) As Byte
        Dim InpByteArrayH(), InpByteArrayB() As Byte
        Dim LineStr As String, [Char] As String
        Dim DecryptedChars() As String
        '----------------------------------------------------------------------------------------------------------------
        inpStream.Position = 0
        inpStream.Read(ByteArr_06, 0, 6)
        ' Bytes 2..5 of the first segment header, low byte first, give the ASCII header length p.
        ' Example: 5A 14 00 00 gives 0x145A = 5210.
        p = PFA_4BytesToLONG(ByteArr_06(5), ByteArr_06(4), ByteArr_06(3), ByteArr_06(2), 0, False)
        ' A length that runs past the data is cut to everything after the 6-byte header, or to 0
        ' when the stream is shorter than 6 bytes. This keeps both reads inside the stream.
        If p < 0 OrElse p > inpStream.Length - 6 Then p = CInt(Math.Max(0L, inpStream.Length - 6))
        ' The array gets p + 1 slots, but only p are filled and later written.
        ReDim InpByteArrayH(0 To p)
        inpStream.Position = 6
        inpStream.Read(InpByteArrayH, 0, p)
        '----------------------------------------------------------------------------------------------------------
        InpStr = ""
        InpStr = ArrayB_GetString(InpByteArrayH, 0, p)
        q = InStr(1, InpStr, vbLf)
        r = InStr(1, InpStr, vbCr)
        ReDim DecryptedChars(0 To 0)
        If r > q And q = 0 Then
            DecryptedChars = Split(InpStr, vbCr)
        Else
            DecryptedChars = Split(InpStr, vbLf)
        End If
        '----------------------------------------------------------------------------------------------------------
        ReDim ByteArr_06(0 To 5)
        ' The second segment header sits directly after the first segment, at 6 + p, and its body
        ' begins at 6 + p + 6.
        inpStream.Position = 6 + p
        inpStream.Read(ByteArr_06, 0, 6)
        BodyLen = PFA_4BytesToLONG(ByteArr_06(5), ByteArr_06(4), ByteArr_06(3), ByteArr_06(2), 0, False)
        ' The same clamp applies to the binary body: at most what remains after the header segment
        ' and both 6-byte headers.
        If BodyLen < 0 OrElse BodyLen > inpStream.Length - (6 + p + 6) Then BodyLen = CInt(Math.Max(0L, inpStream.Length - (6 + p + 6)))
        ReDim InpByteArrayB(0 To BodyLen)
        inpStream.Position = 6 + p + 6
        inpStream.Read(InpByteArrayB, 0, BodyLen)
        '----------------------------------------------------------------------------------------------------------
        outStream.Position = 0
        ' The header text is written verbatim. The 6-byte segment headers are never copied, which
        ' is what turns the PFB layout into plain PFA text.
        outStream.Write(InpByteArrayH, 0, p)
        '----------------------------------------------------------------------------------------------------------
        LineStr = ""
        If Not decryptData Then
            [Char] = ""
            ' Hex mode writes each body byte as two uppercase hex digits with no line breaks.
            ' Example: byte 10 gives "A", padded to "0A".
            For i = 0 To BodyLen - 1
                [Char] = Hex(InpByteArrayB(i))
                If Len([Char]) = 1 Then [Char] = "0" & [Char]   '  0 to F is 0F
                outStream.WriteByte(Asc(Mid([Char], 1, 1)))
                outStream.WriteByte(Asc(Mid([Char], 2, 1)))
            Next
        Else
            '----------------------------------------------------------------------------------------------------------
            Dim EncrR As UShort
            Dim ByteVal As UShort
            Dim c1_encr, c2_decr As Long
            Dim R_decr As UShort
            ' This is the running key for the whole body. PFA_DecryptByte advances it after every
            ' byte, so bytes must be decrypted strictly in order and none may be skipped.
            R_decr = 55665
            c1_encr = 52845
            c2_decr = 22719
            LineStr = ""
            ' EncrOK turns on once "/Subrs" has been seen and CharOK once "/CharStrings" has.
            ' Either flag switches the loop from plain copying to watching for the " RD " or " -|
            ' " markers that precede encrypted charstrings.
            Dim EncrOK As Boolean = False
            Dim CharOK As Boolean = False
            Dim CharBuffer() As Byte
            ' CharBuffer gathers one charstring at a time. CharNum is the index of the next byte
            ' to store, and it is -1 right after a marker.
            ReDim CharBuffer(0 To 0)
            Dim CharStr As String = ""
            Dim CharNum As Integer = 0
            q = 0   'no charstring pending (q held the place of the header's first line feed)

            ' Every body byte goes through the running body decryption first. When a charstring is
            ' being buffered, its own layer is applied on top of that result.
            For i = 0 To BodyLen - 1
                ByteVal = PFA_DecryptByte(InpByteArrayB(i), R_decr)

                ' LineStr is a sliding window over the last 12 decrypted characters. That is
                ' exactly long enough to hold "/CharStrings" or the "length RD " text in front of
                ' a charstring.
                LineStr = LineStr & Chr(ByteVal)

                If Len(LineStr) > 12 Then LineStr = Microsoft.VisualBasic.Right(LineStr, 12)

                If EncrOK Or CharOK Then
                    ' A marker is found when the window ends with the space after RD or -|. The
                    ' charstring length is then the number ending at position 8 of the window.
                    If (Microsoft.VisualBasic.Right(LineStr, 4) = " RD ") Or (Microsoft.VisualBasic.Right(LineStr, 4) = " -| ") Then
                        ' Trace: in the window "dup 5 23 RD ", the last space at or before
                        ' position 8 is at 6. Mid(LineStr, 6, 3) = " 23", and Val gives 23.
                        j = InStrRev(LineStr, " ", 8)
                        ' The length is clamped to the bytes left in the body, so buffering never
                        ' reaches past its end. A length of 0 means nothing is buffered.
                        q = CInt(Math.Max(0, Math.Min(Val(Mid(LineStr, j, 8 - j + 1)), BodyLen - 1 - i)))
                        CharNum = -1
                        ' Each charstring has its own decryption layer, started from key 4330 and
                        ' independent of the running body key.
                        EncrR = 4330
                        ' When q is 0 this creates an empty array, and no byte qualifies for
                        ' buffering.
                        ReDim CharBuffer(0 To q - 1)
                    End If
                    ' The space that completed the marker is still written as-is, because CharNum
                    ' is -1 at that point. The next q bytes are buffered, and everything after
                    ' them is written plainly until the next marker.
                    If CharNum >= 0 And CharNum < q Then
                        ByteVal = PFA_DecryptByte(ByteVal, EncrR)
                        CharBuffer(CharNum) = ByteVal
                        If CharNum = q - 1 Then
                            ' At the last buffered byte, the charstring is decoded into text such
                            ' as "16 722 hsbw ..." and written in place of the q encrypted bytes.
                            ' The decoder itself skips the first four bytes.
                            CharStr = PFA_DecodeCharStringBytes(CharBuffer, q)
                            ReDim CharBuffer(0 To Len(CharStr) - 1)
                            For j = 0 To CharBuffer.Length - 1
                                ' The decoded text holds only letters, digits, minus signs and
                                ' spaces, so Asc turns each character back into a single ASCII
                                ' byte.
                                CharBuffer(j) = Asc(Mid(CharStr, j + 1, 1))
                            Next
                            outStream.Write(CharBuffer, 0, CharBuffer.Length)
                        End If
                    Else
                        outStream.WriteByte(ByteVal)
                    End If
                    ' This runs for every byte in these states. CharNum counts through 0..q-1 and
                    ' then keeps growing past q, which stops buffering until the next marker
                    ' resets it to -1.
                    CharNum = CharNum + 1
                End If
                ' Before either keyword has been seen, decrypted bytes go straight out. The
                ' keyword tests see a window that already holds this byte, so the byte completing
                ' the keyword is written here, and the flag takes effect from the next byte.
                If (Not CharOK) And (Not EncrOK) Then
                    ' The whole 12-character window must equal the keyword, ignoring case.
                    ' "/CharStrings" is exactly 12 characters long.
                    If UCase(LineStr) = "/CHARSTRINGS" Then CharOK = True
                    If Microsoft.VisualBasic.Right(UCase(LineStr), 6) = "/SUBRS" Then EncrOK = True
                    outStream.WriteByte(ByteVal)
                End If
            Next
        End If
        '----------------------------------------------------------------------------------------------------------
        ' The closing ASCII segment (the zeros and cleartomark) follows the binary one.
        inpStream.Position = 6 + p + 6 + BodyLen
        ' Only a following ASCII segment (type byte 1) is copied. A stream that ends after the
        ' body, or whose next segment has another type, adds nothing more.
        If inpStream.Read(ByteArr_06, 0, 6) = 6 AndAlso ByteArr_06(1) = 1 Then
            r = PFA_4BytesToLONG(ByteArr_06(5), ByteArr_06(4), ByteArr_06(3), ByteArr_06(2), 0, False)
            ' That segment's length is clamped to what is left after its own 6-byte header.
            If r < 0 OrElse r > inpStream.Length - inpStream.Position Then r = CInt(inpStream.Length - inpStream.Position)
            ReDim InpByteArrayH(0 To r)
            ' Only the number of bytes the read actually returned is written.
            outStream.Write(InpByteArrayH, 0, inpStream.Read(InpByteArrayH, 0, r))
        End If
    End Function
#End Region

#Region "Decode charStrings and FontDict segments from PFB files and PFA files"
    ''' <summary>
    ''' Turns one charstring, already stripped of both encryption layers, into space-separated text.
    ''' Bytes below 32 become operator names and larger bytes become numbers. Decoding starts at
    ''' index 4, so the first four bytes, which the charstring encryption prepends, are left out.
    ''' Operand bytes after codes 12, 247..254 and 255 are read from the array directly, so they
    ''' must lie within it.
    ''' </summary>
    Private Function PFA_DecodeCharStringBytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String
        Dim j, k, m As Integer
        Dim charStringCode As Integer
        PFA_DecodeCharStringBytes = ""
        '----------------------------------------------------------------------------------------------------------
        For j = 4 To numBytes - 1
            charStringCode = inpBytes(j)
            '--------------------------------------------------------------------------------------------------------
            If charStringCode < 32 Then
                Select Case charStringCode
                    Case 1
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hstem"
                    Case 3
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "vstem"
                    Case 4
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "vmoveto"
                    Case 5
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "rlineto"
                    Case 6
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hlineto"
                    Case 7
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "vlineto"
                    Case 8
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "rrcurveto"
                    Case 9
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "closepath"
                    Case 10
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "callsubr"
                    Case 11
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "return"
                    Case 12
                        ' This is the second byte of the escape. A value not listed here adds no
                        ' name, only the separating space.
                        k = inpBytes(j + 1)
                        If k = 0 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "dotsection"
                        If k = 1 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "vstem3"
                        If k = 2 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hstem3"
                        If k = 6 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "seac"
                        If k = 7 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "sbw"
                        If k = 12 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "div"
                        If k = 16 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "callothersubr"
                        If k = 17 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "pop"
                        If k = 33 Then PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "setcurrentpoint"
                        j = j + 1
                    Case 13
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hsbw"
                    Case 14
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "endchar"
                    Case 21
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "rmoveto"
                    Case 22
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hmoveto"
                    Case 30
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "vhcurveto"
                    Case 31
                        PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & "hvcurveto"
                    ' An unknown code opens a modal message box and appends nothing but the
                    ' separator. Decoding waits until the user closes the box.
                    Case Else
                        MsgBox("Unknown CharString Command Code = " & CStr(charStringCode) & "  " & CStr(k))
                End Select
            ElseIf charStringCode >= 32 And charStringCode <= 246 Then
                ' One-byte numbers: 139 gives 0, 32 gives -107 and 246 gives 107.
                PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & CStr(charStringCode - 139)
                j = j + 0
            ElseIf charStringCode >= 247 And charStringCode <= 250 Then
                k = inpBytes(j + 1)
                ' Two-byte positives: 247 then 0 gives 108, and 250 then 255 gives 3 * 256 + 255 +
                ' 108 = 1131.
                PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & CStr((charStringCode - 247) * 256 + k + 108)
                j = j + 1
            ElseIf charStringCode >= 251 And charStringCode <= 254 Then
                k = inpBytes(j + 1)
                ' Two-byte negatives mirror them: 251 then 0 gives -108, and 254 then 255 gives
                ' -1131.
                PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & CStr(-(charStringCode - 251) * 256 - k - 108)
                j = j + 1
            ElseIf charStringCode = 255 Then
                ' Code 255 takes the next four bytes with the first one most significant, and j
                ' moves past all four.
                PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & CStr(PFA_4BytesToLONG(inpBytes(j + 1), inpBytes(j + 2), inpBytes(j + 3), inpBytes(j + 4), 31, False))
                j = j + 4
            End If
            '----------------------------------------------------------------------------------------------------------
            PFA_DecodeCharStringBytes = PFA_DecodeCharStringBytes & " "
            '----------------------------------------------------------------------------------------------------------
        Next
    End Function

    ''' <summary>
    ''' Decodes a dictionary-style byte string into text with the same scheme as the charstring
    ''' decoder. Operator bytes become key names, with 12 escaping to a second byte. Numbers use the
    ''' shared one- and two-byte forms plus the prefixes 28, 29 and 255, and code 30 adds only the
    ''' separator. Like the charstring decoder, it starts at index 4.
    ''' </summary>
    Private Function CID_DecodeDICTbytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String
        Dim j, k, m, p, q As Integer
        Dim charStringCode As Integer
        CID_DecodeDICTbytes = ""
        '--------------------------------------------------------------------------------------------------------------
        For j = 4 To numBytes - 1
            charStringCode = inpBytes(j)
            ' 28, 29 and 30 are below 32 but are number prefixes, so they are kept out of the
            ' operator branch and handled further down.
            If charStringCode < 32 And charStringCode <> 28 And charStringCode <> 29 And charStringCode <> 30 Then
                '--------------------------------------------------------------------------------------------------------------
                Select Case charStringCode
                    Case 0
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "version"
                    Case 1
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Notice"
                    Case 2
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FullName"
                    Case 3
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FamilyName"
                    Case 4
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Weight"
                    Case 5
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FontBBox"
                    Case 6
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BlueValues"
                    Case 7
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "OtherBlues"

                    Case 8
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FamilyBlues"

                    Case 9
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FamilyOtherBlues"

                    Case 10
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "StdHW"
                    Case 11
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "StdVW"

                    Case 12
                        ' For an escaped key the second byte chooses the name. Values with no
                        ' entry add nothing, and j moves past the second byte either way.
                        k = inpBytes(j + 1)
                        If k = 0 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Copyright"
                        If k = 1 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "isFixedPitch"
                        If k = 2 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "ItalicAngle"
                        If k = 3 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "UnderlinePosition"
                        If k = 4 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "UnderlineThickness"
                        If k = 5 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "PaintType"
                        If k = 6 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CharstringType"
                        If k = 7 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FontMatrix"
                        If k = 8 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "StrokeWidth"
                        If k = 9 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BlueScale"
                        If k = 10 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BlueShift"
                        If k = 11 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BlueFuzz"

                        If k = 12 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "StemSnapH"
                        If k = 13 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "StemSnapV"

                        If k = 14 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "ForceBold"

                        If k = 15 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 16 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"

                        If k = 17 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "LanguageGroup"
                        If k = 18 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "ExpansionFactor"
                        If k = 19 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "initialRandomSeed"

                        If k = 20 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "SyntheticBase"
                        If k = 21 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "PostScript"
                        If k = 22 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BaseFontName"
                        If k = 23 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "BaseFontBlend"

                        If k = 24 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 25 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 26 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 27 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 28 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                        If k = 29 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"

                        If k = 30 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "ROS"
                        If k = 31 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CIDFontVersion"
                        If k = 32 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CIDFontRevision"
                        If k = 33 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CIDFontType"
                        If k = 34 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CIDCount"
                        If k = 35 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "UIDBase"
                        If k = 36 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FDArray"
                        If k = 37 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FDSelect"
                        If k = 38 Then CID_DecodeDICTbytes = CID_DecodeDICTbytes & "FontName"

                        j = j + 1
                    Case 13
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "UniqueID"
                    Case 14
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "XUID"
                    Case 15
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "charset"
                    Case 16
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Encoding"
                    Case 17
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "CharStrings"
                    Case 18
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Private"
                    Case 19
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "Subrs"
                    Case 20
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "defaultWidthX"
                    Case 21
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "nominalWidthX"

                    Case 22
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case 23
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case 24
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case 25
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case 26
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case 27
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"

                    Case 31
                        CID_DecodeDICTbytes = CID_DecodeDICTbytes & "-Reserved-"
                    Case Else
                        MsgBox("Unknown CharString Command Code = " & CStr(charStringCode) & "  " & CStr(k))
                End Select
                '--------------------------------------------------------------------------------------------------------------
            ElseIf charStringCode >= 32 And charStringCode <= 246 Then
                '--------------------------------------------------------------------------------------------------------------
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr(charStringCode - 139)
                j = j + 0
            ElseIf charStringCode >= 247 And charStringCode <= 250 Then
                '--------------------------------------------------------------------------------------------------------------
                k = inpBytes(j + 1)
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr((charStringCode - 247) * 256 + k + 108)
                j = j + 1
            ElseIf charStringCode >= 251 And charStringCode <= 254 Then
                '--------------------------------------------------------------------------------------------------------------
                k = inpBytes(j + 1)
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr(-(charStringCode - 251) * 256 - k - 108)
                j = j + 1
            ElseIf charStringCode = 28 Then
                k = inpBytes(j + 1)
                m = inpBytes(j + 2)
                ' The first byte is the high one and 16 sign bits apply. Example: 28 01 00 gives
                ' 256, and 28 FF FF gives -1.
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr(PFA_4BytesToLONG(0, 0, CByte(k), CByte(m), 16, False))
                j = j + 2
            ElseIf charStringCode = 29 Then
                k = inpBytes(j + 1)
                m = inpBytes(j + 2)
                p = inpBytes(j + 3)
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr(PFA_4BytesToLONG(0, CByte(k), CByte(m), CByte(p), 24, False))
                j = j + 3
            ElseIf charStringCode = 30 Then
                'FLOAT
            ElseIf charStringCode = 255 Then
                '--------------------------------------------------------------------------------------------------------------
                CID_DecodeDICTbytes = CID_DecodeDICTbytes & CStr(PFA_4BytesToLONG(inpBytes(j + 1), inpBytes(j + 2), inpBytes(j + 3), inpBytes(j + 4), 31, False))
                j = j + 4
            End If
            CID_DecodeDICTbytes = CID_DecodeDICTbytes & " "
        Next
    End Function
#End Region

#Region "Function Installs or Uninstall font from private collection"

    ''' <summary>
    ''' AddFontResourceEx takes the PFM and PFB paths joined by "|" as a single resource name.
    ''' WM_FONTCHANGE is then broadcast so running windows refresh their font lists. The Integer
    ''' count of added fonts becomes the Boolean result under Option Strict Off, with nonzero
    ''' meaning True.
    ''' </summary>
    Public Function PFM_InstallFontFilePrivate(ByVal pfmFileName As String, ByVal pfbFileName As String) As Boolean
        Dim retVal As Integer

        ' Call api add fontresource...
        retVal = AddFontResourceEx(pfmFileName & "|" & pfbFileName & vbNullChar, FR_PRIVATE, 0)
        ' SendMessage returns only after the receiving windows have processed the message.
        SendMessage_Long(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)
        ' Return the outcome of the function call...
        PFM_InstallFontFilePrivate = retVal
    End Function
    ''' <summary>
    ''' Removes what PFM_InstallFontFilePrivate added. RemoveFontResourceEx needs the same
    ''' "|"-joined names and the same FR_PRIVATE flag, and a nonzero result becomes True. No
    ''' font-change broadcast follows here.
    ''' </summary>
    Public Function PFM_UninstallFontFilePrivate(ByVal pfmFileName As String, ByVal pfbFileName As String) As Boolean
        Dim retVal As Integer

        ' Call api to remove font resource...
        retVal = RemoveFontResourceEx(pfmFileName & "|" & pfbFileName, FR_PRIVATE, 0)
        ' Return result...
        PFM_UninstallFontFilePrivate = CBool(retVal)
    End Function

#End Region

#Region "PFB File ChangeFontName procedure"

    ''' <summary>
    ''' Copies a PFB line by line to pfbOutputStream, replacing every line that mentions /FullName,
    ''' /FamilyName or /FontName with a fresh definition. Afterwards it patches the first segment's
    ''' length field at offset 2 to match the new header size. The result is always True.
    ''' </summary>
    Public Function PFBfile_ChangeFontName(ByVal pfbInputStream As System.IO.Stream, ByVal pfbOutputStream As System.IO.Stream, _
                                           ByVal newFullName As String, ByVal newFamilyName As String, ByVal newFontName As String) As Boolean

        Dim i As Integer
        PFBfile_ChangeFontName = True
        Dim InpByteArray() As Byte
        Dim InpStr As String
        Dim LineLen As Integer
        Dim ss As Integer

        ' Each pass reads at most 10001 bytes from pos, so one line must fit in that window.
        ' Whatever follows the first line break is read again on the next pass.
        ReDim InpByteArray(0 To 10000)
        InpStr = ""
        LineLen = 0
        ss = 0
        pfbOutputStream.Position = 0
        Dim pos As Long
        pos = 0
        Dim LastChr As String
        LastChr = ""
        Dim HeaderLen As Integer = 0
        Dim p, j As Integer
        Dim UnCopy As Boolean
        UnCopy = True
        Dim Strm_ByteArr() As Byte
        ReDim Strm_ByteArr(0 To 0)

        Do While pos <= pfbInputStream.Length - 1
            pfbInputStream.Position = pos
            ' Near the end, the buffer is recreated zero-filled with the remaining bytes plus one.
            ' This way no bytes from an earlier pass are scanned again.
            If InpByteArray.Length > (pfbInputStream.Length - pos) Then
                ReDim InpByteArray(0 To (pfbInputStream.Length - pos) + 0)
            End If
            pfbInputStream.Read(InpByteArray, 0, InpByteArray.Length)

            InpStr = ArrayB_GetString(InpByteArray, 0, InpByteArray.Length)
            LineLen = InStr(1, InpStr, vbLf)
            ss = InStr(1, InpStr, vbCr)
            ' The line ends at whichever of CR and LF comes first. LineLen is that terminator's
            ' 1-based position, and LastChr keeps the terminator so it can be written back.
            If ss > 0 And ss < LineLen Or ss > 0 And LineLen = 0 Then
                LineLen = ss
            End If
            ' When there is no terminator, the whole buffer is taken as one line.
            If LineLen = 0 Then
                LineLen = InpStr.Length
            Else
                LastChr = Mid(InpStr, LineLen, 1)
            End If
            ' This drops the terminator. With CRLF, the CR ends this line and the next pass sees a
            ' line holding only the LF, which is written back alone, so CRLF pairs survive intact.
            InpStr = Left(InpStr, LineLen - 1)
            ' Matching ignores case and can hit anywhere in the line. A matching line is replaced
            ' entirely, so nothing else that was on it is kept.
            p = InStr(1, InpStr, "/FullName", CompareMethod.Text)
            If p <> 0 Then
                InpStr = "/FullName (" & newFullName & ") readonly def"
            End If
            p = InStr(1, InpStr, "/FamilyName", CompareMethod.Text)
            If p <> 0 Then
                InpStr = "/FamilyName (" & newFamilyName & ") readonly def"
            End If
            p = InStr(1, InpStr, "/FontName", CompareMethod.Text)
            If p <> 0 Then InpStr = "/FontName /" & newFontName & " def"
            ' The array gets one slot more than the text, for the terminator appended on the next
            ' line.
            ReDim Strm_ByteArr(0 To Len(InpStr))
            InpStr = InpStr & LastChr
            For j = 1 To Len(InpStr)
                ' Asc converts each character back to one byte through the current code page. This
                ' is the reverse of ArrayB_GetString.
                Strm_ByteArr(j - 1) = Asc(Mid(InpStr, j, 1))
            Next
            pfbOutputStream.Write(Strm_ByteArr, 0, Strm_ByteArr.Length)
            ' HeaderLen counts every byte written up to and including the line that holds
            ' "currentfile eexec". That is the whole first segment, including its leading 6-byte
            ' header.
            If UnCopy Then HeaderLen = HeaderLen + Strm_ByteArr.Length
            If InStr(1, InpStr, "currentfile eexec", CompareMethod.Text) <> 0 Then UnCopy = False
            pos = pos + LineLen
        Loop
        ' The 6 segment-header bytes at the start of the first line are not part of the segment's
        ' length. Example: 5216 bytes counted give a length of 5210.
        HeaderLen = HeaderLen - 6
        ' Bytes 2..5 hold the length, low byte first, which is how PFBfile_ConvertToPFAfile reads
        ' it back. Seeking back to write here means the output stream must be seekable.
        pfbOutputStream.Position = 2
        ReDim Strm_ByteArr(0 To 3)
        ' Strm_ByteArr(3) receives the high byte and Strm_ByteArr(0) the low one.
        PFA_4BytesFromLONG(HeaderLen, Strm_ByteArr(3), Strm_ByteArr(2), Strm_ByteArr(1), Strm_ByteArr(0))
        pfbOutputStream.Write(Strm_ByteArr, 0, 4)
    End Function
#End Region

#Region "PFA File GetDecryptedInfo procedure"

    ' The glyph names of the Type 1 standard encoding, one for each code from 0 to 255; codes
    ' that it leaves unused are empty.
    Private ReadOnly PFA_StandardEncoding As String = New String(","c, 32) &
        "space,exclam,quotedbl,numbersign,dollar,percent,ampersand,quoteright,parenleft,parenright,asterisk,plus,comma,hyphen,period,slash," &
        "zero,one,two,three,four,five,six,seven,eight,nine,colon,semicolon,less,equal,greater,question,at," &
        "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z,bracketleft,backslash,bracketright,asciicircum,underscore,quoteleft," &
        "a,b,c,d,e,f,g,h,i,j,k,l,m,n,o,p,q,r,s,t,u,v,w,x,y,z,braceleft,bar,braceright,asciitilde" & New String(","c, 35) &
        "exclamdown,cent,sterling,fraction,yen,florin,section,currency,quotesingle,quotedblleft,guillemotleft,guilsinglleft,guilsinglright,fi,fl,," &
        "endash,dagger,daggerdbl,periodcentered,,paragraph,bullet,quotesinglbase,quotedblbase,quotedblright,guillemotright,ellipsis,perthousand,,questiondown,," &
        "grave,acute,circumflex,tilde,macron,breve,dotaccent,dieresis,,ring,cedilla,,hungarumlaut,ogonek,caron,emdash" & New String(","c, 17) &
        "AE,,ordfeminine,,,,,Lslash,Oslash,OE,ordmasculine,,,,,,ae,,,,dotlessi,,,lslash,oslash,oe,germandbls,,,,"

    ''' <summary>
    ''' Scans PFA text line by line for the full name, the bounding box and the encoding (code to
    ''' glyph name). From the decoded charstrings it takes each glyph's advance width and stores it
    ''' at the code whose name matches. It expects the form PFBfile_ConvertToPFAfile produces with
    ''' decryption, where a charstring line reads like "/A 34 RD 16 722 hsbw ...".
    ''' </summary>
    Public Function PFAfile_GetDecryptedInfo(ByVal pfaStream As System.IO.Stream, _
                                ByRef pfaFontName As String, ByRef pfaBBox1 As Integer, _
                                     ByRef pfaBBox2 As Integer, ByRef pfaBBox3 As Integer, _
                                     ByRef pfaBBox4 As Integer, ByRef pfaCharNames() As String, _
                                     ByRef pfaCharWidths() As Integer, ByRef pfaCharCount As Integer) As Boolean
        Dim pos As Long, LineLen As Integer, UnCrypt As Boolean
        pfaCharCount = 0
        ReDim pfaCharWidths(0 To 0)
        ReDim pfaCharNames(0 To 0)
        Dim i As Integer, ss As Integer, LineNum As Integer, FoundIdx As Integer
        ' Each pass reads up to 10001 bytes from pos and cuts them at the first CR or LF, as in
        ' PFBfile_ChangeFontName.
        Dim InpByteArray(0 To 10000) As Byte
        Dim InpStr As String = ""
        Dim LineStr As String = ""
        Dim StrArr() As String
        Dim CharsOK As Boolean
        Dim CodingOK As Boolean
        ReDim StrArr(0 To 0)
        CharsOK = False
        CodingOK = False
        pos = 0
        FoundIdx = -1
        Do While pos <= pfaStream.Length - 1
            pfaStream.Position = pos
            pfaStream.Read(InpByteArray, 0, InpByteArray.Length)
            InpStr = ArrayB_GetString(InpByteArray, 0, InpByteArray.Length)

            LineLen = InStr(1, InpStr, vbLf)
            ss = InStr(1, InpStr, vbCr)
            If ss > 0 And ss < LineLen Or ss > 0 And LineLen = 0 Then LineLen = ss
            If LineLen = 0 Then LineLen = InpStr.Length
            InpStr = Microsoft.VisualBasic.Left(InpStr, LineLen - 1)

            ' This test runs before the /Encoding test, so the /Encoding line itself is never
            ' taken as an entry. Entries are collected until a line starting with "/" ends the
            ' list.
            If CodingOK Then
                If Microsoft.VisualBasic.Left(InpStr, 1) = "/" Then
                    CodingOK = False
                ElseIf Microsoft.VisualBasic.Left(InpStr, 3) = "dup" Then
                    ' Example: "dup 65 /A put" leaves "65 /A put", which splits into "65", "/A"
                    ' and "put". Code 65 gets the name "A".
                    LineStr = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Mid(InpStr, 4))
                    StrArr = Split(LineStr, " ")
                    LineNum = Val(StrArr(0))
                    ' The code indexes straight into the array sized from the /Encoding count, so
                    ' every listed code must be below that count.
                    pfaCharNames(LineNum) = Microsoft.VisualBasic.Mid(StrArr(1), 2)
                End If
            End If
            'Encoding
            LineNum = InStr(1, InpStr, "/Encoding", CompareMethod.Text)
            If LineNum <> 0 Then
                CodingOK = True
                LineNum = LineNum + 9
                LineStr = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Mid(InpStr, LineNum))
                ' Val reads the leading number: "/Encoding 256 array" gives 256. For a named
                ' encoding it gives 0, and the ReDim to -1 leaves empty arrays until the check
                ' below.
                pfaCharCount = Val(LineStr)
                ReDim pfaCharWidths(0 To pfaCharCount - 1)
                ReDim pfaCharNames(0 To pfaCharCount - 1)
                ' The standard encoding lists no codes in the font; its names come from the table.
                If Microsoft.VisualBasic.Left(LineStr, 16) = "StandardEncoding" Then
                    pfaCharNames = Split(PFA_StandardEncoding, ",")
                    pfaCharCount = pfaCharNames.Length
                    ReDim pfaCharWidths(0 To pfaCharCount - 1)
                End If
            End If
            'FontName
            LineNum = InStr(1, InpStr, "/FullName", CompareMethod.Text)
            If LineNum <> 0 Then
                ' The name is the text between the first "(" after /FullName and the last ")" on
                ' the line. Example: "/FullName (Foo Bold) readonly def" gives "Foo Bold".
                LineNum = InStr(LineNum + 1, InpStr, "(", CompareMethod.Binary)
                LineStr = Microsoft.VisualBasic.Mid(InpStr, LineNum + 1)
                LineNum = InStrRev(LineStr, ")", -1, CompareMethod.Binary)
                If LineNum > 1 Then
                    LineStr = Microsoft.VisualBasic.Left(LineStr, LineNum - 1)
                End If
                pfaFontName = LineStr
            End If
            'FontBBox
            LineNum = InStr(1, InpStr, "/FontBBox", CompareMethod.Text)
            If LineNum <> 0 Then
                ' The text between "{" and "}" is split on single spaces. Example: "{-168 -218
                ' 1000 898}" gives -168, -218, 1000 and 898. With fewer than four parts, the ByRef
                ' values keep what they had.
                LineNum = InStr(LineNum + 1, InpStr, "{", CompareMethod.Binary)
                LineStr = Microsoft.VisualBasic.Mid(InpStr, LineNum + 1)
                LineNum = InStr(1, LineStr, "}", CompareMethod.Binary)
                If LineNum > 1 Then
                    LineStr = Microsoft.VisualBasic.Left(LineStr, LineNum - 1)
                    LineStr = Microsoft.VisualBasic.Trim(LineStr)
                    StrArr = Split(LineStr, " ")
                    If StrArr.Length > 3 Then
                        pfaBBox1 = Val(StrArr(0))
                        pfaBBox2 = Val(StrArr(1))
                        pfaBBox3 = Val(StrArr(2))
                        pfaBBox4 = Val(StrArr(3))
                    End If
                End If
            End If
            'CharStrings
            LineNum = InStr(1, InpStr, "currentfile eexec", CompareMethod.Text)
            ' From the eexec line onward, lines are checked as charstring lines until one contains
            ' "end end".
            If LineNum <> 0 Then CharsOK = True
            If CharsOK Then
                LineNum = InStr(1, InpStr, "end end", CompareMethod.Text)
                If LineNum <> 0 Then
                    CharsOK = False
                ElseIf Microsoft.VisualBasic.Left(InpStr, 1) = "/" Then
                    ' LineNum is 0 here, so the search starts at 1. Trace: "/A 34 RD 16 722 hsbw
                    ' ..." leaves "/A 34 RD 16 722", which splits into five parts. "A" is the name
                    ' and part 4, 722, is the width. Only the first code with that name receives
                    ' it.
                    LineNum = InStr(LineNum + 1, InpStr, "hsbw", CompareMethod.Text)
                    If LineNum <> 0 Then
                        LineStr = Microsoft.VisualBasic.Left(InpStr, LineNum - 1)
                        LineStr = Microsoft.VisualBasic.Trim(LineStr)
                        StrArr = Split(LineStr, " ")
                        FoundIdx = -1
                        For i = 0 To pfaCharCount - 1
                            If pfaCharNames(i) = Microsoft.VisualBasic.Mid(StrArr(0), 2) Then
                                pfaCharWidths(i) = Val(StrArr(4))
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' LineLen includes the terminator, so pos lands on the first byte of the next line.
            pos = pos + LineLen
        Loop
    End Function

#End Region

#Region "PFB File Build PFM procedure"

    ''' <summary>
    ''' Decrypts the PFB into PFA text in memory and collects names and widths with
    ''' PFAfile_GetDecryptedInfo. It then takes the first and last codes that have a glyph name and
    ''' writes the PFM from that range. Both streams passed in are closed and disposed here, so
    ''' callers must not use them afterwards. The result is True only when at least one code has a
    ''' name.
    ''' </summary>
    Public Function PFBfile_BuildPFMfile(ByVal pfbStream As System.IO.Stream, ByVal pfmStream As System.IO.Stream) As Boolean
        Dim bBox1, bBox2, bBox3, bBox4, charCount As Integer
        Dim i As Integer
        Dim pfbBytes() As Byte
        Dim charsUsed As Integer
        Dim charNames() As String
        Dim charWidths() As Integer
        Dim firstCharIdx As Integer
        Dim fontName As String
        Dim lastCharIdx As Integer
        Dim pfaStream As System.IO.Stream = Nothing
        pfaStream = New System.IO.MemoryStream()
        ReDim pfbBytes(0 To CInt(pfbStream.Length - 1))
        pfbStream.Position = 0
        pfbStream.Read(pfbBytes, 0, pfbBytes.Length)
        ' The conversion reads pfbStream from position 0 itself. Decryption is required because
        ' the widths come from the decoded hsbw operands.
        PFBfile_ConvertToPFAfile(pfbStream, pfaStream, True)
        pfbStream.Close()
        pfbStream.Dispose()
        fontName = ""
        ReDim charWidths(0 To 0)
        ReDim charNames(0 To 0)
        ' PFAfile_GetDecryptedInfo seeks for every line, so pfaStream need not be rewound after
        ' being written.
        PFAfile_GetDecryptedInfo(pfaStream, fontName, bBox1, bBox2, bBox3, bBox4, charNames, charWidths, charCount)
        charsUsed = 0
        firstCharIdx = -1
        lastCharIdx = -1
        For i = 0 To charCount - 1
            ' Codes with an empty name are unused. The first and last named codes bound the
            ' character range, and unnamed codes in between normally keep the zero the widths
            ' array started with.
            If charNames(i) <> "" Then
                If firstCharIdx = -1 Then firstCharIdx = i
                lastCharIdx = i
                charsUsed = charsUsed + 1
            End If
        Next
        pfaStream.Close()
        pfaStream.Dispose()
        ' bBox4 and bBox2 are the bounding box's fourth and second numbers, its top and bottom,
        ' used here as ascent and descent.
        If firstCharIdx <> -1 Then PFM_BuildStream(pfmStream, bBox4, bBox2, charWidths, charNames, firstCharIdx, lastCharIdx, fontName)
        pfmStream.Close()
        pfmStream.Dispose()
        Return firstCharIdx <> -1
    End Function
#End Region

#Region "Build PFM file procedure with charWidxxxx arrays"
    ''' <summary>
    ''' Assembles a PFM in the fixed layout the readers above expect: the 117-byte header at 0, the
    ''' 30-byte extension at 117, the 52-byte metrics at 147, the driver-info strings at 199, and
    ''' the width table right after them. Apart from the widths, ascent, descent and character
    ''' range, every metric is a fixed value.
    ''' </summary>
    Private Sub PFM_BuildStream(ByVal pfmStream As System.IO.Stream, _
    ByVal pfmAscent As Integer, ByVal pfmDescent As Integer, _
        ByRef pfmCharWidths() As Integer, ByRef pfmCharNames() As String, _
    ByVal pfmFirstCharIdx As Integer, ByVal pfmLastCharIdx As Integer, _
    ByVal pfmFontName As String)
        Dim pfmType As Integer
        Dim pfmPoint As Integer
        Dim pfmResVert As Integer
        Dim pfmResHorz As Integer
        Dim pfmIntLeading As Integer
        Dim pfmExtLeading As Integer
        Dim pfmWeight As Integer
        Dim pfmCharSet As Byte
        Dim pfmPitchAndFamily As Integer
        Dim pfmAvgWidth As Integer
        Dim pfmSize As Integer
        Dim pfmExtentTableOffset As Integer
        Dim pfmDriverInfoPSnameOffset As Integer
        Dim pfmPtSizeX20 As Integer
        Dim pfmCapHeight As Integer
        Dim pfmXheight As Integer
        Dim pfmLowcaseAscent As Integer
        Dim pfmLowcaseDescent As Integer

        ' 240 is the point size times 20, i.e. 12 points. Cap height, x-height and lowercase
        ' ascent are 880 and lowercase descent is 120, in the 1000-unit scale set in the metrics
        ' block.
        pfmPtSizeX20 = 240
        pfmCapHeight = 880
        pfmXheight = 880
        pfmLowcaseAscent = 880
        pfmLowcaseDescent = 120
        Dim pfmExtentTableBytes() As Byte
        Dim pfmPSDriverinfoBytes() As Byte
        Dim pfmExtTextMetricsBytes() As Byte
        Dim pfmExtensionBytes() As Byte
        Dim pfmHeaderBytes() As Byte

        pfmExtTextMetricsBytes = _
            PFM_BuildExtendedTextMetricsBytes(pfmPtSizeX20, pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent)
        ' The same name serves as both the Windows name and the PostScript name.
        pfmPSDriverinfoBytes = PFM_BuildPSDriverInfoBytes(pfmFontName, pfmFontName)
        pfmExtentTableBytes = PFM_BuildExtentTableBytes(pfmCharWidths, pfmCharNames, pfmFirstCharIdx, pfmLastCharIdx)

        ' Example: the name "Foo" gives 10 + 3 + 3 + 3 = 19 driver-info bytes, so the width table
        ' starts at 199 + 19 = 218.
        pfmExtentTableOffset = 199 + pfmPSDriverinfoBytes.Length
        ' 210 = 199 + 11, just past "PostScript" and its zero, where the second string begins.
        pfmDriverInfoPSnameOffset = 210
        pfmExtensionBytes = PFM_BuildExtensionBytes(pfmExtentTableOffset, pfmDriverInfoPSnameOffset)

        ' This is the total file size. With "Foo" and codes 32..255: 52 + 19 + 448 + 30 + 117 =
        ' 666.
        pfmSize = pfmExtTextMetricsBytes.Length + pfmPSDriverinfoBytes.Length + _
            pfmExtentTableBytes.Length + pfmExtensionBytes.Length + 117

        pfmType = &H81
        pfmPoint = 10
        pfmResVert = 300
        pfmResHorz = 300
        ' Internal leading is how far the box height exceeds 1000 units. Example: ascent 898 and
        ' descent -218 give 1116, so 116. A box of 1000 units or less gives 0.
        If pfmAscent - pfmDescent < 1000 Then
            pfmIntLeading = 0
        Else
            pfmIntLeading = pfmAscent - pfmDescent - 1000
        End If
        pfmExtLeading = 196
        pfmWeight = 400
        pfmCharSet = 2
        pfmPitchAndFamily = 81
        pfmAvgWidth = 0

        ' The last parameter slot is the default-character byte, so at this call it receives
        ' pfmAvgWidth's value of 0.
        pfmHeaderBytes = _
            PFM_BuildHeaderBytes(pfmSize, pfmType, pfmPoint, pfmResVert, pfmResHorz, pfmAscent, pfmIntLeading, _
             pfmExtLeading, pfmWeight, pfmCharSet, pfmPitchAndFamily, pfmFirstCharIdx, _
             pfmLastCharIdx, pfmAvgWidth)

        ' The parts are written in file order. Every offset computed above assumes exactly this
        ' sequence.
        pfmStream.Position = 0
        pfmStream.Write(pfmHeaderBytes, 0, pfmHeaderBytes.Length)
        pfmStream.Write(pfmExtensionBytes, 0, pfmExtensionBytes.Length)
        pfmStream.Write(pfmExtTextMetricsBytes, 0, pfmExtTextMetricsBytes.Length)
        pfmStream.Write(pfmPSDriverinfoBytes, 0, pfmPSDriverinfoBytes.Length)
        pfmStream.Write(pfmExtentTableBytes, 0, pfmExtentTableBytes.Length)
    End Sub

    ''' <summary>
    ''' Writes one little-endian 16-bit width per code from firstCharIdx to lastCharIdx, and codes
    ''' past the end of the widths array get 0. Example: codes 32..34 give 3 entries in 6 bytes.
    ''' </summary>
    Private Function PFM_BuildExtentTableBytes(ByRef charWidths() As Integer, ByRef charNames() As String, ByVal firstCharIdx As Integer, ByVal lastCharIdx As Integer) As Byte()
        Dim bFirstChar, bLastChar, bCprx As Integer
        bFirstChar = firstCharIdx
        bLastChar = lastCharIdx
        bCprx = charWidths.Length
        Dim pfmExtentTableBytes() As Byte
        Dim j As Integer, i As Integer, k As Integer, ExtPos As Integer
        k = bLastChar - bFirstChar + 1
        ReDim pfmExtentTableBytes(0 To k * 2 - 1)
        ExtPos = 0
        For i = bFirstChar To bFirstChar + k - 1
            If i < bCprx Then
                j = charWidths(i)
            Else
                j = 0
            End If
            ' The literal zeros for the two upper bytes land in temporaries, so only the low 16
            ' bits of each width are stored.
            PFA_4BytesFromLONG(j, 0, 0, pfmExtentTableBytes(ExtPos * 2 + 1), pfmExtentTableBytes(ExtPos * 2))
            ExtPos = ExtPos + 1
        Next
        Return pfmExtentTableBytes
    End Function

    ''' <summary>
    ''' Builds three zero-terminated strings back to back: "PostScript", then pfmPostscriptName,
    ''' then pfmWindowsName. The array starts zero-filled, so the terminators need no writes of
    ''' their own, and its size is 10 plus both name lengths plus 3.
    ''' </summary>
    Private Function PFM_BuildPSDriverInfoBytes(ByVal pfmWindowsName As String, ByVal pfmPostscriptName As String) As Byte()
        Dim wrk_str As String
        Dim pfmPSDriverinfoBytes(0 To 0) As Byte
        Dim psDeviceType As String, i As Integer, j As Integer
        psDeviceType = "PostScript"
        j = Len(psDeviceType) + Len(pfmWindowsName) + Len(pfmPostscriptName) + 3
        ReDim pfmPSDriverinfoBytes(0 To j - 1)
        wrk_str = psDeviceType
        j = 0
        For i = 1 To Len(wrk_str)
            ' Asc maps each character to one byte through the current code page.
            pfmPSDriverinfoBytes(j + i - 1) = Asc(Mid(wrk_str, i, 1))
        Next
        wrk_str = pfmPostscriptName
        ' The second string starts at 11, right after "PostScript" and its zero.
        j = Len(psDeviceType) + 1
        For i = 1 To Len(wrk_str)
            pfmPSDriverinfoBytes(j + i - 1) = Asc(Mid(wrk_str, i, 1))
        Next
        wrk_str = pfmWindowsName
        ' The third offset is computed from the Windows name's length. At the only call, in
        ' PFM_BuildStream, both names are the same string, so this lands right after the second
        ' string's zero.
        j = Len(psDeviceType) + 1 + Len(pfmWindowsName) + 1
        For i = 1 To Len(wrk_str)
            pfmPSDriverinfoBytes(j + i - 1) = Asc(Mid(wrk_str, i, 1))
        Next
        Return pfmPSDriverinfoBytes
    End Function

    ''' <summary>
    ''' Packs 26 extended-metric words into 52 bytes, two per field with the low byte first. Only
    ''' point size, cap height, x-height and lowercase ascent and descent come from the caller; the
    ''' rest are fixed.
    ''' </summary>
    Private Function PFM_BuildExtendedTextMetricsBytes(ByVal pfmPtSizeX20 As Integer, ByVal pfmCapHeight As Integer, ByVal pfmXheight As Integer, ByVal pfmLowcaseAscent As Integer, ByVal pfmLowcaseDescent As Integer) As Byte()
        Dim etmSize As Integer
        Dim etmPointSize As Integer
        Dim etmOrientation As Integer
        Dim etmMasterHeight As Integer
        Dim etmMinScale As Integer
        Dim etmMaxScale As Integer
        Dim etmMasterUnits As Integer
        Dim etmCapHeight As Integer
        Dim etmXheight As Integer
        Dim etmLowercaseAscent As Integer
        Dim etmLowercaseDescent As Integer
        Dim etmSlant As Integer
        Dim etmSuperScript As Integer
        Dim etmSubScript As Integer
        Dim etmSuperScriptSize As Integer
        Dim etmSubScriptSize As Integer
        Dim etmUnderlineOffset As Integer
        Dim etmUnderlineWidth As Integer
        Dim etmDoubleUpperUnderlineOffset As Integer
        Dim etmDoubleLowerUnderlineOffset As Integer
        Dim etmDoubleUpperUnderlineWidth As Integer
        Dim etmDoubleLowerUnderlineWidth As Integer
        Dim etmStrikeOutOffset As Integer
        Dim etmStrikeOutWidth As Integer
        Dim etmKernPairs As Integer
        Dim etmKernTracks As Integer
        Dim pfmExtTextMetricsBytes(0 To 51) As Byte

        ' 52 is the byte size of this block, the value PFMfile_GetInfo_ExtendedTextMetrics reads
        ' back as pfmEtmSize.
        etmSize = 52
        etmPointSize = pfmPtSizeX20
        etmOrientation = 0
        etmMasterHeight = 1000
        etmMinScale = 3
        etmMaxScale = 1000
        etmMasterUnits = 1000
        etmCapHeight = pfmCapHeight
        etmXheight = pfmXheight
        etmLowercaseAscent = pfmLowcaseAscent
        etmLowercaseDescent = pfmLowcaseDescent
        etmSlant = 0
        ' Negative values are stored in two's complement. -500 is 0xFFFFFE0C, and only its low
        ' bytes 0C FE land in the array.
        etmSuperScript = -500
        etmSubScript = 250
        etmSuperScriptSize = 500
        etmSubScriptSize = 500
        etmUnderlineOffset = 100
        etmUnderlineWidth = 50
        etmDoubleUpperUnderlineOffset = 50
        etmDoubleLowerUnderlineOffset = 100
        etmDoubleUpperUnderlineWidth = 25
        etmDoubleLowerUnderlineWidth = 25
        etmStrikeOutOffset = 405
        etmStrikeOutWidth = 50
        etmKernPairs = 0
        etmKernTracks = 0

        ' The zeros passed for the upper two bytes go to temporaries, so each field keeps only its
        ' low 16 bits.
        PFA_4BytesFromLONG(etmSize, 0, 0, pfmExtTextMetricsBytes(1), pfmExtTextMetricsBytes(0))
        PFA_4BytesFromLONG(etmPointSize, 0, 0, pfmExtTextMetricsBytes(3), pfmExtTextMetricsBytes(2))
        PFA_4BytesFromLONG(etmOrientation, 0, 0, pfmExtTextMetricsBytes(5), pfmExtTextMetricsBytes(4))
        PFA_4BytesFromLONG(etmMasterHeight, 0, 0, pfmExtTextMetricsBytes(7), pfmExtTextMetricsBytes(6))
        PFA_4BytesFromLONG(etmMinScale, 0, 0, pfmExtTextMetricsBytes(9), pfmExtTextMetricsBytes(8))
        PFA_4BytesFromLONG(etmMaxScale, 0, 0, pfmExtTextMetricsBytes(11), pfmExtTextMetricsBytes(10))
        PFA_4BytesFromLONG(etmMasterUnits, 0, 0, pfmExtTextMetricsBytes(13), pfmExtTextMetricsBytes(12))
        PFA_4BytesFromLONG(etmCapHeight, 0, 0, pfmExtTextMetricsBytes(15), pfmExtTextMetricsBytes(14))
        PFA_4BytesFromLONG(etmXheight, 0, 0, pfmExtTextMetricsBytes(17), pfmExtTextMetricsBytes(16))
        PFA_4BytesFromLONG(etmLowercaseAscent, 0, 0, pfmExtTextMetricsBytes(19), pfmExtTextMetricsBytes(18))
        PFA_4BytesFromLONG(etmLowercaseDescent, 0, 0, pfmExtTextMetricsBytes(21), pfmExtTextMetricsBytes(20))
        PFA_4BytesFromLONG(etmSlant, 0, 0, pfmExtTextMetricsBytes(23), pfmExtTextMetricsBytes(22))
        PFA_4BytesFromLONG(etmSuperScript, 0, 0, pfmExtTextMetricsBytes(25), pfmExtTextMetricsBytes(24))
        PFA_4BytesFromLONG(etmSubScript, 0, 0, pfmExtTextMetricsBytes(27), pfmExtTextMetricsBytes(26))
        PFA_4BytesFromLONG(etmSuperScriptSize, 0, 0, pfmExtTextMetricsBytes(29), pfmExtTextMetricsBytes(28))
        PFA_4BytesFromLONG(etmSubScriptSize, 0, 0, pfmExtTextMetricsBytes(31), pfmExtTextMetricsBytes(30))
        PFA_4BytesFromLONG(etmUnderlineOffset, 0, 0, pfmExtTextMetricsBytes(33), pfmExtTextMetricsBytes(32))
        PFA_4BytesFromLONG(etmUnderlineWidth, 0, 0, pfmExtTextMetricsBytes(35), pfmExtTextMetricsBytes(34))
        PFA_4BytesFromLONG(etmDoubleUpperUnderlineOffset, 0, 0, pfmExtTextMetricsBytes(37), pfmExtTextMetricsBytes(36))
        PFA_4BytesFromLONG(etmDoubleLowerUnderlineOffset, 0, 0, pfmExtTextMetricsBytes(39), pfmExtTextMetricsBytes(38))
        PFA_4BytesFromLONG(etmDoubleUpperUnderlineWidth, 0, 0, pfmExtTextMetricsBytes(41), pfmExtTextMetricsBytes(40))
        PFA_4BytesFromLONG(etmDoubleLowerUnderlineWidth, 0, 0, pfmExtTextMetricsBytes(43), pfmExtTextMetricsBytes(42))
        PFA_4BytesFromLONG(etmStrikeOutOffset, 0, 0, pfmExtTextMetricsBytes(45), pfmExtTextMetricsBytes(44))
        PFA_4BytesFromLONG(etmStrikeOutWidth, 0, 0, pfmExtTextMetricsBytes(47), pfmExtTextMetricsBytes(46))
        PFA_4BytesFromLONG(etmKernPairs, 0, 0, pfmExtTextMetricsBytes(49), pfmExtTextMetricsBytes(48))
        PFA_4BytesFromLONG(etmKernTracks, 0, 0, pfmExtTextMetricsBytes(51), pfmExtTextMetricsBytes(50))

        Return pfmExtTextMetricsBytes
    End Function

    ''' <summary>
    ''' Builds the 30-byte extension: its size as a 16-bit word, then seven little-endian 32-bit
    ''' offsets. Only the metrics, width-table and driver-name offsets are nonzero.
    ''' </summary>
    Private Function PFM_BuildExtensionBytes(ByVal pfmExtentTableOffset As Integer, ByVal pfmDriverInfoPSnameOffset As Integer) As Byte()
        Dim extSize As Integer
        Dim extMetricsOffset As Integer
        Dim extentTableOffset As Integer
        Dim originTableOffset As Integer
        Dim pairKernTableOffset As Integer
        Dim trackKernTableOffset As Integer
        Dim driverInfoPSnameOffset As Integer
        Dim reserved As Integer
        Dim pfmExtensionBytes(0 To 29) As Byte

        extSize = 30
        ' 147 = 117 header bytes + these 30, which is where PFM_BuildStream writes the metrics
        ' block next.
        extMetricsOffset = 147
        extentTableOffset = pfmExtentTableOffset
        originTableOffset = 0
        pairKernTableOffset = 0
        trackKernTableOffset = 0
        driverInfoPSnameOffset = pfmDriverInfoPSnameOffset
        reserved = 0

        PFA_4BytesFromLONG(extSize, 0, 0, pfmExtensionBytes(1), pfmExtensionBytes(0))
        PFA_4BytesFromLONG(extMetricsOffset, pfmExtensionBytes(5), pfmExtensionBytes(4), pfmExtensionBytes(3), pfmExtensionBytes(2))
        PFA_4BytesFromLONG(extentTableOffset, pfmExtensionBytes(9), pfmExtensionBytes(8), pfmExtensionBytes(7), pfmExtensionBytes(6))
        PFA_4BytesFromLONG(originTableOffset, pfmExtensionBytes(13), pfmExtensionBytes(12), pfmExtensionBytes(11), pfmExtensionBytes(10))
        PFA_4BytesFromLONG(pairKernTableOffset, pfmExtensionBytes(17), pfmExtensionBytes(16), pfmExtensionBytes(15), pfmExtensionBytes(14))
        PFA_4BytesFromLONG(trackKernTableOffset, pfmExtensionBytes(21), pfmExtensionBytes(20), pfmExtensionBytes(19), pfmExtensionBytes(18))
        PFA_4BytesFromLONG(driverInfoPSnameOffset, pfmExtensionBytes(25), pfmExtensionBytes(24), pfmExtensionBytes(23), pfmExtensionBytes(22))
        PFA_4BytesFromLONG(reserved, pfmExtensionBytes(29), pfmExtensionBytes(28), pfmExtensionBytes(27), pfmExtensionBytes(26))
        Return pfmExtensionBytes
    End Function

    ''' <summary>
    ''' Fills the 117-byte header. pfmType and pfmPoint are overwritten with &amp;H81 and 10
    ''' whatever the caller passed. The device and face offsets are fixed at 199 and 210 to match
    ''' the driver-info block.
    ''' </summary>
    Private Function PFM_BuildHeaderBytes(ByVal pfmSize As Integer, ByVal pfmType As Integer, ByVal pfmPoint As Integer, ByVal pfmResVert As Integer, ByVal pfmResHorz As Integer, ByVal pfmAscent As Integer, ByVal pfmIntLeading As Integer, ByVal pfmExtLeading As Integer, ByVal pfmWeight As Integer, ByVal pfmCharSet As Byte, ByVal pfmPitchAndFamily As Integer, ByVal pfmFirstChar As Integer, ByVal pfmLastChar As Integer, ByVal pfmDefaultChar As Integer) As Byte()
        pfmType = &H81
        pfmPoint = 10
        Dim pfm_DfVersion As Integer
        Dim pfm_DfPixWidth As Integer
        Dim pfm_DfPixHeight As Integer
        Dim pfm_DfAvgWidth As Integer
        Dim pfm_DfMaxWidth As Integer
        Dim pfm_DfBreakChar As Integer
        Dim pfm_DfWidthBytes As Integer
        Dim pfm_DfDevice As Integer
        Dim pfm_DfFace As Integer
        Dim pfm_DfBitsPointer As Integer
        Dim pfm_DfBitsOffset As Integer
        ' The array starts zeroed, so fields that are never set, such as the italic, underline and
        ' strikeout bytes 80..82, stay 0.
        Dim pfmHeaderBytes(0 To 116) As Byte

        pfm_DfVersion = 256
        pfm_DfPixWidth = 0
        pfm_DfPixHeight = 1000
        pfm_DfAvgWidth = 500
        pfm_DfMaxWidth = 1000
        pfm_DfBreakChar = 0
        pfm_DfWidthBytes = 0
        pfm_DfDevice = 199
        pfm_DfFace = 210
        pfm_DfBitsPointer = 0
        pfm_DfBitsOffset = 0

        Dim copId As String, copLen As Integer, j As Integer

        copId = "Copyright Shmopyright"
        copLen = Len(copId)
        If copLen > 59 Then copLen = 59
        ' build byte array
        PFA_4BytesFromLONG(pfm_DfVersion, 0, 0, pfmHeaderBytes(1), pfmHeaderBytes(0))
        ' Bytes 2..5 receive the total file size, low byte first.
        PFA_4BytesFromLONG(pfmSize, pfmHeaderBytes(5), pfmHeaderBytes(4), pfmHeaderBytes(3), pfmHeaderBytes(2))
        For j = 1 To copLen
            pfmHeaderBytes(6 + j - 1) = Asc(Mid(copId, j, 1))
        Next
        PFA_4BytesFromLONG(pfmType, 0, 0, pfmHeaderBytes(67), pfmHeaderBytes(66))
        PFA_4BytesFromLONG(pfmPoint, 0, 0, pfmHeaderBytes(69), pfmHeaderBytes(68))
        PFA_4BytesFromLONG(pfmResVert, 0, 0, pfmHeaderBytes(71), pfmHeaderBytes(70))
        PFA_4BytesFromLONG(pfmResHorz, 0, 0, pfmHeaderBytes(73), pfmHeaderBytes(72))
        PFA_4BytesFromLONG(pfmAscent, 0, 0, pfmHeaderBytes(75), pfmHeaderBytes(74))
        PFA_4BytesFromLONG(pfmIntLeading, 0, 0, pfmHeaderBytes(77), pfmHeaderBytes(76))
        PFA_4BytesFromLONG(pfmExtLeading, 0, 0, pfmHeaderBytes(79), pfmHeaderBytes(78))
        PFA_4BytesFromLONG(pfmWeight, 0, 0, pfmHeaderBytes(84), pfmHeaderBytes(83))
        ' Single-byte fields keep only the value's low byte, so a character code above 255 wraps
        ' around.
        PFA_4BytesFromLONG(pfmCharSet, 0, 0, 0, pfmHeaderBytes(85))
        PFA_4BytesFromLONG(pfm_DfPixWidth, 0, 0, pfmHeaderBytes(87), pfmHeaderBytes(86))
        PFA_4BytesFromLONG(pfm_DfPixHeight, 0, 0, pfmHeaderBytes(89), pfmHeaderBytes(88))
        PFA_4BytesFromLONG(pfmPitchAndFamily, 0, 0, 0, pfmHeaderBytes(90))
        PFA_4BytesFromLONG(pfm_DfAvgWidth, 0, 0, pfmHeaderBytes(92), pfmHeaderBytes(91))
        PFA_4BytesFromLONG(pfm_DfMaxWidth, 0, 0, pfmHeaderBytes(94), pfmHeaderBytes(93))
        PFA_4BytesFromLONG(pfmFirstChar, 0, 0, 0, pfmHeaderBytes(95))
        PFA_4BytesFromLONG(pfmLastChar, 0, 0, 0, pfmHeaderBytes(96))
        PFA_4BytesFromLONG(pfmDefaultChar, 0, 0, 0, pfmHeaderBytes(97))
        PFA_4BytesFromLONG(pfm_DfBreakChar, 0, 0, 0, pfmHeaderBytes(98))
        PFA_4BytesFromLONG(pfm_DfWidthBytes, 0, 0, pfmHeaderBytes(100), pfmHeaderBytes(99))
        PFA_4BytesFromLONG(pfm_DfDevice, pfmHeaderBytes(104), pfmHeaderBytes(103), pfmHeaderBytes(102), pfmHeaderBytes(101))
        PFA_4BytesFromLONG(pfm_DfFace, pfmHeaderBytes(108), pfmHeaderBytes(107), pfmHeaderBytes(106), pfmHeaderBytes(105))
        PFA_4BytesFromLONG(pfm_DfBitsPointer, pfmHeaderBytes(112), pfmHeaderBytes(111), pfmHeaderBytes(110), pfmHeaderBytes(109))
        PFA_4BytesFromLONG(pfm_DfBitsOffset, pfmHeaderBytes(116), pfmHeaderBytes(115), pfmHeaderBytes(114), pfmHeaderBytes(113))
        Return pfmHeaderBytes
    End Function

#End Region

#Region "SupportFuncions"

    ''' <summary>
    ''' Splits an Integer into four bytes in BitConverter order, which is low byte first on a
    ''' little-endian machine. Callers that pass a literal 0 for a parameter lose that byte, because
    ''' a ByRef literal writes to a temporary.
    ''' </summary>
    Private Sub PFA_4BytesFromLONG(ByRef longVar As Integer, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        Dim Int32_bytes(0 To 3) As Byte
        Int32_bytes = BitConverter.GetBytes(longVar)
        ByteLow = Int32_bytes(0)
        ByteMidL = Int32_bytes(1)
        ByteMidH = Int32_bytes(2)
        ByteHigh = Int32_bytes(3)
    End Sub

    ''' <summary>
    ''' Turns part of a byte array into a String using Encoding.Default. A length that runs past the
    ''' end is cut to what is left, and a result below 1 gives an empty string. Example: a 10-byte
    ''' array with start 2 and length 10 gives 10 - 11 &lt; 1, so the length becomes 8.
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        Dim byteArrayLen As Integer
        Dim tempString As String
        byteArrayLen = byteArray.Length
        If byteArrayLen - (strStartPos + strLength - 1) < 1 Then strLength = byteArrayLen - strStartPos
        If strLength < 1 Then
            ArrayB_GetString = ""
            Exit Function
        End If
        tempString = System.Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)
        Return tempString
    End Function

    ''' <summary>
    ''' Rebuilds a number from four bytes, given high to low unless reverseBytes flips the order,
    ''' and optionally treats the lowest NumBitsForSIGN bits as two's complement. Example: (0, 0,
    ''' &amp;HFE, &amp;H0C, 16) gives 0xFE0C = 65036, which exceeds 32767, so the result is 65036 -
    ''' 65536 = -500.
    ''' </summary>
    Friend Function PFA_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        PFA_4BytesToLONG = 0
        Dim wrk_Long As UInteger
        Dim Int32_bytes(0 To 3) As Byte
        If Not reverseBytes Then
            Int32_bytes(0) = ByteLow
            Int32_bytes(1) = ByteMidL
            Int32_bytes(2) = ByteMidH
            Int32_bytes(3) = ByteHigh
        Else
            Int32_bytes(3) = ByteLow
            Int32_bytes(2) = ByteMidL
            Int32_bytes(1) = ByteMidH
            Int32_bytes(0) = ByteHigh
        End If
        ' BitConverter reads in machine order, so putting the low byte at index 0 assumes a
        ' little-endian machine.
        wrk_Long = BitConverter.ToUInt32(Int32_bytes, 0)
        ' With 0 sign bits the value is treated as unsigned. A value above 2147483647 cannot fit
        ' the Integer result, and the conversion throws OverflowException.
        If NumBitsForSIGN > 0 Then
            If wrk_Long > Math.Pow(2, NumBitsForSIGN - 1) - 1 Then
                PFA_4BytesToLONG = wrk_Long - Math.Pow(2, NumBitsForSIGN)
            Else
                PFA_4BytesToLONG = wrk_Long
            End If
        Else
            PFA_4BytesToLONG = wrk_Long
        End If
    End Function

    ''' <summary>
    ''' Undoes one step of Type 1 encryption. The plain byte is the cipher byte XOR the key's high
    ''' byte, and the key then advances from the cipher byte. The caller's key is ByRef and must be
    ''' passed back for each following byte. Example: with key 55665 the high byte is 217, so a
    ''' cipher byte of 0 decrypts to 217.
    ''' </summary>
    Private Function PFA_DecryptByte(ByVal inpByteC As UShort, ByRef cypherValR As UShort) As UShort
        Const c1_encr As UShort = 52845
        Const c2_decr As UShort = 22719
        Dim dycrByteD As UShort
        Dim decrByteP As UShort
        Dim cypherValQ As Long
        decrByteP = 0
        decrByteP = cypherValR >> 8
        dycrByteD = inpByteC Xor decrByteP
        cypherValQ = inpByteC
        ' Long arithmetic holds the intermediate value, at most (255 + 65535) * 52845 + 22719,
        ' about 3.48e9, before Mod 65536 brings it back to 16 bits.
        cypherValQ += cypherValR: cypherValQ = cypherValQ * c1_encr + c2_decr: cypherValQ = cypherValQ Mod 65536
        cypherValR = cypherValQ
        PFA_DecryptByte = dycrByteD
    End Function
#End Region

#End Region
    ''' <summary>
    ''' The PFB font program among the font objects of a Type 1 font character set's pattern data (its FNG
    ''' fields joined): each object starts with its total length (4 bytes) and header length (2 bytes), and
    ''' the PFB is the object whose data begins with the segment mark 80 01. Empty when there is none.
    ''' </summary>
    Friend Function PFB_GetFromFontObjects(ByVal fngData() As Byte) As Byte()
        Dim objPos As Integer = 0
        ' The walk continues only while there is room for at least the six header bytes plus two
        ' more.
        Do While objPos + 8 <= fngData.Length
            ' Lengths are big-endian. Example: bytes 00 00 01 00 give an object length of 256, and
            ' 00 10 a header length of 16, so the data occupies bytes 16..255 of the object.
            Dim objLen As Integer = (CInt(fngData(objPos)) << 24) Or (CInt(fngData(objPos + 1)) << 16) Or (CInt(fngData(objPos + 2)) << 8) Or fngData(objPos + 3)
            Dim hdrLen As Integer = (CInt(fngData(objPos + 4)) << 8) Or fngData(objPos + 5)
            ' A length that cannot describe a real object ends the walk and leads to the empty
            ' result. The whole object must also fit inside fngData.
            If objLen < 6 Or hdrLen < 6 Or hdrLen >= objLen Or objPos + objLen > fngData.Length Then Exit Do
            ' 80 01 is the ASCII-segment mark, with the same type byte that
            ' PFBfile_ConvertToPFAfile checks.
            If fngData(objPos + hdrLen) = &H80 And fngData(objPos + hdrLen + 1) = 1 Then
                ' The copy covers the rest of the object, objLen - hdrLen bytes, which is 240 in
                ' the example above.
                Dim pfbBytes(objLen - hdrLen - 1) As Byte
                Array.Copy(fngData, objPos + hdrLen, pfbBytes, 0, objLen - hdrLen)
                Return pfbBytes
            End If
            ' Objects are contiguous, so the next one starts right after this object's total
            ' length.
            objPos += objLen
        Loop
        Return New Byte() {}
    End Function

End Module
