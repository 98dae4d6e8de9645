' clsAFP, the MO:DCA structured field decoders: descriptors, positions, includes, index and text
' fields, bar code (BCOCA) fields, and the rule rectangle of the renderer.
Partial Class clsAFP

#Region "Descriptors"

    ''' <summary>The fixed start of a descriptor (PGD, MDD, PTD, CDD) at p: the X and Y unit bases,
    ''' the units per unit base on both axes (given as units per inch), then the X and Y sizes of
    ''' sizeBytes bytes each. False, nothing read, when the data up to e is shorter.</summary>
    Private Function AFP_GetDescriptorUnitsAndSize(ByRef fieldData() As Byte, ByVal p As Integer, ByVal e As Integer, ByVal sizeBytes As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer) As Boolean
        If e - p < 6 + 2 * sizeBytes Then Return False
        retDpiX = MODCA_PerInch(fieldData(p), ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retDpiY = MODCA_PerInch(fieldData(p + 1), ArrayB_GetBigEndian(fieldData, p + 4, 2, e))
        retSizeX = CInt(ArrayB_GetBigEndian(fieldData, p + 6, sizeBytes, e))
        retSizeY = CInt(ArrayB_GetBigEndian(fieldData, p + 6 + sizeBytes, sizeBytes, e))
        Return True
    End Function

    ''' <summary>Page Descriptor: page size in page units, units per inch, and the background
    ''' colour (Colour Specification X'4E': space code, 0 when none, and components).</summary>
    Public Function AFP_GetPGDinfo_Bytes(ByRef fieldData() As Byte, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retColorSpace As Byte, ByRef retComponents As List(Of Integer)) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        Dim cs As Integer = 0
        retColorSpace = 0
        If Not AFP_GetDescriptorUnitsAndSize(fieldData, p, e, 3, retDpiX, retDpiY, retSizeX, retSizeY) Then Return False
        If MODCA_GetColorSpec(fieldData, MODCA_TripletStart(fieldData, Math.Min(p + 15, e), e), e, cs, retComponents) Then retColorSpace = CByte(cs)
        Return True
    End Function

    ''' <summary>Object Area Descriptor: area size (X'4C'), units per inch (X'4B'), descriptor
    ''' position id (X'43') and background colour (X'4E').</summary>
    Public Function AFP_GetOBDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retDescriptorPos As Integer, Optional ByRef retColorSpace As Integer = -1, Optional ByRef retComponents As List(Of Integer) = Nothing) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl, cs As Integer
        retColorSpace = 0
        If e <= p Then Return False
        MODCA_GetAreaSize(fieldData, p, e, retSizeX, retSizeY)
        MODCA_GetMeasurementUnits(fieldData, p, e, retDpiX, retDpiY)
        If MODCA_FindTriplet(fieldData, p, e, &H43, tp, tl) AndAlso tl >= 3 Then retDescriptorPos = fieldData(tp + 2)
        If MODCA_GetColorSpec(fieldData, p, e, cs, retComponents) Then retColorSpace = cs
        Return MODCA_TripletChainOK(fieldData, p, e)
    End Function

    ''' <summary>Object Area Position: area origin and rotations, content origin and rotations,
    ''' and the reference coordinate system (0 page or overlay, 1 the including page).</summary>
    Public Function AFP_GetOBPinfo_Bytes(ByRef fieldData() As Byte, ByRef retAreaX As Integer, ByRef retAreaY As Integer, ByRef retAreaXrot As Integer, ByRef retAreaYrot As Integer, ByRef retContentX As Integer, ByRef retContentY As Integer, ByRef retContentXrot As Integer, ByRef retContentYrot As Integer, ByRef retRefCoordSystem As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 12 Then Return False
        retAreaX = CInt(ArrayB_GetBigEndian(fieldData, p + 2, 3, e, True))
        retAreaY = CInt(ArrayB_GetBigEndian(fieldData, p + 5, 3, e, True))
        retAreaXrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
        retAreaYrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 10, 2, e))
        If e - p < 23 Then Return False
        retContentX = CInt(ArrayB_GetBigEndian(fieldData, p + 13, 3, e, True))
        retContentY = CInt(ArrayB_GetBigEndian(fieldData, p + 16, 3, e, True))
        retContentXrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 19, 2, e))
        retContentYrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 21, 2, e))
        If e - p >= 24 Then retRefCoordSystem = fieldData(p + 23)
        Return True
    End Function

    ''' <summary>Medium Descriptor: units per inch, medium size, and the Medium Orientation
    ''' (X'68': 0 portrait, 1 landscape, 2 reverse portrait, 3 reverse landscape, 4 portrait 90,
    ''' 5 landscape 90; 0 when missing).</summary>
    Public Function AFP_GetMDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retOrientation As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl As Integer
        retOrientation = 0
        If Not AFP_GetDescriptorUnitsAndSize(fieldData, p, e, 3, retDpiX, retDpiY, retSizeX, retSizeY) Then Return False
        Dim t As Integer = MODCA_TripletStart(fieldData, Math.Min(p + 13, e), e)
        If MODCA_FindTriplet(fieldData, t, e, &H68, tp, tl) AndAlso tl >= 3 Then retOrientation = fieldData(tp + 2)
        Return True
    End Function

    ''' <summary>Presentation Text Descriptor (format 2, 3-byte extents): size and units per
    ''' inch.</summary>
    Public Function AFP_GetPTDinfo_Bytes(ByRef fieldData() As Byte, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        Return AFP_GetDescriptorUnitsAndSize(fieldData, p, e, 3, retDpiX, retDpiY, retSizeX, retSizeY)
    End Function

    ''' <summary>Presentation Text Descriptor format 1 (2-byte extents).</summary>
    Public Function AFP_GetPTD1info_Bytes(ByRef fieldData() As Byte, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        Return AFP_GetDescriptorUnitsAndSize(fieldData, p, e, 2, retDpiX, retDpiY, retSizeX, retSizeY)
    End Function

    ''' <summary>Container Data Descriptor: object size, units per inch, and the page of a
    ''' multi-page object (Object Offset X'5A') or its byte offset (X'2D'); -1 when none.</summary>
    Public Function AFP_GetCDDinfo_Bytes(ByRef fieldData() As Byte, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retOffset As Long) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retOffset = -1
        If Not AFP_GetDescriptorUnitsAndSize(fieldData, p, e, 3, retDpiX, retDpiY, retSizeX, retSizeY) Then Return False
        retOffset = MODCA_GetObjectOffset(fieldData, MODCA_TripletStart(fieldData, p + 12, e), e, False)
        Return True
    End Function

    ''' <summary>Object Container Data: the data bytes of this part of the object and their
    ''' count.</summary>
    Public Function AFP_GetOCDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retData() As Byte, ByRef retDataLen As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retDataLen = Math.Max(0, e - p)
        ReDim retData(Math.Max(0, retDataLen - 1))
        If retDataLen > 0 Then Array.Copy(fieldData, p, retData, 0, retDataLen)
        Return retDataLen > 0
    End Function

    ''' <summary>Graphics Data Descriptor: the window of the GOCA picture from its Set Window
    ''' instruction (X'F6'): units per inch and the left, right, bottom and top edges.</summary>
    Public Function AFP_GetGDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retLeft As Integer, ByRef retRight As Integer, ByRef retBottom As Integer, ByRef retTop As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Do While p + 1 < e
            Dim code As Integer = fieldData(p), ln As Integer = fieldData(p + 1)
            If code = &HF6 AndAlso ln >= 16 AndAlso p + 2 + 16 <= e Then
                Dim q As Integer = p + 2
                retDpiX = MODCA_PerInch(fieldData(q + 3), ArrayB_GetBigEndian(fieldData, q + 4, 2, e))
                retDpiY = MODCA_PerInch(fieldData(q + 3), ArrayB_GetBigEndian(fieldData, q + 6, 2, e))
                retLeft = CInt(ArrayB_GetBigEndian(fieldData, q + 10, 2, e, True))
                retRight = CInt(ArrayB_GetBigEndian(fieldData, q + 12, 2, e, True))
                retBottom = CInt(ArrayB_GetBigEndian(fieldData, q + 14, 2, e, True))
                If ln >= 18 Then retTop = CInt(ArrayB_GetBigEndian(fieldData, q + 16, 2, e, True))
                Return True
            End If
            p += 2 + ln
        Loop
        Return False
    End Function

#End Region

#Region "IM image and IOCA image fields"

    ''' <summary>IM Image Input Descriptor: the two values of its leading data (bytes 2-5), units
    ''' per inch, default cell size and the image colour (X'FF07' default when missing).</summary>
    Public Function AFP_GetIIDinfo_Bytes(ByRef fieldData() As Byte, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retCellSizeX As Integer, ByRef retCellSizeY As Integer, ByRef retColor As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retColor = &HFF07
        If e - p < 26 Then Return False
        retSizeX = CInt(ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retSizeY = CInt(ArrayB_GetBigEndian(fieldData, p + 4, 2, e))
        retDpiX = MODCA_PerInch(fieldData(p + 12), ArrayB_GetBigEndian(fieldData, p + 14, 2, e))
        retDpiY = MODCA_PerInch(fieldData(p + 13), ArrayB_GetBigEndian(fieldData, p + 16, 2, e))
        retCellSizeX = CInt(ArrayB_GetBigEndian(fieldData, p + 22, 2, e))
        retCellSizeY = CInt(ArrayB_GetBigEndian(fieldData, p + 24, 2, e))
        If e - p >= 30 Then retColor = CInt(ArrayB_GetBigEndian(fieldData, p + 28, 2, e))
        Return True
    End Function

    ''' <summary>IM Image Output Control: image origin and its X and Y rotations.</summary>
    Public Function AFP_GetIOCinfo_Bytes(ByRef fieldData() As Byte, ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retXrot As Integer, ByRef retYrot As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 10 Then Return False
        retXpos = CInt(ArrayB_GetBigEndian(fieldData, p, 3, e, True))
        retYpos = CInt(ArrayB_GetBigEndian(fieldData, p + 3, 3, e, True))
        retXrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 6, 2, e))
        retYrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
        Return True
    End Function

    ''' <summary>IM Image Cell Position: cell offset, cell size and fill size.</summary>
    Public Function AFP_GetICPinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retFillX As Integer, ByRef retFillY As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        If e - p < 8 Then Return False
        retXpos = CInt(ArrayB_GetBigEndian(fieldData, p, 2, e))
        retYpos = CInt(ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retSizeX = CInt(ArrayB_GetBigEndian(fieldData, p + 4, 2, e))
        retSizeY = CInt(ArrayB_GetBigEndian(fieldData, p + 6, 2, e))
        If e - p >= 12 Then
            retFillX = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
            retFillY = CInt(ArrayB_GetBigEndian(fieldData, p + 10, 2, e))
        End If
        Return True
    End Function

    ''' <summary>Image Data Descriptor (IOCA): size in pels, units per inch, the IOCA function set
    ''' (X'F7': 10, 11, 40, 42, 45...) and the bilevel image colour (Set Extended Bilevel Image
    ''' Colour X'F4', or Set Bilevel Image Colour X'F6' as a standard OCA colour).</summary>
    Public Function AFP_GetIDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retFunctionSet As Integer, ByRef retColorSpace As Byte, ByRef retComponents As List(Of Integer)) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retColorSpace = 0
        If retComponents Is Nothing Then retComponents = New List(Of Integer)
        retComponents.Clear()
        If e - p < 9 Then Return False
        retDpiX = MODCA_PerInch(fieldData(p), ArrayB_GetBigEndian(fieldData, p + 1, 2, e))
        retDpiY = MODCA_PerInch(fieldData(p), ArrayB_GetBigEndian(fieldData, p + 3, 2, e))
        retSizeX = CInt(ArrayB_GetBigEndian(fieldData, p + 5, 2, e))
        retSizeY = CInt(ArrayB_GetBigEndian(fieldData, p + 7, 2, e))
        Dim q As Integer = p + 9
        Do While q + 1 < e
            Dim code As Integer = fieldData(q), ln As Integer = fieldData(q + 1)
            If q + 2 + ln > e Then Exit Do
            Select Case code
                Case &HF7
                    If ln >= 2 Then retFunctionSet = fieldData(q + 3)
                Case &HF6
                    If ln >= 4 Then
                        retColorSpace = &H40
                        retComponents.Clear()
                        retComponents.Add(fieldData(q + 4))
                        retComponents.Add(fieldData(q + 5))
                    End If
                Case &HF4
                    ' Area, reserved, colour space, reserved (4), sizes (4), colour value.
                    If ln >= 11 Then
                        retColorSpace = fieldData(q + 4)
                        retComponents.Clear()
                        Dim v As Integer = q + 13
                        Dim n As Integer = If(retColorSpace = 4, 4, If(retColorSpace = &H40, 2, 3))
                        For i As Integer = 0 To n - 1
                            Dim nb As Integer = If(retColorSpace = &H40, 1, Math.Max(1, (fieldData(q + 9 + Math.Min(i, 3)) + 7) \ 8))
                            retComponents.Add(CInt(ArrayB_GetBigEndian(fieldData, v, nb, q + 2 + ln)))
                            v += nb
                        Next
                    End If
            End Select
            q += 2 + ln
        Loop
        Do While retComponents.Count < 4
            retComponents.Add(0)
        Loop
        Return True
    End Function

    ''' <summary>Image Picture Data: walks the IOCA self-defining fields of the field. Returns
    ''' the compression (Image Encoding X'95'), whether Begin Segment (X'70'), Begin Image
    ''' Content (X'91') and End Image Content (X'93') occur, size and units per inch (Image Size
    ''' X'94'), bits per image element (IDE Size X'96', or the sum of the IDE Structure X'9B'
    ''' sizes), the recording algorithm, the image data (X'FE92', all of it) and its length, and
    ''' whether image data occurs.</summary>
    Public Function AFP_GetIPDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retCompression As Byte, ByRef retBeginSegment As Boolean, ByRef retBeginImage As Boolean, ByRef retEndImage As Boolean, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retBitDepth As Integer, ByRef retRecording As Integer, ByRef retImageData() As Byte, ByRef retImageDataLen As Integer, ByRef retHasImageData As Boolean) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim dataLen As Integer = 0
        Dim data As New List(Of Byte)
        Dim ok As Boolean = True
        retBeginSegment = False : retBeginImage = False : retEndImage = False : retHasImageData = False
        retCompression = 0 : retSizeX = 0 : retSizeY = 0 : retDpiX = 0 : retDpiY = 0 : retBitDepth = 0 : retRecording = 0
        Do While p < e
            Dim code As Integer = fieldData(p), ln As Integer, q As Integer
            If code = &HFE Then
                If p + 4 > e Then ok = False : Exit Do
                code = &HFE00 Or fieldData(p + 1)
                ln = CInt(ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
                q = p + 4
            Else
                If p + 2 > e Then ok = False : Exit Do
                ln = fieldData(p + 1)
                q = p + 2
            End If
            Dim qEnd As Integer = Math.Min(q + ln, e)
            Select Case code
                Case &H70 : retBeginSegment = True
                Case &H91 : retBeginImage = True
                Case &H93 : retEndImage = True
                Case &H94
                    If ln >= 9 Then
                        retDpiX = MODCA_PerInch(fieldData(q), ArrayB_GetBigEndian(fieldData, q + 1, 2, qEnd))
                        retDpiY = MODCA_PerInch(fieldData(q), ArrayB_GetBigEndian(fieldData, q + 3, 2, qEnd))
                        retSizeX = CInt(ArrayB_GetBigEndian(fieldData, q + 5, 2, qEnd))
                        retSizeY = CInt(ArrayB_GetBigEndian(fieldData, q + 7, 2, qEnd))
                    End If
                Case &H95
                    If ln >= 2 Then
                        retCompression = fieldData(q)
                        retRecording = fieldData(q + 1)
                    End If
                Case &H96
                    If ln >= 1 Then retBitDepth = fieldData(q)
                Case &H9B
                    If ln >= 6 AndAlso retBitDepth = 0 Then
                        For i As Integer = q + 5 To qEnd - 1
                            retBitDepth += fieldData(i)
                        Next
                    End If
                Case &HFE92
                    retHasImageData = True
                    For i As Integer = q To qEnd - 1
                        data.Add(fieldData(i))
                    Next
                    dataLen += qEnd - q
            End Select
            If q + ln > e Then ok = False
            p = q + ln
        Loop
        retImageData = If(data.Count > 0, data.ToArray(), New Byte(0) {})
        retImageDataLen = dataLen
        Return ok
    End Function

#End Region

#Region "Page layout, copies and medium controls"

    ''' <summary>Page Position format 1: page origin on the medium.</summary>
    Public Function AFP_GetPGP1info_Bytes(ByRef fieldData() As Byte, ByRef retXpos As Integer, ByRef retYpos As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 6 Then Return False
        retXpos = CInt(ArrayB_GetBigEndian(fieldData, p, 3, e, True))
        retYpos = CInt(ArrayB_GetBigEndian(fieldData, p + 3, 3, e, True))
        Return True
    End Function

    ''' <summary>Page Position format 2: one entry per repeating group: origin, page rotation,
    ''' the page modification control id (groups of 12 bytes; 0 otherwise) and whether the page
    ''' goes on the back side of the sheet. retCount is the number of groups.</summary>
    Public Function AFP_GetPGPinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retX() As Integer, ByRef retY() As Integer, ByRef retRot() As Integer, ByRef retPMCid() As Integer, ByRef retBackSide() As Boolean, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim ok As Boolean = e - p >= 1
        retCount = 0
        ReDim retX(0), retY(0), retRot(0), retPMCid(0), retBackSide(0)
        p += 1
        Do While p < e
            Dim rgLen As Integer = fieldData(p)
            If rgLen < 10 OrElse p + rgLen > e Then ok = False : Exit Do
            ReDim Preserve retX(retCount), retY(retCount), retRot(retCount), retPMCid(retCount), retBackSide(retCount)
            retX(retCount) = CInt(ArrayB_GetBigEndian(fieldData, p + 1, 3, e, True))
            retY(retCount) = CInt(ArrayB_GetBigEndian(fieldData, p + 4, 3, e, True))
            retRot(retCount) = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 7, 2, e))
            retBackSide(retCount) = (fieldData(p + 9) And 1) = 1
            If rgLen >= 12 Then retPMCid(retCount) = fieldData(p + 10)
            retCount += 1
            p += rgLen
        Loop
        Return ok
    End Function

    ''' <summary>Medium Copy Count: the number of copies of all its repeating groups (each
    ''' from start number to stop number).</summary>
    Public Function AFP_GetMCCinfo_Bytes(ByRef fieldData() As Byte, ByRef retNumCopies As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retNumCopies = 0
        Do While p + 6 <= e
            Dim startNum As Long = ArrayB_GetBigEndian(fieldData, p, 2, e), stopNum As Long = ArrayB_GetBigEndian(fieldData, p + 2, 2, e)
            If stopNum >= startNum Then retNumCopies += CInt(stopNum - startNum + 1)
            p += 6
        Loop
        Return p = e AndAlso e > AFPfield_GetDataStart(fieldData)
    End Function

    ''' <summary>Medium Modification Control: its keyword pairs. Offset stacking (X'D1': jog),
    ''' duplex (X'F1': 0 simplex, 1 normal, 2 tumble), N-up (X'FC'), media source tray (X'E1'),
    ''' print quality (X'F8'), medium overlays (X'F4', listed in retOverlayIDs, counted in
    ''' retOverlayCount) and the suppression local id (X'B0', 0 when none).</summary>
    Public Function AFP_GetMMCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retJog As Boolean, ByRef retDuplex As Integer, ByRef retNup As Integer, ByRef retTray As Integer, ByRef retQuality As Integer, ByRef retOverlayIDs() As Integer, ByRef retOverlayCount As Integer, ByRef retSuppressionID As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retJog = False : retDuplex = 0 : retNup = 1 : retTray = 0 : retQuality = 0 : retOverlayCount = 0 : retSuppressionID = 0
        ReDim retOverlayIDs(0)
        If e - p < 2 Then Return False
        p += 2
        Do While p + 2 <= e
            Dim kw As Integer = fieldData(p), v As Integer = fieldData(p + 1)
            Select Case kw
                Case &HD1 : retJog = (v = 1)
                Case &HF1 : If v >= 1 AndAlso v <= 3 Then retDuplex = v - 1
                Case &HFC : retNup = v
                Case &HE1 : retTray = v
                Case &HF8 : retQuality = v
                Case &HB0 : retSuppressionID = v
                Case &HF4
                    ReDim Preserve retOverlayIDs(retOverlayCount)
                    retOverlayIDs(retOverlayCount) = v
                    retOverlayCount += 1
            End Select
            p += 2
        Loop
        Return p = e
    End Function

    ''' <summary>Page Modification Control: its id, the overlay it includes (Resource Object
    ''' Include X'6C': name and origin) and the units per inch (X'4B').</summary>
    Public Function AFP_GetPMCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retID As Integer, ByRef retObjName As String, ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl As Integer
        retObjName = ""
        If e - p < 2 Then Return False
        retID = fieldData(p)
        Dim t As Integer = MODCA_TripletStart(fieldData, p + 2, e)
        If MODCA_FindTriplet(fieldData, t, e, &H6C, tp, tl) AndAlso tl >= 17 Then
            retObjName = modDC.ArrayB_GetString(fieldData, tp + 3, Math.Min(8, e - tp - 3))
            retXpos = CInt(ArrayB_GetBigEndian(fieldData, tp + 11, 3, e, True))
            retYpos = CInt(ArrayB_GetBigEndian(fieldData, tp + 14, 3, e, True))
        End If
        MODCA_GetMeasurementUnits(fieldData, t, e, retDpiX, retDpiY)
        Return True
    End Function

    ''' <summary>Line Descriptor (page definition): inline and baseline position, inline and
    ''' baseline rotation in degrees (from the text orientation, X'002D' = 0/90).</summary>
    Public Function AFP_GetLNDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retInlinePos As Integer, ByRef retBaselinePos As Integer, ByRef retInlineRot As Integer, ByRef retBaselineRot As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        If e - p < 8 Then Return False
        retInlinePos = CInt(ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retBaselinePos = CInt(ArrayB_GetBigEndian(fieldData, p + 4, 2, e))
        retInlineRot = (CInt(fieldData(p + 6)) * 2) Mod 360
        retBaselineRot = (CInt(fieldData(p + 7)) * 2) Mod 360
        Return True
    End Function

    ''' <summary>Line Descriptor Count: the number of line descriptors.</summary>
    Public Function AFP_GetLNCinfo_Bytes(ByRef fieldData() As Byte, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retCount = 0
        If e - p < 2 Then Return False
        retCount = CInt(ArrayB_GetBigEndian(fieldData, p, 2, e))
        Return True
    End Function

#End Region

#Region "Includes, index and tag fields"

    ''' <summary>Include Object: name, object type code, area origin and rotations (rotations
    ''' X'FFFF' stay 65535, offsets X'FFFFFF' stay 16777215), area size (X'4C'), content origin,
    ''' units per inch (X'4B'), page index (X'5A', paginated) or byte offset (X'2D'), -1 when
    ''' none, object type identifier (X'10') as hex, and the object colour (X'4E') as &amp;HRRGGBB,
    ''' -1 when none.</summary>
    Public Function AFP_GetIOBinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retObjType As Integer, ByRef retAreaX As Integer, ByRef retAreaY As Integer, ByRef retAreaXrot As Integer, ByRef retAreaYrot As Integer, ByRef retSizeX As Integer, ByRef retSizeY As Integer, ByRef retContentX As Integer, ByRef retContentY As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retOffset As Long, ByRef retPaginated As Boolean, ByRef retTypeOID As String, ByRef retRGB As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl, cs As Integer
        Dim comps As List(Of Integer) = Nothing
        retOffset = -1 : retPaginated = False : retTypeOID = "" : retRGB = -1
        retSizeX = &HFFFFFF : retSizeY = &HFFFFFF
        retName = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        If e - p < 27 Then Return False
        retObjType = fieldData(p + 9)
        retAreaX = MODCA_Offset3(fieldData, p + 10, e)
        retAreaY = MODCA_Offset3(fieldData, p + 13, e)
        retAreaXrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 16, 2, e))
        retAreaYrot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 18, 2, e))
        retContentX = MODCA_Offset3(fieldData, p + 20, e)
        retContentY = MODCA_Offset3(fieldData, p + 23, e)
        Dim t As Integer = MODCA_TripletStart(fieldData, p + 27, e)
        Dim fqn As String = ""
        If MODCA_GetFQN(fieldData, t, e, &H1, fqn) Then retName = fqn
        MODCA_GetAreaSize(fieldData, t, e, retSizeX, retSizeY)
        MODCA_GetMeasurementUnits(fieldData, t, e, retDpiX, retDpiY)
        retOffset = MODCA_GetObjectOffset(fieldData, t, e, retPaginated)
        If MODCA_FindTriplet(fieldData, t, e, &H10, tp, tl) AndAlso tl >= 10 AndAlso fieldData(tp + 8) = 6 Then
            retTypeOID = MODCA_Hex(fieldData, tp + 8, Math.Min(2 + fieldData(tp + 9), 16), Math.Min(e, tp + tl))
        End If
        If MODCA_GetColorSpec(fieldData, t, e, cs, comps) Then
            Select Case cs
                Case 1 : retRGB = (comps(0) And 255) << 16 Or (comps(1) And 255) << 8 Or (comps(2) And 255)
                Case 4
                    Dim k As Double = 1 - (comps(3) And 255) / 255
                    retRGB = CInt((255 - (comps(0) And 255)) * k) << 16 Or CInt((255 - (comps(1) And 255)) * k) << 8 Or CInt((255 - (comps(2) And 255)) * k)
            End Select
        End If
        Return MODCA_TripletChainOK(fieldData, t, e)
    End Function

    ''' <summary>Include Page: page name, the document it is in (FQN X'83') and its page index or
    ''' byte offset in that document (X'5A' / X'2D', -1 when none).</summary>
    Public Function AFP_GetIPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retDocName As String, ByRef retOffset As Long) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim t As Integer = MODCA_TripletStart(fieldData, Math.Min(p + 8, Math.Max(p, e)), e)
        If Not MODCA_TripletChainOK(fieldData, t, e) Then t = MODCA_TripletStart(fieldData, Math.Min(p + 24, Math.Max(p, e)), e)
        retName = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        retDocName = ""
        MODCA_GetFQN(fieldData, t, e, &H1, retName)
        MODCA_GetFQN(fieldData, t, e, &H87, retName)
        MODCA_GetFQN(fieldData, t, e, &H83, retDocName)
        retOffset = MODCA_GetObjectOffset(fieldData, t, e, False)
        Return e - p >= 8
    End Function

    ''' <summary>Include Page Overlay: overlay name, origin and rotation.</summary>
    Public Function AFP_GetIPOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retRot As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retName = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        If e - p < 14 Then Return False
        retXpos = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 3, e, True))
        retYpos = CInt(ArrayB_GetBigEndian(fieldData, p + 11, 3, e, True))
        If e - p >= 16 Then retRot = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 14, 2, e))
        MODCA_GetFQN(fieldData, MODCA_TripletStart(fieldData, Math.Min(p + 16, e), e), e, &H1, retName)
        Return True
    End Function

    ''' <summary>Include Page Segment: segment name and origin.</summary>
    Public Function AFP_GetIPSinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String, ByRef retXpos As Integer, ByRef retYpos As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retName = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        If e - p < 14 Then Return False
        retXpos = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 3, e, True))
        retYpos = CInt(ArrayB_GetBigEndian(fieldData, p + 11, 3, e, True))
        MODCA_GetFQN(fieldData, MODCA_TripletStart(fieldData, p + 14, e), e, &H1, retName)
        Return True
    End Function

    ''' <summary>Index Element: its name (FQN X'CA'), the page (X'87') and page group (X'0D') it
    ''' points to, their byte offset (X'2D', -1 when none) and byte count (X'57'), the medium map
    ''' (X'8D') and the page number in it (X'56').</summary>
    Public Function AFP_GetIELinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retPageName As String, ByRef retPageGroupName As String, ByRef retByteOffset As Long, ByRef retByteCount As Integer, ByRef retMediumMap As String, ByRef retMMpageNum As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl As Integer
        retName = "" : retPageName = "" : retPageGroupName = "" : retMediumMap = ""
        retByteOffset = -1 : retByteCount = 0 : retMMpageNum = 0
        MODCA_GetFQN(fieldData, p, e, &HCA, retName)
        MODCA_GetFQN(fieldData, p, e, &H87, retPageName)
        MODCA_GetFQN(fieldData, p, e, &HD, retPageGroupName)
        MODCA_GetFQN(fieldData, p, e, &H8D, retMediumMap)
        If MODCA_FindTriplet(fieldData, p, e, &H2D, tp, tl) AndAlso tl >= 6 Then
            retByteOffset = ArrayB_GetBigEndian(fieldData, tp + 2, 4, e)
            If tl >= 10 Then retByteOffset += ArrayB_GetBigEndian(fieldData, tp + 6, 4, e) << 32
        End If
        If MODCA_FindTriplet(fieldData, p, e, &H57, tp, tl) AndAlso tl >= 6 Then retByteCount = CInt(Math.Min(ArrayB_GetBigEndian(fieldData, tp + 2, 4, e), Integer.MaxValue))
        If MODCA_FindTriplet(fieldData, p, e, &H56, tp, tl) AndAlso tl >= 6 Then retMMpageNum = CInt(ArrayB_GetBigEndian(fieldData, tp + 2, 4, e))
        Return e > p AndAlso MODCA_TripletChainOK(fieldData, p, e)
    End Function

    ''' <summary>Tag Logical Element: the process element name (FQN X'0C'), the attribute name
    ''' (X'0B') and value (Attribute Value X'36'), and page (X'87') and page group (X'0D')
    ''' names.</summary>
    Public Function AFP_GetTLEinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retItemName As String, ByRef retItemValue As String, ByRef retPageName As String, ByRef retPageGroupName As String) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim tp, tl As Integer
        retName = "" : retItemName = "" : retItemValue = "" : retPageName = "" : retPageGroupName = ""
        MODCA_GetFQN(fieldData, p, e, &HC, retName)
        MODCA_GetFQN(fieldData, p, e, &HB, retItemName)
        MODCA_GetFQN(fieldData, p, e, &H87, retPageName)
        MODCA_GetFQN(fieldData, p, e, &HD, retPageGroupName)
        If MODCA_FindTriplet(fieldData, p, e, &H36, tp, tl) Then retItemValue = modDC.ArrayB_GetString(fieldData, tp + 4, Math.Min(tl - 4, e - tp - 4))
        Return e > p AndAlso MODCA_TripletChainOK(fieldData, p, e)
    End Function

#End Region

#Region "No operation and presentation text"

    ''' <summary>No Operation: its data as characters, one a byte.</summary>
    Public Function AFP_GetNOPinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retText As String) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retText = modDC.ArrayB_GetString(fieldData, p, e - p)
        Return e >= p
    End Function

    ''' <summary>The text bytes of presentation text data: the data of every Transparent Data
    ''' control sequence (X'DA'/X'DB') and the code points outside control sequences, in order.
    ''' Control sequences start with X'2BD3' and run on, chained, while their function type is
    ''' odd. dataHasFieldHeader says the buffer is a whole field (as read from the file) rather
    ''' than its data only; maxTextBytes above 0 stops after that many bytes.</summary>
    Public Function AFP_GetPTXinfo_Text_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retText() As Byte, ByRef retTextLen As Integer, ByVal dataHasFieldHeader As Boolean, Optional ByVal maxTextBytes As Integer = -1) As Boolean
        Dim p As Integer, e As Integer
        If dataHasFieldHeader Then
            p = AFPfield_GetDataStart(fieldData)
            e = AFPfield_GetDataEnd(fieldData, fieldLength)
        Else
            p = 0
            e = If(fieldData Is Nothing, 0, fieldData.Length)
            If fieldLength >= 0 AndAlso fieldLength < e Then e = fieldLength
        End If
        Dim txt As New List(Of Byte)
        Dim chained As Boolean = False
        Dim ok As Boolean = True
        Do While p < e
            If Not chained Then
                If p + 1 < e AndAlso fieldData(p) = &H2B AndAlso fieldData(p + 1) = &HD3 Then
                    p += 2
                Else
                    txt.Add(fieldData(p))
                    p += 1
                    Continue Do
                End If
            End If
            If p + 1 >= e Then ok = False : Exit Do
            Dim csLen As Integer = fieldData(p), csType As Integer = fieldData(p + 1)
            If csLen < 2 Then ok = False : Exit Do
            If csType = &HDA OrElse csType = &HDB Then
                For i As Integer = p + 2 To Math.Min(p + csLen, e) - 1
                    txt.Add(fieldData(i))
                Next
            End If
            If p + csLen > e Then ok = False
            chained = (csType And 1) = 1
            p += csLen
        Loop
        If maxTextBytes > 0 AndAlso txt.Count > maxTextBytes Then txt.RemoveRange(maxTextBytes, txt.Count - maxTextBytes)
        retTextLen = txt.Count
        retText = If(txt.Count > 0, txt.ToArray(), New Byte(0) {})
        Return ok
    End Function

    ''' <summary>The text of presentation text data as a string, one character a byte.</summary>
    Public Function AFP_GetPTXinfo_Text_String(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retText As String, ByVal dataHasFieldHeader As Boolean) As Boolean
        Dim b() As Byte = Nothing, n As Integer
        AFP_GetPTXinfo_Text_String = AFP_GetPTXinfo_Text_Bytes(fieldData, fieldLength, b, n, dataHasFieldHeader, -1)
        retText = modDC.ArrayB_GetString(b, 0, n)
    End Function

    ''' <summary>The rectangle of a rule (underline) drawn from (posX, posY) for ilLength along
    ''' the inline direction and blLength along the baseline direction, in device space (y down;
    ''' 0 degrees is +x, 90 is +y). Returns one corner in retX1/retY1 and the opposite corner in
    ''' retX2/retY2, as hDC_DrawRect takes them.</summary>
    Public Sub AFP_GetDIRrect(ByVal posX As Double, ByVal posY As Double, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal rotationIL As Integer, ByVal rotationBL As Integer, ByVal ilLength As Double, ByVal blLength As Double, ByRef retX1 As Integer, ByRef retY1 As Integer, ByRef retX2 As Integer, ByRef retY2 As Integer)
        Dim ilX As Integer = MODCA_DirX(rotationIL), ilY As Integer = MODCA_DirX(rotationIL + 270)
        Dim blX As Integer = MODCA_DirX(rotationBL), blY As Integer = MODCA_DirX(rotationBL + 270)
        retX1 = CInt(posX)
        retY1 = CInt(posY)
        retX2 = CInt(posX + ilX * ilLength + blX * blLength)
        retY2 = CInt(posY + ilY * ilLength + blY * blLength)
    End Sub

    ''' <summary>x of the unit vector of a right-angle direction (0 -> 1, 90 -> 0, 180 -> -1,
    ''' 270 -> 0); (rotation + 270) gives its y.</summary>
    Private Function MODCA_DirX(ByVal degrees As Integer) As Integer
        Select Case ((degrees Mod 360) + 360) Mod 360
            Case 0 : Return 1
            Case 180 : Return -1
            Case Else : Return 0
        End Select
    End Function

#End Region

#Region "Bar code fields (BCOCA)"

    ''' <summary>Bar Code Data Descriptor: units per inch, presentation space size, bar code type,
    ''' modifier, HRI font local id, colour, module width in inches (X'FF', default, stays 255),
    ''' element height in inches (X'FFFF' stays 65535), height multiplier (X'FF' gives 65535) and
    ''' wide-to-narrow ratio (X'FFFF' stays 65535).</summary>
    Public Function AFP_GetBDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retType As Integer, ByRef retModifier As Integer, ByRef retFontID As Integer, ByRef retColor As Integer, ByRef retModuleWidth As Double, ByRef retElementHeight As Double, ByRef retHeightMultiplier As Integer, ByRef retWideToNarrow As Double) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        If e - p < 17 Then Return False
        retDpiX = MODCA_PerInch(fieldData(p), ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retDpiY = MODCA_PerInch(fieldData(p), ArrayB_GetBigEndian(fieldData, p + 4, 2, e))
        retWidth = CInt(ArrayB_GetBigEndian(fieldData, p + 6, 2, e))
        retHeight = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
        retType = fieldData(p + 12)
        retModifier = fieldData(p + 13)
        retFontID = fieldData(p + 14)
        retColor = CInt(ArrayB_GetBigEndian(fieldData, p + 15, 2, e))
        If e - p < 23 Then Return False
        retModuleWidth = If(fieldData(p + 17) = &HFF, 255, fieldData(p + 17) / 1000)
        Dim eh As Long = ArrayB_GetBigEndian(fieldData, p + 18, 2, e)
        retElementHeight = If(eh = &HFFFF OrElse retDpiY <= 0, 65535, eh / retDpiY)
        retHeightMultiplier = If(fieldData(p + 20) = &HFF, 65535, CInt(fieldData(p + 20)))
        retWideToNarrow = If(ArrayB_GetBigEndian(fieldData, p + 21, 2, e) = &HFFFF, 65535, fieldData(p + 21) + fieldData(p + 22) / 100)
        Return True
    End Function

    ''' <summary>Bar Code Data: the HRI flags (bit 0 HRI presented, bits 1-2 its place: 10 above,
    ''' 01 below; bit 3 the Code 39 start/stop asterisk), the symbol origin and the data to encode
    ''' (exactly retDataLen bytes). For the two-dimensional types (28 Data Matrix, 29 MaxiCode,
    ''' 30 PDF417, 32 QR Code) the special-function parameters that come first are
    ''' skipped.</summary>
    Public Function AFP_GetBDAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal barcodeType As Integer, ByRef retHRIpresent As Boolean, ByRef retHRIabove As Boolean, ByRef retHRIbelow As Boolean, ByRef retCode39Asterisk As Boolean, ByRef retXoffset As Integer, ByRef retYoffset As Integer, ByRef retData() As Byte, ByRef retDataLen As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retDataLen = 0
        ReDim retData(0)
        If e - p < 5 Then Return False
        Dim flags As Integer = fieldData(p)
        retHRIpresent = (flags And &H80) <> 0
        retHRIabove = (flags And &H60) = &H40
        retHRIbelow = (flags And &H60) = &H20
        retCode39Asterisk = (flags And &H10) <> 0
        retXoffset = CInt(ArrayB_GetBigEndian(fieldData, p + 1, 2, e))
        retYoffset = CInt(ArrayB_GetBigEndian(fieldData, p + 3, 2, e))
        Dim dStart As Integer = MODCA_BDAdataStart(fieldData, p, e, barcodeType)
        If dStart > e Then Return False
        retDataLen = e - dStart
        If retDataLen > 0 Then
            ReDim retData(retDataLen - 1)
            Array.Copy(fieldData, dStart, retData, 0, retDataLen)
        End If
        Return True
    End Function

    ''' <summary>Where the data to encode starts in a Bar Code Data field of this type.</summary>
    Private Function MODCA_BDAdataStart(ByRef d() As Byte, ByVal p As Integer, ByVal e As Integer, ByVal barcodeType As Integer) As Integer
        Select Case barcodeType
            Case 28 : Return p + 15
            Case 29 : Return p + 10
            Case 30
                ' Macro PDF417 control block length (2 bytes) and the block precede the data.
                Return p + 11 + CInt(ArrayB_GetBigEndian(d, p + 9, 2, e))
            Case 32 : Return p + 14
            Case Else : Return p + 5
        End Select
    End Function

    ''' <summary>The Data Matrix special-function parameters of a Bar Code Data field: the data is
    ''' EBCDIC (to be translated), escape sequences are ignored, the symbol size asked for (width
    ''' the row size, height the number of rows; 0 lets the printer choose), structured append
    ''' (total symbols, sequence number, file id high and low byte), FNC1 for UCC/EAN and for
    ''' industry, reader programming, the header/trailer macro (5 or 6, 0 none) and where the data
    ''' to encode starts in the field.</summary>
    Public Function AFP_GetBDAinfo_SpecialFunctions_DataMatrix(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retIsEBCDIC As Boolean, ByRef retIgnoreEscapes As Boolean, ByRef retSymbolSize As Size, ByRef retTotalSymbols As Integer, ByRef retSequenceNum As Integer, ByRef retFileIDhigh As Integer, ByRef retFileIDlow As Integer, ByRef retFNC1ucc As Boolean, ByRef retFNC1industry As Boolean, ByRef retReaderProgramming As Boolean, ByRef retMacro As Integer, ByRef retDataStart As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retSymbolSize = New Size(0, 0)
        retDataStart = Math.Min(p + 15, e)
        If e - p < 15 Then Return False
        Dim ctl As Integer = fieldData(p + 5)
        retIsEBCDIC = (ctl And &H80) <> 0
        retIgnoreEscapes = (ctl And &H40) <> 0
        retSymbolSize = New Size(CInt(ArrayB_GetBigEndian(fieldData, p + 6, 2, e)), CInt(ArrayB_GetBigEndian(fieldData, p + 8, 2, e)))
        retSequenceNum = fieldData(p + 10)
        retTotalSymbols = fieldData(p + 11)
        retFileIDhigh = fieldData(p + 12)
        retFileIDlow = fieldData(p + 13)
        Dim sf As Integer = fieldData(p + 14)
        retFNC1ucc = (sf And &H80) <> 0
        retFNC1industry = (sf And &H40) <> 0
        retReaderProgramming = (sf And &H20) <> 0
        Select Case sf And &H18
            Case &H8 : retMacro = 5
            Case &H10 : retMacro = 6
            Case Else : retMacro = 0
        End Select
        Return True
    End Function

#End Region

End Class
