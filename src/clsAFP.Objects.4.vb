' clsAFP: image objects, as the renderer draws them (AFP2DC_DrawBIM, _v2, _v3 and
' AFP2DC_DrawBII): the IOCA image of a BIM (its Image Picture Data fields joined and read segment
' by segment), its tiles, bands and transparency mask, and the extents of an IM image (BII).
Partial Class clsAFP

#Region "IOCA image content"

    ''' <summary>The image content of an IOCA image, one of its tiles or a transparency mask: the
    ''' parameters it gives (-1 where it gives none) and its image data.</summary>
    Private Class AFPobj_IocaPart
        Public HSize As Integer = -1, VSize As Integer = -1   'Image Size Parameter (X'94')
        Public HRes As Integer, VRes As Integer              'its resolution, per inch
        Public Compression As Integer = -1                  'Image Encoding Parameter (X'95')
        Public RecordingAlg As Integer = -1
        Public BitOrder As Integer = -1
        Public IDESize As Integer = -1                      'IDE Size Parameter (X'96')
        Public BandBits As Integer() = Nothing              'Band Image Parameter (X'98')
        Public ColorModel As Integer = -1                   'IDE Structure Parameter (X'9B')
        Public TileX As Integer, TileY As Integer           'Tile Position (X'B5')
        Public TileW As Integer, TileH As Integer           'Tile Size (X'B6')
        Public Data As New List(Of Byte())                  'Image Data (X'FE92') segments
        Public BandData As New Dictionary(Of Integer, List(Of Byte()))  'Band Image Data (X'FE9C') by band
        Public Mask As AFPobj_IocaPart = Nothing            'Begin/End Transparency Mask (X'8E'/X'8F')
        Public Tiles As New List(Of AFPobj_IocaPart)        'Begin/End Tile (X'8C'/X'8D')
        Public Parent As AFPobj_IocaPart = Nothing
    End Class

    ' The image read last: the renderer asks for its tiles and bands one call at a time.
    Private AFPobj_IocaKey As String = ""
    Private AFPobj_IocaImage As AFPobj_IocaPart
    Private AFPobj_IocaFieldBytes As List(Of Byte())

    ''' <summary>Reads the image object at afpFileOffset (BIM, or its BRS): its fields and its IOCA
    ''' image content. The image read last is kept and used again while its fields are the same.</summary>
    Private Function AFPobj_ReadIOCA(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByVal openFileNumber As Long, ByRef retFields As List(Of AFPobj_FieldRef), ByRef retFieldBytes As List(Of Byte()), ByRef retNext As Long) As AFPobj_IocaPart
        Dim fNum As Long
        Dim ioca As New List(Of Byte)
        retFields = New List(Of AFPobj_FieldRef)
        retFieldBytes = New List(Of Byte())
        retNext = afpFileOffset
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return New AFPobj_IocaPart
        Try
            AFPobj_ReadObject(fNum, afpFileOffset, retFields, retNext)
            Dim key As New System.Text.StringBuilder(If(openFileNumber < 1, AFPobj_FileKey(afpFileName), afpFileName & "|" & openFileNumber))
            For Each fr As AFPobj_FieldRef In retFields
                key.Append("|").Append(fr.Offset).Append(":").Append(Hex(fr.FieldType)).Append(":").Append(fr.Length)
            Next
            If key.ToString = AFPobj_IocaKey Then
                retFieldBytes = AFPobj_IocaFieldBytes
                Return AFPobj_IocaImage
            End If
            For Each fr As AFPobj_FieldRef In retFields
                If fr.FieldType = &HD3EEFB Then 'IPD
                    ioca.AddRange(AFPobj_FieldData(fNum, fr))
                    retFieldBytes.Add(Nothing)
                Else
                    retFieldBytes.Add(AFPobj_FieldBytes(fNum, fr))
                End If
            Next
            AFPobj_IocaImage = AFPobj_ParseIOCA(ioca.ToArray)
            AFPobj_IocaFieldBytes = retFieldBytes
            AFPobj_IocaKey = key.ToString
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        Return AFPobj_IocaImage
    End Function

    Private Function AFPobj_IocaPerInch(ByVal unitBase As Integer, ByVal units As Integer) As Integer
        If unitBase > 1 Then Return 0 'relative units: no resolution
        Return MODCA_PerInch(unitBase, units)
    End Function

    ''' <summary>Reads the IOCA self-defining fields: one-byte codes with a one-byte length, or
    ''' X'FE' and a code with a two-byte length.</summary>
    Private Function AFPobj_ParseIOCA(ByRef d() As Byte) As AFPobj_IocaPart
        Dim image As New AFPobj_IocaPart
        Dim curr As AFPobj_IocaPart = image
        Dim pos As Integer = 0
        Do While pos + 1 < d.Length
            Dim code As Integer, ln As Integer, s As Integer
            If d(pos) = &HFE Then
                If pos + 3 >= d.Length Then Exit Do
                code = &HFE00 Or d(pos + 1)
                ln = CInt(ArrayB_GetBigEndian(d, pos + 2, 2))
                s = pos + 4
            Else
                code = d(pos)
                ln = d(pos + 1)
                s = pos + 2
            End If
            If s > d.Length Then Exit Do
            If s + ln > d.Length Then ln = d.Length - s
            Select Case code
                Case &H94 'Image Size
                    If ln >= 9 Then
                        curr.HRes = AFPobj_IocaPerInch(d(s), CInt(ArrayB_GetBigEndian(d, s + 1, 2)))
                        curr.VRes = AFPobj_IocaPerInch(d(s), CInt(ArrayB_GetBigEndian(d, s + 3, 2)))
                        curr.HSize = CInt(ArrayB_GetBigEndian(d, s + 5, 2))
                        curr.VSize = CInt(ArrayB_GetBigEndian(d, s + 7, 2))
                    End If
                Case &H95 'Image Encoding
                    If ln >= 1 Then curr.Compression = d(s)
                    If ln >= 2 Then curr.RecordingAlg = d(s + 1)
                    If ln >= 3 Then curr.BitOrder = d(s + 2)
                Case &H96 'IDE Size
                    If ln >= 1 Then curr.IDESize = d(s)
                Case &H98 'Band Image
                    If ln >= 1 Then
                        ReDim curr.BandBits(Math.Max(Math.Min(d(s), ln - 1), 1) - 1)
                        For b As Integer = 0 To Math.Min(d(s), ln - 1) - 1
                            curr.BandBits(b) = d(s + 1 + b)
                        Next
                    End If
                Case &H9B 'IDE Structure
                    If ln >= 2 Then curr.ColorModel = d(s + 1)
                Case &H8C 'Begin Tile
                    Dim tile As New AFPobj_IocaPart
                    tile.Parent = curr
                    curr.Tiles.Add(tile)
                    curr = tile
                Case &H8E 'Begin Transparency Mask
                    Dim mask As New AFPobj_IocaPart
                    mask.Parent = curr
                    curr.Mask = mask
                    curr = mask
                Case &H8D, &H8F 'End Tile, End Transparency Mask
                    If curr.Parent IsNot Nothing Then curr = curr.Parent
                Case &HB5 'Tile Position
                    If ln >= 8 Then curr.TileX = CInt(ArrayB_GetBigEndian(d, s, 4)) : curr.TileY = CInt(ArrayB_GetBigEndian(d, s + 4, 4))
                Case &HB6 'Tile Size
                    If ln >= 8 Then curr.TileW = CInt(ArrayB_GetBigEndian(d, s, 4)) : curr.TileH = CInt(ArrayB_GetBigEndian(d, s + 4, 4))
                Case &HFE92 'Image Data
                    Dim seg(ln - 1) As Byte
                    Array.Copy(d, s, seg, 0, ln)
                    curr.Data.Add(seg)
                Case &HFE9C 'Band Image Data: band number, 2 reserved bytes, data
                    If ln >= 3 Then
                        Dim seg(ln - 4) As Byte
                        Array.Copy(d, s + 3, seg, 0, ln - 3)
                        If Not curr.BandData.ContainsKey(d(s)) Then curr.BandData(d(s)) = New List(Of Byte())
                        curr.BandData(d(s)).Add(seg)
                    End If
            End Select
            pos = s + ln
        Loop
        Return image
    End Function

    ''' <summary>A parameter of a tile, or of the image when the tile gives none.</summary>
    Private Function AFPobj_IocaParam(ByVal part As AFPobj_IocaPart, ByVal getValue As Func(Of AFPobj_IocaPart, Integer), ByVal defaultValue As Integer) As Integer
        Do While part IsNot Nothing
            If getValue(part) <> -1 Then Return getValue(part)
            part = part.Parent
        Loop
        Return defaultValue
    End Function

    ''' <summary>Tile tileNum (1 = first) of the image, the image itself for 0 or when it has no
    ''' tiles; Nothing when there is no such tile.</summary>
    Private Function AFPobj_IocaTile(ByVal image As AFPobj_IocaPart, ByVal tileNum As Integer) As AFPobj_IocaPart
        If tileNum < 1 Or image.Tiles.Count = 0 Then Return image
        If tileNum > image.Tiles.Count Then Return Nothing
        Return image.Tiles(tileNum - 1)
    End Function

    Private Function AFPobj_JoinSegments(ByVal segments As List(Of Byte()), ByVal joinSegments As Boolean) As Byte()
        Dim joined As New List(Of Byte)
        For Each seg As Byte() In segments
            joined.AddRange(seg)
            If Not joinSegments Then Exit For
        Next
        Return joined.ToArray
    End Function

#End Region

#Region "Image objects"

    ''' <summary>What the image object (BIM) at afpFileOffset holds: its object area's size and
    ''' resolution (OBD), position, rotation and content position and rotation (OBP, degrees),
    ''' the image's size and resolution (IDD), the colour of a bilevel image (RGB, black when not
    ''' given), the mapping option (MIO; left as passed when there is none), the number of tiles,
    ''' the bytes from the BIM to the end of its EIM, its name, bands and whether it has a
    ''' transparency mask.</summary>
    Public Function AFPread_GetObjectInfo_BIM(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retAreaWidth As Integer, ByRef retAreaHeight As Integer, ByRef retAreaDPIx As Integer, ByRef retAreaDPIy As Integer,
                                              ByRef retAreaXpos As Integer, ByRef retAreaYpos As Integer, ByRef retAreaXrot As Integer, ByRef retAreaYrot As Integer, ByRef retContentXpos As Integer, ByRef retContentYpos As Integer,
                                              ByRef retContentXrot As Integer, ByRef retContentYrot As Integer, ByRef retImageWidth As Integer, ByRef retImageHeight As Integer, ByRef retImageDPIx As Integer, ByRef retImageDPIy As Integer,
                                              ByRef retColorRGB As Integer, ByRef retMappingOption As Byte, ByRef retNumTiles As Integer, ByRef retNumBytesRead As Integer, ByRef retName As String,
                                              Optional ByVal openFileNumber As Long = -1, Optional ByRef retNumBands As Integer = 0, Optional ByRef retHasMask As Boolean = False) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim fieldBytes As List(Of Byte()) = Nothing
        Dim nextOffset As Long
        Dim image As AFPobj_IocaPart = AFPobj_ReadIOCA(afpFileName, afpFileOffset, openFileNumber, fields, fieldBytes, nextOffset)
        Dim descPos As Integer, colorSpace As Integer, funcSet As Integer, mapping As Byte
        Dim bilevelSpace As Byte, bilevelColor As List(Of Integer) = Nothing
        If fields.Count = 0 OrElse fields(0).FieldType <> &HD3A8FB Then Return False
        retName = AFPobj_FieldName(fieldBytes(0))
        For i As Integer = 0 To fields.Count - 1
            Select Case fields(i).FieldType
                Case &HD3A66B 'OBD
                    AFP_GetOBDinfo_Bytes(fieldBytes(i), fields(i).Length, retAreaWidth, retAreaHeight, retAreaDPIx, retAreaDPIy, descPos, colorSpace)
                Case &HD3AC6B 'OBP
                    AFP_GetOBPinfo_Bytes(fieldBytes(i), retAreaXpos, retAreaYpos, retAreaXrot, retAreaYrot, retContentXpos, retContentYpos, retContentXrot, retContentYrot, 0)
                Case &HD3ABFB 'MIO
                    If AFP_GetMIOinfo_Bytes(fieldBytes(i), fields(i).Length, mapping) Then retMappingOption = mapping
                Case &HD3A6FB 'IDD, with the colour of a bilevel image
                    AFP_GetIDDinfo_Bytes(fieldBytes(i), fields(i).Length, retImageWidth, retImageHeight, retImageDPIx, retImageDPIy, funcSet, bilevelSpace, bilevelColor)
            End Select
        Next
        If retImageWidth = 0 And image.HSize > 0 Then
            retImageWidth = image.HSize : retImageHeight = image.VSize
        End If
        If retImageDPIx = 0 And image.HRes > 0 Then
            retImageDPIx = image.HRes : retImageDPIy = image.VRes
        End If
        ' Standard OCA colour (X'40', two bytes), RGB (1) or CMYK (4) of 8-bit components; else black.
        retColorRGB = 0
        If bilevelSpace = &H40 Then
            retColorRGB = AFP_ColorCode2ColorRGB(bilevelColor(0) * 256 + bilevelColor(1), 0, 0, 0)
        ElseIf bilevelSpace = 1 Then
            retColorRGB = RGB(bilevelColor(0) And 255, bilevelColor(1) And 255, bilevelColor(2) And 255)
        ElseIf bilevelSpace = 4 Then
            Dim k As Double = 1 - (bilevelColor(3) And 255) / 255.0
            retColorRGB = RGB(CInt((255 - (bilevelColor(0) And 255)) * k), CInt((255 - (bilevelColor(1) And 255)) * k), CInt((255 - (bilevelColor(2) And 255)) * k))
        End If
        retNumTiles = image.Tiles.Count
        retNumBands = If(image.BandBits Is Nothing, 0, image.BandBits.Length)
        retHasMask = image.Mask IsNot Nothing
        retNumBytesRead = CInt(nextOffset - afpFileOffset)
        Return True
    End Function

    ''' <summary>Size and resolution (per inch; 0 for relative units) of the image content of the
    ''' image object at afpFileOffset, from its Image Size Parameter; 0 when it has none.</summary>
    Public Function AFPread_GetObjectInfo_ISP(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim fieldBytes As List(Of Byte()) = Nothing
        Dim nextOffset As Long
        Dim image As AFPobj_IocaPart = AFPobj_ReadIOCA(afpFileName, afpFileOffset, openFileNumber, fields, fieldBytes, nextOffset)
        retWidth = Math.Max(image.HSize, 0)
        retHeight = Math.Max(image.VSize, 0)
        retDPIx = image.HRes
        retDPIy = image.VRes
        Return image.HSize >= 0
    End Function

    ''' <summary>Tile tileNum (from 1) of the image object at afpFileOffset; tile 0 (or any tile of
    ''' an image without tiles) is the image itself, with position and size 0. Gives its position
    ''' and size, number of bands (0 without Band Image Parameter), bits per image data element,
    ''' compression (IOCA code; 3 = none), whether its lines run bottom to top (recording
    ''' algorithm 3) and its bits right to left, its colour model (IDE Structure format: 1 RGB,
    ''' 4 CMYK, ...; 0 when not given) and whether its lines are padded to a byte (RIDIC).
    ''' Parameters a tile does not give are the image's.</summary>
    Public Function AFPread_GetObjectInfo_BIM_Tile(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByVal tileNum As Integer, ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer,
                                                   ByRef retNumBands As Integer, ByRef retBitsPerPel As Integer, ByRef retCompression As Byte, ByRef retBottomToTop As Boolean, ByRef retBitsRightToLeft As Boolean,
                                                   ByRef retColorModel As Byte, ByRef retRIDIC As Boolean, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim fieldBytes As List(Of Byte()) = Nothing
        Dim nextOffset As Long
        Dim image As AFPobj_IocaPart = AFPobj_ReadIOCA(afpFileName, afpFileOffset, openFileNumber, fields, fieldBytes, nextOffset)
        Dim tile As AFPobj_IocaPart = AFPobj_IocaTile(image, tileNum)
        retXpos = 0 : retYpos = 0 : retWidth = 0 : retHeight = 0 : retNumBands = 0
        If tile Is Nothing Then Return False
        If tile IsNot image Then
            retXpos = tile.TileX : retYpos = tile.TileY : retWidth = tile.TileW : retHeight = tile.TileH
        End If
        Dim bandBits As Integer() = If(tile.BandBits, image.BandBits)
        If bandBits IsNot Nothing Then retNumBands = bandBits.Length
        retBitsPerPel = Math.Max(AFPobj_IocaParam(tile, Function(p) p.IDESize, 0), 0)
        AFPobj_IocaEncoding(tile, retCompression, retBottomToTop, retBitsRightToLeft, retRIDIC)
        retColorModel = CByte(AFPobj_IocaParam(tile, Function(p) p.ColorModel, 0) And &HFF)
        Return True
    End Function

    Private Sub AFPobj_IocaEncoding(ByVal part As AFPobj_IocaPart, ByRef retCompression As Byte, ByRef retBottomToTop As Boolean, ByRef retBitsRightToLeft As Boolean, ByRef retRIDIC As Boolean)
        retCompression = CByte(AFPobj_IocaParam(part, Function(p) p.Compression, 3) And &HFF)
        Dim recording As Integer = AFPobj_IocaParam(part, Function(p) p.RecordingAlg, 1)
        retBottomToTop = (recording = 3)
        retRIDIC = (recording = 1)
        retBitsRightToLeft = (AFPobj_IocaParam(part, Function(p) p.BitOrder, 0) = 1)
    End Sub

    ''' <summary>The image data of a tile (see AFPread_GetObjectInfo_BIM_Tile) of the image object
    ''' at afpFileOffset: band 0 is its Image Data, band n its Band Image Data of band n; with
    ''' getMask, the data of its transparency mask (the image's when the tile has none). Gives
    ''' the bits per element of that data, its bytes (joinSegments: all its segments joined,
    ''' else the first), count and encoding (as the tile's), and its size in pels (the mask's or
    ''' the tile's Image Size, the tile's size, or the image's).</summary>
    Public Function AFPread_GetObjectInfo_BIM_TileAndBand(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByVal tileNum As Integer, ByVal bandNum As Integer, ByVal getMask As Boolean,
                                                          ByRef retBitsPerPel As Integer, ByRef retDataCount As Integer, ByRef retData() As Byte, ByRef retCompression As Byte,
                                                          ByRef retBottomToTop As Boolean, ByRef retBitsRightToLeft As Boolean, ByRef retRIDIC As Boolean, Optional ByVal openFileNumber As Long = -1,
                                                          Optional ByRef retPelCount As Integer = 0, Optional ByRef retScanCount As Integer = 0, Optional ByVal joinSegments As Boolean = True) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim fieldBytes As List(Of Byte()) = Nothing
        Dim nextOffset As Long
        Dim image As AFPobj_IocaPart = AFPobj_ReadIOCA(afpFileName, afpFileOffset, openFileNumber, fields, fieldBytes, nextOffset)
        Dim part As AFPobj_IocaPart = AFPobj_IocaTile(image, tileNum)
        retDataCount = 0
        retPelCount = 0
        retScanCount = 0
        ReDim retData(0)
        If part Is Nothing Then Return False
        If getMask Then
            part = If(part.Mask, image.Mask)
            If part Is Nothing Then Return False
            retBitsPerPel = 1
        ElseIf bandNum = 0 Then
            retBitsPerPel = Math.Max(AFPobj_IocaParam(part, Function(p) p.IDESize, 0), 0)
        Else
            Dim bandBits As Integer() = If(part.BandBits, image.BandBits)
            retBitsPerPel = If(bandBits IsNot Nothing AndAlso bandNum <= bandBits.Length, bandBits(bandNum - 1), 0)
        End If
        AFPobj_IocaEncoding(part, retCompression, retBottomToTop, retBitsRightToLeft, retRIDIC)
        If part.HSize > 0 Then
            retPelCount = part.HSize : retScanCount = part.VSize
        ElseIf part.TileW > 0 Then
            retPelCount = part.TileW : retScanCount = part.TileH
        ElseIf image.HSize > 0 Then
            retPelCount = image.HSize : retScanCount = image.VSize
        End If
        Dim found As Byte() = Nothing
        If bandNum = 0 Or getMask Then
            found = AFPobj_JoinSegments(part.Data, joinSegments)
        ElseIf part.BandData.ContainsKey(bandNum) Then
            found = AFPobj_JoinSegments(part.BandData(bandNum), joinSegments)
        End If
        If found Is Nothing OrElse found.Length = 0 Then Return False
        retData = found
        retDataCount = found.Length
        Return True
    End Function

    ''' <summary>What the IM image (BII) at afpFileOffset covers: its size in pels (the IID's, else
    ''' the extent of its cells), resolution (IID, per inch), position on the page (IOC), the
    ''' bytes from the BII to the end of its EII, its name and its colour code (IID).</summary>
    Public Function AFPread_GetObjectExtents_BII(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer,
                                                 ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retObjLength As Integer, ByRef retObjectName As String, ByRef retColorCode As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        Dim found As Boolean
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            found = AFPobj_GetExtents_BII(fNum, afpFileOffset, retWidth, retHeight, retDPIx, retDPIy, retXpos, retYpos, retObjLength, retObjectName, retColorCode)
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        Return found
    End Function

    Private Function AFPobj_GetExtents_BII(ByVal fNum As Long, ByVal afpFileOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer,
                                           ByRef retXpos As Integer, ByRef retYpos As Integer, ByRef retObjLength As Integer, ByRef retObjectName As String, ByRef retColorCode As Integer) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        Dim cellW As Integer, cellH As Integer, xRot As Integer, yRot As Integer
        Dim cellsW As Integer = 0, cellsH As Integer = 0
        AFPobj_ReadObject(fNum, afpFileOffset, fields, nextOffset)
        retWidth = 0 : retHeight = 0
        If fields.Count = 0 OrElse fields(0).FieldType <> &HD3A87B Then Return False
        For Each fr As AFPobj_FieldRef In fields
            Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
            Select Case fr.FieldType
                Case &HD3A87B 'BII
                    retObjectName = AFPobj_FieldName(fieldBytes)
                Case &HD3A67B 'IID
                    AFP_GetIIDinfo_Bytes(fieldBytes, retWidth, retHeight, retDPIx, retDPIy, cellW, cellH, retColorCode)
                Case &HD3AC7B 'ICP: a cell at its position, of its size (the IID's default cell size when not given)
                    Dim x As Integer, y As Integer, w As Integer, h As Integer, fillW As Integer, fillH As Integer
                    AFP_GetICPinfo_Bytes(fieldBytes, fr.Length, x, y, w, h, fillW, fillH)
                    If w = 0 Or w = 65535 Then w = cellW
                    If h = 0 Or h = 65535 Then h = cellH
                    cellsW = Math.Max(cellsW, x + Math.Max(w, fillW))
                    cellsH = Math.Max(cellsH, y + Math.Max(h, fillH))
                Case &HD3A77B 'IOC
                    AFP_GetIOCinfo_Bytes(fieldBytes, retXpos, retYpos, xRot, yRot)
            End Select
        Next
        If retWidth = 0 Or retWidth = 65535 Then retWidth = If(cellsW > 0, cellsW, cellW)
        If retHeight = 0 Or retHeight = 65535 Then retHeight = If(cellsH > 0, cellsH, cellH)
        retObjLength = CInt(nextOffset - afpFileOffset)
        Return True
    End Function

#End Region

End Class
