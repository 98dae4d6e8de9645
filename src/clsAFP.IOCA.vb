Option Strict Off
Option Explicit On

' clsAFP: the IOCA self-defining field decoders (Image Object Content Architecture).
' Each decoder takes the image data and the position of one self-defining field as found by
' AFPfield_ReadIOCAcommand_Bytes. A field is either a 1-byte code, a 1-byte length and the
' parameters, or (extended codes) X'FE', a code byte, a 2-byte length and the parameters.
' Parameters missing from a short field give back 0.
Partial Class clsAFP

#Region "IOCA: helpers"

    ' Reads the field at iocaPos, for the decoders and for AFPfield_ReadIOCAcommand_Bytes alike:
    ' gives back the number of its parameter bytes at hand, with paramPos the first of them,
    ' declaredCount the number the field declares, iocaCode its code (for X'FE' fields the second
    ' code byte) and iocaLength the bytes of the whole field (to the end of the data where its
    ' length lies beyond it).
    Private Function IOCA_GetCommandParameters(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef paramPos As Integer,
                                               Optional ByRef declaredCount As Integer = 0, Optional ByRef iocaCode As Integer = 0,
                                               Optional ByRef iocaLength As Integer = 0) As Integer
        paramPos = iocaPos
        declaredCount = 0
        iocaCode = 0
        iocaLength = 1
        If iocaData Is Nothing OrElse iocaPos < 0 OrElse iocaPos >= iocaData.Length Then Return 0
        iocaCode = iocaData(iocaPos)
        If iocaCode = &HFE Then
            paramPos = iocaPos + 4
            If iocaPos + 1 < iocaData.Length Then iocaCode = iocaData(iocaPos + 1)
            declaredCount = ArrayB_GetBigEndian(iocaData, iocaPos + 2, 2)
        Else
            paramPos = iocaPos + 2
            If iocaPos + 1 < iocaData.Length Then declaredCount = iocaData(iocaPos + 1)
        End If
        If paramPos > iocaData.Length Then
            paramPos = iocaData.Length
            iocaLength = paramPos - iocaPos
            Return 0
        End If
        iocaLength = paramPos - iocaPos + declaredCount
        Return PTOCAdec_ClipCount(iocaData, paramPos, declaredCount)
    End Function

#End Region

#Region "IOCA: segment, image content and parameters"

    ''' <summary>Begin Segment (X'70'): the segment name (4 bytes, shown in hexadecimal).</summary>
    Public Sub IOCA_GetBEGINSEGMENTinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByVal iocaCmdLen As Integer, ByRef retInfo As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        Dim nameHex As String = ""
        Dim byteIdx As Integer
        For byteIdx = 0 To paramCount - 1
            nameHex = nameHex & Right("0" & Hex(iocaData(paramPos + byteIdx)), 2)
        Next byteIdx
        If nameHex = "" Then
            retInfo = "Name=(none)"
        Else
            retInfo = "Name=X'" & nameHex & "'"
        End If
    End Sub

    ''' <summary>
    ''' Image Size Parameter (X'94'): HSIZE and VSIZE in image points, and HRESOL and VRESOL in
    ''' image points per UNITBASE (X'00': 10 inches, X'01': 10 centimetres).
    ''' </summary>
    Public Sub IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer,
                                                    ByRef retResolutionX As Integer, ByRef retResolutionY As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retResolutionX = ArrayB_GetBigEndian(iocaData, paramPos + 1, 2, paramPos + paramCount)
        retResolutionY = ArrayB_GetBigEndian(iocaData, paramPos + 3, 2, paramPos + paramCount)
        retWidth = ArrayB_GetBigEndian(iocaData, paramPos + 5, 2, paramPos + paramCount)
        retHeight = ArrayB_GetBigEndian(iocaData, paramPos + 7, 2, paramPos + paramCount)
    End Sub

    ''' <summary>
    ''' Image Encoding Parameter (X'95'): COMPRID (the compression), RECID (X'01' RIDIC, X'03'
    ''' bottom-to-top, X'04' unpadded RIDIC) and BITORDR (optional, X'01' = bits right to left).
    ''' </summary>
    Public Sub IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retCompression As Byte,
                                                        ByRef retBottomToTop As Boolean, ByRef retBitsRightToLeft As Boolean, ByRef retRIDIC As Boolean)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retCompression = CByte(ArrayB_GetBigEndian(iocaData, paramPos, 1, paramPos + paramCount))
        Dim recordingId As Integer = ArrayB_GetBigEndian(iocaData, paramPos + 1, 1, paramPos + paramCount)
        retRIDIC = (recordingId = &H1 OrElse recordingId = &H4)
        retBottomToTop = (recordingId = &H3)
        retBitsRightToLeft = (ArrayB_GetBigEndian(iocaData, paramPos + 2, 1, paramPos + paramCount) = &H1)
    End Sub

    ''' <summary>IDE Size Parameter (X'96'): bits per image data element. The Image LUT-ID
    ''' Parameter holds the same 1-byte parameter and is read by it.</summary>
    Public Sub IOCA_GetIDESIZEPARAMETERinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retIDEsize As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retIDEsize = ArrayB_GetBigEndian(iocaData, paramPos, 1, paramPos + paramCount)
    End Sub

    ''' <summary>Image LUT-ID Parameter (X'97'): the look-up table identifier.</summary>
    Public Sub IOCA_GetIMAGELUTIDPARAMETERinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retLUTID As Integer)
        IOCA_GetIDESIZEPARAMETERinfo_Bytes(iocaData, iocaPos, retLUTID)
    End Sub

    ''' <summary>Band Image Parameter (X'98'): the number of bands and the bits of each band.</summary>
    Public Sub IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retBandCount As Integer, ByRef retBandBits() As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        Dim bandIdx As Integer
        retBandCount = Math.Min(ArrayB_GetBigEndian(iocaData, paramPos, 1, paramPos + paramCount), Math.Max(0, paramCount - 1))
        ReDim retBandBits(Math.Max(0, retBandCount - 1))
        For bandIdx = 0 To retBandCount - 1
            retBandBits(bandIdx) = iocaData(paramPos + 1 + bandIdx)
        Next bandIdx
    End Sub

    ''' <summary>
    ''' IDE Structure Parameter (X'9B'): FLAGS bit 0 (B'0' additive), bit 1 (grey coding), FORMAT
    ''' (the colour model) and the bits of up to four components.
    ''' </summary>
    Public Sub IOCA_GetIDESTRUCTUREinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retAdditive As Boolean, ByRef retGreyCoding As Boolean,
                                              ByRef retColorModel As Byte, ByRef retSize1 As Integer, ByRef retSize2 As Integer, ByRef retSize3 As Integer, ByRef retSize4 As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        Dim ideFlags As Integer = ArrayB_GetBigEndian(iocaData, paramPos, 1, paramPos + paramCount)
        retAdditive = (ideFlags And &H80) = 0
        retGreyCoding = (ideFlags And &H40) <> 0
        retColorModel = CByte(ArrayB_GetBigEndian(iocaData, paramPos + 1, 1, paramPos + paramCount))
        retSize1 = ArrayB_GetBigEndian(iocaData, paramPos + 5, 1, paramPos + paramCount)
        retSize2 = ArrayB_GetBigEndian(iocaData, paramPos + 6, 1, paramPos + paramCount)
        retSize3 = ArrayB_GetBigEndian(iocaData, paramPos + 7, 1, paramPos + paramCount)
        retSize4 = ArrayB_GetBigEndian(iocaData, paramPos + 8, 1, paramPos + paramCount)
    End Sub

    ''' <summary>Tile Position (X'B5'): the tile's offsets in the image.</summary>
    Public Sub IOCA_GetTILEPOSITIONinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retOffsetX As Integer, ByRef retOffsetY As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retOffsetX = ArrayB_GetBigEndian(iocaData, paramPos, 4, paramPos + paramCount, True)
        retOffsetY = ArrayB_GetBigEndian(iocaData, paramPos + 4, 4, paramPos + paramCount, True)
    End Sub

    ''' <summary>Tile Size (X'B6'): the tile's width and height and RELRES (1 when absent).</summary>
    Public Sub IOCA_GetTILESIZEinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByVal iocaCmdLen As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retRelativeRes As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retWidth = ArrayB_GetBigEndian(iocaData, paramPos, 4, paramPos + paramCount, True)
        retHeight = ArrayB_GetBigEndian(iocaData, paramPos + 4, 4, paramPos + paramCount, True)
        retRelativeRes = ArrayB_GetBigEndian(iocaData, paramPos + 8, 1, paramPos + paramCount, False, 1)
    End Sub

    ''' <summary>Set Bilevel Image Color (X'F6'): the named colour and its name.</summary>
    Public Sub IOCA_GetSETBILEVELIMAGECOLORinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retColor As Integer, ByRef retInfo As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retColor = ArrayB_GetBigEndian(iocaData, paramPos + 2, 2, paramPos + paramCount)
        retInfo = AFP_ColorCode2ColorName(retColor)
    End Sub

    ''' <summary>Function Set Identification (X'F7'): the function set (e.g. 10 for FS10, 11 for FS11).</summary>
    Public Sub IOCA_GetFUNCTIONSETIDinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retFunctionSet As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos)
        retFunctionSet = ArrayB_GetBigEndian(iocaData, paramPos + 1, 1, paramPos + paramCount)
    End Sub

#End Region

#Region "IOCA: image data"

    ''' <summary>
    ''' Image Data (X'FE92'): the image data at hand in this field, the length the command
    ''' declares and the number of its bytes that lie in this field (the rest continues in the
    ''' next field).
    ''' </summary>
    Public Sub IOCA_GetIMAGEDATAinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaFieldLen As Integer, ByVal iocaPos As Integer, ByRef retImageBytes() As Byte,
                                           ByRef retDataLength As Integer, ByRef retDataInField As Integer)
        Dim paramPos As Integer
        Dim presentCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos, retDataLength)
        If iocaFieldLen > 0 AndAlso presentCount > iocaFieldLen - paramPos Then presentCount = Math.Max(0, iocaFieldLen - paramPos)
        retDataInField = presentCount
        retImageBytes = PTOCAdec_CopyBytes(iocaData, paramPos, presentCount)
    End Sub

    ''' <summary>
    ''' Band Image Data (X'FE9C'): BANDNUM, then (after 2 reserved bytes) the band's data: the data
    ''' at hand, the length declared for the data and the number of data bytes in this field.
    ''' </summary>
    Public Sub IOCA_GetBANDIMAGEDATAinfo_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer, ByRef retBandNumber As Integer, ByRef retImageBytes() As Byte,
                                               ByRef retDataLength As Integer, ByRef retDataInField As Integer)
        Dim paramPos As Integer
        Dim declaredLen As Integer
        Dim presentCount As Integer = IOCA_GetCommandParameters(iocaData, iocaPos, paramPos, declaredLen)
        retBandNumber = ArrayB_GetBigEndian(iocaData, paramPos, 1, paramPos + presentCount)
        retDataLength = Math.Max(0, declaredLen - 3)
        retDataInField = Math.Max(0, presentCount - 3)
        retImageBytes = PTOCAdec_CopyBytes(iocaData, paramPos + Math.Min(3, presentCount), retDataInField)
    End Sub

    ''' <summary>
    ''' Reads the size and resolution (dots per inch) from image data that carry their own header:
    ''' a JPEG stream (SOF marker for the size, JFIF APP0 for the density). Gives back zeros where
    ''' the data have no such header or value.
    ''' </summary>
    Public Sub IOCA_GetImageSizeFromIPDimageData(ByRef imageBytes() As Byte, ByRef retWidth As Integer, ByRef retHeight As Integer,
                                                 ByRef retDPIx As Integer, ByRef retDPIy As Integer)
        retWidth = 0 : retHeight = 0 : retDPIx = 0 : retDPIy = 0
        If imageBytes Is Nothing OrElse imageBytes.Length < 4 Then Exit Sub
        If imageBytes(0) <> &HFF OrElse imageBytes(1) <> &HD8 Then Exit Sub
        Dim dataLen As Integer = imageBytes.Length
        Dim markerPos As Integer = 2
        Do While markerPos + 3 < dataLen
            If imageBytes(markerPos) <> &HFF Then Exit Do
            Dim markerCode As Integer = imageBytes(markerPos + 1)
            If markerCode = &HFF Then markerPos = markerPos + 1 : Continue Do
            If markerCode = &HD9 OrElse markerCode = &HDA Then Exit Do
            Dim segLen As Integer = ArrayB_GetBigEndian(imageBytes, markerPos + 2, 2)
            Dim segPos As Integer = markerPos + 4
            Dim segCount As Integer = PTOCAdec_ClipCount(imageBytes, segPos, segLen - 2)
            If markerCode = &HE0 AndAlso segCount >= 12 AndAlso imageBytes(segPos) = &H4A AndAlso imageBytes(segPos + 1) = &H46 AndAlso imageBytes(segPos + 2) = &H49 AndAlso imageBytes(segPos + 3) = &H46 Then
                Dim densityUnit As Integer = imageBytes(segPos + 7)
                Dim densityX As Integer = ArrayB_GetBigEndian(imageBytes, segPos + 8, 2, segPos + segCount)
                Dim densityY As Integer = ArrayB_GetBigEndian(imageBytes, segPos + 10, 2, segPos + segCount)
                If densityUnit = 1 Then
                    retDPIx = densityX : retDPIy = densityY
                ElseIf densityUnit = 2 Then
                    retDPIx = CInt(densityX * 2.54) : retDPIy = CInt(densityY * 2.54)
                End If
            ElseIf markerCode >= &HC0 AndAlso markerCode <= &HCF AndAlso markerCode <> &HC4 AndAlso markerCode <> &HC8 AndAlso markerCode <> &HCC Then
                retHeight = ArrayB_GetBigEndian(imageBytes, segPos + 1, 2, segPos + segCount)
                retWidth = ArrayB_GetBigEndian(imageBytes, segPos + 3, 2, segPos + segCount)
                Exit Do
            End If
            If segLen < 2 Then Exit Do
            markerPos = markerPos + 2 + segLen
        Loop
    End Sub

#End Region

End Class
