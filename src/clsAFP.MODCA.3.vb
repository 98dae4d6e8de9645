' clsAFP, the MO:DCA structured field decoders: map fields (fonts, resources, overlays, page
' segments, media) and the FOCA font and code page fields.
Partial Class clsAFP

#Region "Map fields"

    ''' <summary>Walks the repeating groups of a map field (each: 2-byte length, then triplets).
    ''' Gives the start and end of each group's triplets; False at the end or at a group that does
    ''' not fit.</summary>
    Private Function MODCA_NextGroup(ByRef d() As Byte, ByRef pos As Integer, ByVal dEnd As Integer, ByRef retStart As Integer, ByRef retEnd As Integer) As Boolean
        If pos + 2 > dEnd Then Return False
        Dim rgLen As Integer = CInt(ArrayB_GetBigEndian(d, pos, 2, dEnd))
        If rgLen < 2 OrElse pos + rgLen > dEnd Then Return False
        retStart = pos + 2
        retEnd = pos + rgLen
        pos += rgLen
        Return True
    End Function

    ''' <summary>Resource Local Identifier (X'24') or Extended Resource Local Identifier (X'22')
    ''' of a repeating group; -1 when none.</summary>
    Private Function MODCA_GetLocalID(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer) As Integer
        Dim tp, tl As Integer
        If MODCA_FindTriplet(d, pos, dEnd, &H24, tp, tl) AndAlso tl >= 4 Then Return d(tp + 3)
        If MODCA_FindTriplet(d, pos, dEnd, &H22, tp, tl) AndAlso tl >= 7 Then Return CInt(ArrayB_GetBigEndian(d, tp + 3, 4, dEnd))
        Return -1
    End Function

    ''' <summary>The first character name of any Fully Qualified Name in a repeating
    ''' group.</summary>
    Private Function MODCA_GetAnyFQN(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retName As String) As Boolean
        Dim tp, tl As Integer
        Do While MODCA_FindTriplet(d, pos, dEnd, &H2, tp, tl)
            If tl >= 4 Then
                If d(tp + 3) = &H10 Then retName = MODCA_Hex(d, tp + 4, tl - 4, dEnd) Else retName = modDC.ArrayB_GetString(d, tp + 4, Math.Min(tl - 4, dEnd - tp - 4))
                Return True
            End If
            pos = tp + tl
        Loop
        Return False
    End Function

    ''' <summary>Grows the arrays so that index idx exists.</summary>
    Private Sub MODCA_Grow(Of T)(ByRef arr() As T, ByVal idx As Integer)
        If arr Is Nothing Then
            ReDim arr(idx)
        ElseIf arr.Length <= idx Then
            ReDim Preserve arr(idx)
        End If
    End Sub

    ''' <summary>Map Coded Font (format 2): one entry per repeating group, at the index of the
    ''' font's local id (X'24'): coded font name (FQN X'8E'), code page (X'85') and character set
    ''' (X'86') names, and the point size (Font Descriptor Specification X'1F', height in
    ''' 1440ths of an inch; 0 when missing). retCount is the number of groups, retMaxIndex the
    ''' highest index.</summary>
    Public Function AFP_GetMCFinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retCodedFont() As String, ByRef retCodePage() As String, ByRef retCharSet() As String, ByRef retPtSize() As Double, ByRef retCount As Integer, ByRef retMaxIndex As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim gs, ge, tp, tl As Integer
        retCount = 0 : retMaxIndex = 0
        ReDim retCodedFont(0), retCodePage(0), retCharSet(0), retPtSize(0)
        retCodedFont(0) = "" : retCodePage(0) = "" : retCharSet(0) = ""
        Do While MODCA_NextGroup(fieldData, p, e, gs, ge)
            Dim id As Integer = MODCA_GetLocalID(fieldData, gs, ge)
            If id < 0 Then id = retCount
            Dim cf As String = "", cp As String = "", cs As String = ""
            Dim pt As Double = 0
            MODCA_GetFQN(fieldData, gs, ge, &H8E, cf)
            MODCA_GetFQN(fieldData, gs, ge, &H85, cp)
            MODCA_GetFQN(fieldData, gs, ge, &H86, cs)
            If MODCA_FindTriplet(fieldData, gs, ge, &H1F, tp, tl) AndAlso tl >= 6 Then pt = ArrayB_GetBigEndian(fieldData, tp + 4, 2, ge) / 20
            AFP_SetMCFentry(id, cf, cp, cs, pt, retCodedFont, retCodePage, retCharSet, retPtSize, retCount, retMaxIndex)
        Loop
        AFP_SetMCFemptyNames(retCodedFont, retCodePage, retCharSet)
        Return p = e
    End Function

    ''' <summary>Map Coded Font format 1: fixed repeating groups (length in the first byte): at
    ''' the index of each font's local id the coded font name, or the code page and character set
    ''' names ("" for a slot that is blank or X'FF'). Point sizes are not in this format
    ''' (0).</summary>
    Public Function AFP_GetMCF1info_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retCodedFont() As String, ByRef retCodePage() As String, ByRef retCharSet() As String, ByRef retPtSize() As Double, ByRef retCount As Integer, ByRef retMaxIndex As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retCount = 0 : retMaxIndex = 0
        ReDim retCodedFont(0), retCodePage(0), retCharSet(0), retPtSize(0)
        retCodedFont(0) = "" : retCodePage(0) = "" : retCharSet(0) = ""
        If e - p < 4 Then Return False
        Dim rgLen As Integer = fieldData(p)
        If rgLen < 28 Then Return False
        Dim q As Integer = p + 4
        Do While q + 28 <= e
            Dim id As Integer = fieldData(q)
            AFP_SetMCFentry(id, MODCA_NameOrEmpty(fieldData, q + 4, 8, e), MODCA_NameOrEmpty(fieldData, q + 12, 8, e), MODCA_NameOrEmpty(fieldData, q + 20, 8, e), 0,
                            retCodedFont, retCodePage, retCharSet, retPtSize, retCount, retMaxIndex)
            q += rgLen
        Loop
        AFP_SetMCFemptyNames(retCodedFont, retCodePage, retCharSet)
        Return q = e
    End Function

    ''' <summary>A Map Coded Font entry (either format) at index id, the arrays grown to hold it;
    ''' counted in retCount, retMaxIndex the highest index.</summary>
    Private Sub AFP_SetMCFentry(ByVal id As Integer, ByVal codedFont As String, ByVal codePage As String, ByVal charSet As String, ByVal ptSize As Double,
                                ByRef retCodedFont() As String, ByRef retCodePage() As String, ByRef retCharSet() As String, ByRef retPtSize() As Double, ByRef retCount As Integer, ByRef retMaxIndex As Integer)
        MODCA_Grow(retCodedFont, id) : MODCA_Grow(retCodePage, id) : MODCA_Grow(retCharSet, id) : MODCA_Grow(retPtSize, id)
        retCodedFont(id) = codedFont : retCodePage(id) = codePage : retCharSet(id) = charSet
        retPtSize(id) = ptSize
        If id > retMaxIndex Then retMaxIndex = id
        retCount += 1
    End Sub

    ''' <summary>The Map Coded Font indexes no entry was put at: "" names.</summary>
    Private Sub AFP_SetMCFemptyNames(ByRef retCodedFont() As String, ByRef retCodePage() As String, ByRef retCharSet() As String)
        For i As Integer = 0 To retCodedFont.Length - 1
            If retCodedFont(i) Is Nothing Then retCodedFont(i) = ""
            If retCodePage(i) Is Nothing Then retCodePage(i) = ""
            If retCharSet(i) Is Nothing Then retCharSet(i) = ""
        Next
    End Sub

    ''' <summary>Map Data Resource: one entry per repeating group: the resource name (first Fully
    ''' Qualified Name other than a code page), its page index or byte offset (X'5A'/X'2D', -1
    ''' when none), its local id (X'24', -1 when none), the code page (FQN X'85') and the point
    ''' size (Data-Object Font Descriptor X'8B', 1440ths of an inch; -1 when none).</summary>
    Public Function AFP_GetMDRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retOffsets() As Long, ByRef retIDs() As Integer, ByRef retCodePages() As String, ByRef retPtSizes() As Double, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim gs, ge, tp, tl As Integer
        retCount = 0
        ReDim retNames(0), retOffsets(0), retIDs(0), retCodePages(0), retPtSizes(0)
        retNames(0) = "" : retCodePages(0) = "" : retOffsets(0) = -1 : retIDs(0) = -1 : retPtSizes(0) = -1
        Do While MODCA_NextGroup(fieldData, p, e, gs, ge)
            ReDim Preserve retNames(retCount), retOffsets(retCount), retIDs(retCount), retCodePages(retCount), retPtSizes(retCount)
            Dim nm As String = "", cp As String = ""
            Dim q As Integer = gs
            Do While MODCA_FindTriplet(fieldData, q, ge, &H2, tp, tl)
                If tl >= 4 AndAlso fieldData(tp + 2) <> &H85 Then
                    nm = If(fieldData(tp + 3) = &H10, MODCA_Hex(fieldData, tp + 4, tl - 4, ge), modDC.ArrayB_GetString(fieldData, tp + 4, Math.Min(tl - 4, ge - tp - 4)))
                    Exit Do
                End If
                q = tp + tl
            Loop
            MODCA_GetFQN(fieldData, gs, ge, &H85, cp)
            retNames(retCount) = nm
            retCodePages(retCount) = cp
            retOffsets(retCount) = MODCA_GetObjectOffset(fieldData, gs, ge, False)
            retIDs(retCount) = MODCA_GetLocalID(fieldData, gs, ge)
            retPtSizes(retCount) = -1
            If MODCA_FindTriplet(fieldData, gs, ge, &H8B, tp, tl) AndAlso tl >= 6 Then retPtSizes(retCount) = ArrayB_GetBigEndian(fieldData, tp + 4, 2, ge) / 20
            retCount += 1
        Loop
        Return p = e
    End Function

    ''' <summary>The fonts a Map Data Resource maps, at the index of their local id: code page
    ''' (FQN X'85'), character set or font name (X'86', else the data-object font reference
    ''' X'DE'/X'BE'/X'84' of a group with a Data-Object Font Descriptor X'8B') and point size
    ''' (X'8B' or X'1F', 1440ths of an inch). retCount is the number of fonts, retMaxID the
    ''' highest local id.</summary>
    Public Function AFP_GetMDRinfo_Bytes_GetFonts(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retCodePages() As String, ByRef retCharSets() As String, ByRef retPtSizes() As Double, ByRef retCount As Integer, ByRef retMaxID As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim gs, ge, tp, tl As Integer
        retCount = 0 : retMaxID = 0
        ReDim retCodePages(0), retCharSets(0), retPtSizes(0)
        retCodePages(0) = "" : retCharSets(0) = ""
        Do While MODCA_NextGroup(fieldData, p, e, gs, ge)
            Dim cp As String = "", cs As String = ""
            Dim pt As Double = 0
            Dim hasFontDesc As Boolean = MODCA_FindTriplet(fieldData, gs, ge, &H8B, tp, tl) AndAlso tl >= 6
            If hasFontDesc Then
                pt = ArrayB_GetBigEndian(fieldData, tp + 4, 2, ge) / 20
            ElseIf MODCA_FindTriplet(fieldData, gs, ge, &H1F, tp, tl) AndAlso tl >= 6 Then
                pt = ArrayB_GetBigEndian(fieldData, tp + 4, 2, ge) / 20
            End If
            MODCA_GetFQN(fieldData, gs, ge, &H85, cp)
            If Not MODCA_GetFQN(fieldData, gs, ge, &H86, cs) AndAlso hasFontDesc Then
                If Not MODCA_GetFQN(fieldData, gs, ge, &HDE, cs) AndAlso Not MODCA_GetFQN(fieldData, gs, ge, &HBE, cs) Then MODCA_GetFQN(fieldData, gs, ge, &H84, cs)
            End If
            If cs = "" AndAlso cp = "" Then Continue Do
            Dim id As Integer = MODCA_GetLocalID(fieldData, gs, ge)
            If id < 0 Then id = retCount
            MODCA_Grow(retCodePages, id) : MODCA_Grow(retCharSets, id) : MODCA_Grow(retPtSizes, id)
            retCodePages(id) = cp : retCharSets(id) = cs : retPtSizes(id) = pt
            If id > retMaxID Then retMaxID = id
            retCount += 1
        Loop
        For i As Integer = 0 To retCharSets.Length - 1
            If retCodePages(i) Is Nothing Then retCodePages(i) = ""
            If retCharSets(i) Is Nothing Then retCharSets(i) = ""
        Next
        Return p = e
    End Function

    ''' <summary>Names of the repeating groups of a map field, one a group (the first Fully
    ''' Qualified Name in it); retCount groups, retLastIndex = retCount - 1 (0 when
    ''' none).</summary>
    Private Function MODCA_GroupNames(ByRef d() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(d), e As Integer = AFPfield_GetDataEnd(d, fieldLength)
        Dim gs, ge As Integer
        retCount = 0
        ReDim retNames(0)
        retNames(0) = ""
        Do While MODCA_NextGroup(d, p, e, gs, ge)
            ReDim Preserve retNames(retCount)
            retNames(retCount) = ""
            MODCA_GetAnyFQN(d, gs, ge, retNames(retCount))
            retCount += 1
        Loop
        retLastIndex = Math.Max(0, retCount - 1)
        Return p = e
    End Function

    ''' <summary>Map Page: the pages it maps (Fully Qualified Names), one a group.</summary>
    Public Function AFP_GetMPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Return MODCA_GroupNames(fieldData, fieldLength, retNames, retCount, retLastIndex)
    End Function

    ''' <summary>Map Colour Attribute Table: the tables it maps, one a group.</summary>
    Public Function AFP_GetMCAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Return MODCA_GroupNames(fieldData, fieldLength, retNames, retCount, retLastIndex)
    End Function

    ''' <summary>Map Page Overlay: overlay names (FQN) at the index of their local id
    ''' (X'24').</summary>
    Public Function AFP_GetMPOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim gs, ge As Integer
        retCount = 0
        ReDim retNames(0)
        Do While MODCA_NextGroup(fieldData, p, e, gs, ge)
            Dim id As Integer = MODCA_GetLocalID(fieldData, gs, ge)
            If id < 0 Then id = retCount
            MODCA_Grow(retNames, id)
            retNames(id) = ""
            MODCA_GetAnyFQN(fieldData, gs, ge, retNames(id))
            retCount += 1
        Loop
        For i As Integer = 0 To retNames.Length - 1
            If retNames(i) Is Nothing Then retNames(i) = ""
        Next
        Return p = e
    End Function

    ''' <summary>Map Medium Overlay: overlay names at the index of their local id (fixed groups:
    ''' id, flags, 2 reserved, 8-byte name).</summary>
    Public Function AFP_GetMMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer) As Boolean
        Return AFP_GetFixedGroupNames_Bytes(fieldData, fieldLength, True, retNames, retCount)
    End Function

    ''' <summary>Map Page Segment: the segment names (fixed groups: 4 reserved, 8-byte
    ''' name).</summary>
    Public Function AFP_GetMPSinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retCount As Integer) As Boolean
        Return AFP_GetFixedGroupNames_Bytes(fieldData, fieldLength, False, retNames, retCount)
    End Function

    ''' <summary>The 8-byte names of fixed repeating groups (Map Medium Overlay, Map Page Segment):
    ''' the group length in the first of 4 bytes before the groups, the name at byte 4 of each
    ''' group; at the index of the local id in the group's first byte (byLocalID, unused indexes
    ''' ""), else one after another.</summary>
    Private Function AFP_GetFixedGroupNames_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal byLocalID As Boolean, ByRef retNames() As String, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retCount = 0
        ReDim retNames(0)
        retNames(0) = ""
        If e - p < 4 Then Return False
        Dim rgLen As Integer = fieldData(p)
        If rgLen < 12 Then Return False
        Dim q As Integer = p + 4
        Do While q + 12 <= e
            Dim id As Integer = If(byLocalID, fieldData(q), retCount)
            MODCA_Grow(retNames, id)
            retNames(id) = modDC.ArrayB_GetString(fieldData, q + 4, Math.Min(8, e - q - 4))
            retCount += 1
            q += rgLen
        Loop
        For i As Integer = 0 To retNames.Length - 1
            If retNames(i) Is Nothing Then retNames(i) = ""
        Next
        Return q = e
    End Function

    ''' <summary>Map Suppression: suppression names and their local ids (groups of 8-byte name,
    ''' reserved byte, id).</summary>
    Public Function AFP_GetMSUinfo_Bytes(ByRef fieldData() As Byte, ByRef retNames() As String, ByRef retIDs() As Integer, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retCount = 0
        ReDim retNames(0), retIDs(0)
        retNames(0) = ""
        Do While p + 10 <= e
            ReDim Preserve retNames(retCount), retIDs(retCount)
            retNames(retCount) = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
            retIDs(retCount) = fieldData(p + 9)
            retCount += 1
            p += 10
        Loop
        Return p = e
    End Function

    ''' <summary>Map Media Type: per group the media type name (FQN X'11', character form) and its
    ''' object identifier (FQN X'11' in OID form, as hex).</summary>
    Public Function AFP_GetMMTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retOIDs() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Return MODCA_NameAndIDgroups(fieldData, fieldLength, &H11, retNames, retOIDs, retCount, retLastIndex)
    End Function

    ''' <summary>Map Media Destination: per group the destination name (FQN, character form) and
    ''' its id (FQN in OID form as hex, else the local id X'24' in decimal).</summary>
    Public Function AFP_GetMMDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNames() As String, ByRef retIDs() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Return MODCA_NameAndIDgroups(fieldData, fieldLength, -1, retNames, retIDs, retCount, retLastIndex)
    End Function

    Private Function MODCA_NameAndIDgroups(ByRef d() As Byte, ByVal fieldLength As Integer, ByVal fqnType As Integer, ByRef retNames() As String, ByRef retIDs() As String, ByRef retCount As Integer, ByRef retLastIndex As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(d), e As Integer = AFPfield_GetDataEnd(d, fieldLength)
        Dim gs, ge, tp, tl As Integer
        retCount = 0
        ReDim retNames(0), retIDs(0)
        retNames(0) = "" : retIDs(0) = ""
        Do While MODCA_NextGroup(d, p, e, gs, ge)
            ReDim Preserve retNames(retCount), retIDs(retCount)
            retNames(retCount) = "" : retIDs(retCount) = ""
            Dim q As Integer = gs
            Do While MODCA_FindTriplet(d, q, ge, &H2, tp, tl, fqnType)
                If tl >= 4 Then
                    If d(tp + 3) = &H10 Then
                        retIDs(retCount) = MODCA_Hex(d, tp + 4, tl - 4, ge)
                    ElseIf retNames(retCount) = "" Then
                        retNames(retCount) = modDC.ArrayB_GetString(d, tp + 4, Math.Min(tl - 4, ge - tp - 4))
                    End If
                End If
                q = tp + tl
            Loop
            Dim id As Integer = MODCA_GetLocalID(d, gs, ge)
            If retIDs(retCount) = "" AndAlso id >= 0 Then retIDs(retCount) = CStr(id)
            retCount += 1
        Loop
        retLastIndex = Math.Max(0, retCount - 1)
        Return p = e
    End Function

    ''' <summary>The Mapping Option (X'04') of a map field's first group; retMapping keeps its
    ''' value when there is none.</summary>
    Private Function MODCA_MappingOption(ByRef d() As Byte, ByVal fieldLength As Integer, ByRef retMapping As Byte) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(d), e As Integer = AFPfield_GetDataEnd(d, fieldLength)
        Dim gs, ge, tp, tl As Integer
        Do While MODCA_NextGroup(d, p, e, gs, ge)
            If MODCA_FindTriplet(d, gs, ge, &H4, tp, tl) AndAlso tl >= 3 Then
                retMapping = d(tp + 2)
                Return True
            End If
        Loop
        Return False
    End Function

    ''' <summary>Map Container Data: mapping option (X'04').</summary>
    Public Function AFP_GetMCDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retMapping As Byte) As Boolean
        Return MODCA_MappingOption(fieldData, fieldLength, retMapping)
    End Function
    ''' <summary>Map Image Object: mapping option (X'04').</summary>
    Public Function AFP_GetMIOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retMapping As Byte) As Boolean
        Return MODCA_MappingOption(fieldData, fieldLength, retMapping)
    End Function
    ''' <summary>Map Graphics Object: mapping option (X'04').</summary>
    Public Function AFP_GetMGOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retMapping As Byte) As Boolean
        Return MODCA_MappingOption(fieldData, fieldLength, retMapping)
    End Function
    ''' <summary>Map Bar Code Object: mapping option (X'04').</summary>
    Public Function AFP_GetMBCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retMapping As Byte) As Boolean
        Return MODCA_MappingOption(fieldData, fieldLength, retMapping)
    End Function

#End Region

#Region "Fonts (FOCA)"

    ''' <summary>Coded Font Control: the length of a Coded Font Index repeating group.</summary>
    Public Function AFP_GetCFCinfo_Bytes(ByRef fieldData() As Byte, ByRef retCFIrepeatLen As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 1 Then Return False
        retCFIrepeatLen = fieldData(p)
        Return True
    End Function

    ''' <summary>Coded Font Index, its first repeating group: character set and code page names,
    ''' the outline font's vertical size in points (given in 1440ths of an inch), horizontal
    ''' scale and the double-byte section number.</summary>
    Public Function AFP_GetCFIinfo_Bytes(ByRef fieldData() As Byte, ByRef retCharSet As String, ByRef retCodePage As String, ByRef retPtSize As Integer, ByRef retHScale As Integer, ByRef retSection As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retCharSet = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        retCodePage = modDC.ArrayB_GetString(fieldData, p + 8, Math.Min(8, e - p - 8))
        If e - p < 25 Then Return False
        retPtSize = CInt(ArrayB_GetBigEndian(fieldData, p + 16, 2, e) / 20)
        retHScale = CInt(ArrayB_GetBigEndian(fieldData, p + 18, 2, e))
        retSection = fieldData(p + 24)
        Return True
    End Function

    ''' <summary>Font Control: maximum character box width and height, units per inch (relative
    ''' units, base 2, as given), pattern alignment (0 byte, 2 four bytes, 3 eight bytes), the
    ''' repeating group lengths of FNO, FNI, FNP, FNM and FNN, the size of the raster or outline
    ''' pattern data, the font technology and the shape resolution per inch.</summary>
    Public Function AFP_GetFNCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retMaxW As Integer, ByRef retMaxH As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer, ByRef retPatAlign As Integer, ByRef retFNOlen As Integer, ByRef retFNIlen As Integer, ByRef retFNPlen As Integer, ByRef retFNMlen As Integer, ByRef retFNNlen As Integer, ByRef retPatternsSize As Integer, ByRef retTechnology As Byte, ByRef retXfrDpi As Integer, ByRef retYfrDpi As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        If e - p < 22 Then Return False
        retTechnology = fieldData(p + 1)
        retDpiX = MODCA_PerInch(fieldData(p + 4), ArrayB_GetBigEndian(fieldData, p + 6, 2, e))
        retDpiY = MODCA_PerInch(fieldData(p + 5), ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
        retMaxW = CInt(ArrayB_GetBigEndian(fieldData, p + 10, 2, e))
        retMaxH = CInt(ArrayB_GetBigEndian(fieldData, p + 12, 2, e))
        retFNOlen = fieldData(p + 14)
        retFNIlen = fieldData(p + 15)
        retPatAlign = fieldData(p + 16)
        retPatternsSize = CInt(ArrayB_GetBigEndian(fieldData, p + 17, 3, e))
        retFNPlen = fieldData(p + 20)
        retFNMlen = fieldData(p + 21)
        If e - p >= 28 Then
            retXfrDpi = MODCA_PerInch(fieldData(p + 22), ArrayB_GetBigEndian(fieldData, p + 24, 2, e))
            retYfrDpi = MODCA_PerInch(fieldData(p + 23), ArrayB_GetBigEndian(fieldData, p + 26, 2, e))
        End If
        If e - p >= 32 AndAlso retPatternsSize = 0 Then retPatternsSize = CInt(Math.Min(ArrayB_GetBigEndian(fieldData, p + 28, 4, e), Integer.MaxValue))
        If e - p >= 36 Then retFNNlen = fieldData(p + 35)
        Return True
    End Function

    ''' <summary>Font Index: the character names (GCGIDs) of its 28-byte repeating groups.</summary>
    Public Function AFP_GetFNIinfo_GCGIDarray_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retGCGIDs() As String, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retCount = Math.Max(0, (e - p) \ 28)
        ReDim retGCGIDs(Math.Max(0, retCount - 1))
        retGCGIDs(0) = ""
        For i As Integer = 0 To retCount - 1
            retGCGIDs(i) = modDC.ArrayB_GetString(fieldData, p + i * 28, Math.Min(8, e - p - i * 28))
        Next
        Return (e - p) Mod 28 = 0
    End Function

    ''' <summary>Font Index, character number charIndex: increment, ascender height, descender
    ''' depth, the Font Patterns Map index, A-, B- and C-space and baseline offset. False (values
    ''' untouched) when the field has no such character.</summary>
    Public Function AFP_GetFNIinfo_CharProps_Bytes(ByRef fieldData() As Byte, ByVal charIndex As Integer, ByRef retIncrement As Integer, ByRef retAscender As Integer, ByRef retDescender As Integer, ByRef retFNMindex As Integer, ByRef retAspace As Integer, ByRef retBspace As Integer, ByRef retCspace As Integer, ByRef retBLoffset As Integer) As Boolean
        Dim e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        Dim q As Integer = AFPfield_GetDataStart(fieldData) + charIndex * 28
        If charIndex < 0 OrElse q + 28 > e Then Return False
        retIncrement = CInt(ArrayB_GetBigEndian(fieldData, q + 8, 2, e))
        retAscender = CInt(ArrayB_GetBigEndian(fieldData, q + 10, 2, e, True))
        retDescender = CInt(ArrayB_GetBigEndian(fieldData, q + 12, 2, e, True))
        retFNMindex = CInt(ArrayB_GetBigEndian(fieldData, q + 16, 2, e))
        retAspace = CInt(ArrayB_GetBigEndian(fieldData, q + 18, 2, e, True))
        retBspace = CInt(ArrayB_GetBigEndian(fieldData, q + 20, 2, e))
        retCspace = CInt(ArrayB_GetBigEndian(fieldData, q + 22, 2, e, True))
        retBLoffset = CInt(ArrayB_GetBigEndian(fieldData, q + 26, 2, e, True))
        Return True
    End Function

    ''' <summary>Font Descriptor: typeface name, weight and width class, the nominal, maximum and
    ''' minimum vertical sizes in points (given in tenths), and the design flags italic,
    ''' underscored, hollow (outline) and overstruck.</summary>
    Public Function AFP_GetFNDinfo_Bytes(ByRef fieldData() As Byte, ByRef retFaceName As String, ByRef retWeightClass As Integer, ByRef retWidthClass As Integer, ByRef retNominalSize As Double, ByRef retItalic As Boolean, ByRef retUnderscored As Boolean, ByRef retHollow As Boolean, ByRef retOverstruck As Boolean, ByRef retMaxSize As Double, ByRef retMinSize As Double) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retFaceName = modDC.ArrayB_GetString(fieldData, p, Math.Min(32, e - p))
        If e - p < 66 Then Return False
        retWeightClass = fieldData(p + 32)
        retWidthClass = fieldData(p + 33)
        retMaxSize = ArrayB_GetBigEndian(fieldData, p + 34, 2, e) / 10
        retNominalSize = ArrayB_GetBigEndian(fieldData, p + 36, 2, e) / 10
        retMinSize = ArrayB_GetBigEndian(fieldData, p + 38, 2, e) / 10
        Dim flags As Long = ArrayB_GetBigEndian(fieldData, p + 64, 2, e)
        retItalic = (flags And &H8000) <> 0
        retUnderscored = (flags And &H4000) <> 0
        retHollow = (flags And &H1000) <> 0
        retOverstruck = (flags And &H800) <> 0
        Return True
    End Function

    ''' <summary>Font Patterns Map, entry entryIndex: character box width and height (stored less
    ''' one) and the offset of its pattern data; all three -1 when there is no such
    ''' entry.</summary>
    Public Function AFP_GetFNMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal entryIndex As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retOffset As Long) As Boolean
        Dim e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        Dim q As Integer = AFPfield_GetDataStart(fieldData) + entryIndex * 8
        retWidth = -1 : retHeight = -1 : retOffset = -1
        If entryIndex < 0 OrElse q + 8 > e Then Return False
        retWidth = CInt(ArrayB_GetBigEndian(fieldData, q, 2, e)) + 1
        retHeight = CInt(ArrayB_GetBigEndian(fieldData, q + 2, 2, e)) + 1
        retOffset = ArrayB_GetBigEndian(fieldData, q + 4, 4, e)
        Return True
    End Function

    ''' <summary>Font Orientation, first repeating group: character rotation, space character
    ''' increment, the Font Index it uses (top three flag bits), the uniform (maximum) character
    ''' increment, nominal character increment, uniform (maximum) baseline offset, uniform
    ''' (minimum) A-space, em-space and figure-space increments.</summary>
    Public Function AFP_GetFNOinfo_Bytes(ByRef fieldData() As Byte, ByRef retCharRotation As Integer, ByRef retSpaceCharInc As Integer, ByRef retFNIindex As Integer, ByRef retUniformCharInc As Integer, ByRef retNominalCharInc As Integer, ByRef retUniformBLoffset As Integer, ByRef retUniformAspace As Integer, ByRef retEmSpaceInc As Integer, ByRef retFigureSpaceInc As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 26 Then Return False
        retCharRotation = MODCA_Rot(ArrayB_GetBigEndian(fieldData, p + 2, 2, e))
        retUniformBLoffset = CInt(ArrayB_GetBigEndian(fieldData, p + 4, 2, e, True))
        retUniformCharInc = CInt(ArrayB_GetBigEndian(fieldData, p + 6, 2, e))
        retSpaceCharInc = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 2, e))
        retFNIindex = fieldData(p + 12) >> 5
        retEmSpaceInc = CInt(ArrayB_GetBigEndian(fieldData, p + 14, 2, e))
        retFigureSpaceInc = CInt(ArrayB_GetBigEndian(fieldData, p + 18, 2, e))
        retNominalCharInc = CInt(ArrayB_GetBigEndian(fieldData, p + 20, 2, e))
        retUniformAspace = CInt(ArrayB_GetBigEndian(fieldData, p + 24, 2, e, True))
        Return True
    End Function

    ''' <summary>Font Position, first repeating group: maximum ascender height and descender
    ''' depth, underscore position and underscore width (whole and 1/256 parts).</summary>
    Public Function AFP_GetFNPinfo_Bytes(ByRef fieldData() As Byte, ByRef retMaxAscender As Integer, ByRef retMaxDescender As Integer, ByRef retULposition As Integer, ByRef retULwidth As Double) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        If e - p < 22 Then Return False
        retMaxAscender = CInt(ArrayB_GetBigEndian(fieldData, p + 6, 2, e, True))
        retMaxDescender = CInt(ArrayB_GetBigEndian(fieldData, p + 8, 2, e, True))
        retULwidth = ArrayB_GetBigEndian(fieldData, p + 17, 2, e) + fieldData(p + 19) / 256
        retULposition = CInt(ArrayB_GetBigEndian(fieldData, p + 20, 2, e, True))
        Return True
    End Function

    ''' <summary>Code Page Control: default character name (GCGID), its print flags (bit 0
    ''' non-printing, bit 1 no increment), the space character code point (section and value),
    ''' the Code Page Index repeating group length, and whether the default character
    ''' prints.</summary>
    Public Function AFP_GetCPCinfo_Bytes(ByRef fieldData() As Byte, ByRef retDefaultChar As String, ByRef retPrintFlags As Integer, ByRef retSpaceCharVal As Integer, ByRef retCPIrepeatLen As Integer, ByRef retDefaultCharValid As Boolean) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, -1)
        retDefaultChar = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
        If e - p < 12 Then Return False
        retPrintFlags = fieldData(p + 8)
        retCPIrepeatLen = fieldData(p + 9)
        retSpaceCharVal = CInt(fieldData(p + 10)) * 256 + fieldData(p + 11)
        retDefaultCharValid = (retPrintFlags And &H80) = 0
        Return True
    End Function

    ''' <summary>Code Page Descriptor: number of code points, code point length (1, or 2 for a
    ''' double-byte encoding scheme or more than 256 code points), GCGID length and code page
    ''' global id.</summary>
    Public Function AFP_GetCPDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retNumCodePoints As Integer, ByRef retCodePointLen As Integer, ByRef retGCGIDlen As Integer, ByRef retCodePageID As UInteger) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        If e - p < 42 Then Return False
        retGCGIDlen = CInt(ArrayB_GetBigEndian(fieldData, p + 32, 2, e))
        retNumCodePoints = CInt(Math.Min(ArrayB_GetBigEndian(fieldData, p + 34, 4, e), Integer.MaxValue))
        retCodePageID = CUInt(ArrayB_GetBigEndian(fieldData, p + 40, 2, e))
        retCodePointLen = If(retNumCodePoints > 256, 2, 1)
        If e - p >= 44 Then
            Dim scheme As Long = ArrayB_GetBigEndian(fieldData, p + 42, 2, e)
            If (scheme And &HF00) = &H200 Then retCodePointLen = 2
        End If
        Return True
    End Function

    ''' <summary>Code Page Index: per repeating group (groupLen bytes: GCGID, print flags, a code
    ''' point of codePointLen bytes, then any Unicode values) the character name, code point and
    ''' print flags.</summary>
    Public Function AFP_GetCPIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal codePointLen As Integer, ByVal groupLen As Integer, ByRef retGCGIDs() As String, ByRef retCodePoints() As Integer, ByRef retFlags() As Byte, ByRef retCount As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(fieldData), e As Integer = AFPfield_GetDataEnd(fieldData, fieldLength)
        retCount = 0
        ReDim retGCGIDs(0), retCodePoints(0), retFlags(0)
        retGCGIDs(0) = ""
        If codePointLen < 1 OrElse groupLen < 9 + codePointLen Then Return False
        Do While p + 9 + codePointLen <= e
            ' A group with Unicode values gives their count after the code point.
            Dim rg As Integer = groupLen
            If groupLen > 9 + codePointLen AndAlso p + 9 + codePointLen < e Then rg = 10 + codePointLen + fieldData(p + 9 + codePointLen) * 4
            If rg < groupLen Then rg = groupLen
            ReDim Preserve retGCGIDs(retCount), retCodePoints(retCount), retFlags(retCount)
            retGCGIDs(retCount) = modDC.ArrayB_GetString(fieldData, p, Math.Min(8, e - p))
            retFlags(retCount) = fieldData(p + 8)
            retCodePoints(retCount) = CInt(ArrayB_GetBigEndian(fieldData, p + 9, codePointLen, e))
            retCount += 1
            p += rg
        Loop
        Return p = e
    End Function

#End Region

End Class
