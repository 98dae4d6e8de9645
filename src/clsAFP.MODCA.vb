' clsAFP, the MO:DCA structured field decoders. Each AFP_Get...info_Bytes member takes a whole
' structured field as the callers read it from the file (X'5A', 2-byte length, 3-byte identifier,
' flag byte, 2 reserved bytes, then the field's data) and hands back the values in the field:
' names and comments as the raw characters of the field (one character per byte, EBCDIC as it
' stands; the callers convert them), time stamps as plain text, positions and sizes as numbers in
' the field's own units, resolutions in units per inch.
' This part: the shared readers (numbers, names, triplets) and the begin/end fields.
Partial Class clsAFP

#Region "MO:DCA readers shared by the decoders"

    ''' <summary>A 3-byte offset: signed, except X'FFFFFF' (not given) which is kept as
    ''' 16777215.</summary>
    Private Function MODCA_Offset3(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer) As Integer
        Dim v As Long = ArrayB_GetBigEndian(d, pos, 3, dEnd)
        If v = &HFFFFFF Then Return CInt(v)
        Return CInt(ArrayB_GetBigEndian(d, pos, 3, dEnd, True))
    End Function

    ''' <summary>A fixed-length name of the field, or "" when it is all blanks (X'40'), nulls or
    ''' X'FF' (a name slot that is not used).</summary>
    Private Function MODCA_NameOrEmpty(ByRef d() As Byte, ByVal pos As Integer, ByVal n As Integer, ByVal dEnd As Integer) As String
        Dim used As Boolean = False
        For i As Integer = pos To Math.Min(pos + n, Math.Min(dEnd, d.Length)) - 1
            If d(i) <> &H40 AndAlso d(i) <> 0 AndAlso d(i) <> &HFF Then used = True
        Next
        If Not used Then Return ""
        Return modDC.ArrayB_GetString(d, pos, Math.Min(n, dEnd - pos))
    End Function

    ''' <summary>n bytes at pos as upper-case hex, two digits a byte (the form object
    ''' identifiers are compared in).</summary>
    Private Function MODCA_Hex(ByRef d() As Byte, ByVal pos As Integer, ByVal n As Integer, ByVal dEnd As Integer) As String
        If dEnd > d.Length Then dEnd = d.Length
        If pos + n > dEnd Then n = dEnd - pos
        If pos < 0 OrElse n <= 0 Then Return ""
        Dim sb As New System.Text.StringBuilder(n * 2)
        For i As Integer = pos To pos + n - 1
            sb.Append(d(i).ToString("X2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>A MO:DCA rotation (degrees in the top 9 bits: X'2D00' = 90) in degrees; X'FFFF'
    ''' (not given) stays 65535.</summary>
    Private Function MODCA_Rot(ByVal v As Long) As Integer
        If v = &HFFFF Then Return 65535
        Return CInt((v >> 7) Mod 360)
    End Function

    ''' <summary>Units per unit base turned into units per inch: base 0 is 10 inches, base 1 is
    ''' 10 centimetres; base 2 (relative units) is left as given.</summary>
    Private Function MODCA_PerInch(ByVal unitBase As Integer, ByVal units As Long) As Integer
        Select Case unitBase
            Case 0 : Return CInt(units / 10)
            Case 1 : Return CInt(units * 0.254)
            Case Else : Return CInt(units)
        End Select
    End Function

    ''' <summary>Value of n EBCDIC (or ASCII) decimal digits, -1 if one is not a digit.</summary>
    Private Function MODCA_Digits(ByRef d() As Byte, ByVal pos As Integer, ByVal n As Integer, ByVal dEnd As Integer) As Integer
        Dim v As Integer = 0
        If pos + n > dEnd Then Return -1
        For i As Integer = pos To pos + n - 1
            If d(i) >= &HF0 AndAlso d(i) <= &HF9 Then
                v = v * 10 + d(i) - &HF0
            ElseIf d(i) >= &H30 AndAlso d(i) <= &H39 Then
                v = v * 10 + d(i) - &H30
            Else
                Return -1
            End If
        Next
        Return v
    End Function

    ''' <summary>True when the bytes from pos to dEnd are a whole chain of triplets (each: length,
    ''' identifier, contents).</summary>
    Private Function MODCA_TripletChainOK(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer) As Boolean
        If pos > dEnd Then Return False
        Do While pos < dEnd
            Dim tl As Integer = d(pos)
            If tl < 2 OrElse pos + tl > dEnd Then Return False
            pos += tl
        Loop
        Return True
    End Function

    ''' <summary>Start of the triplets after a fixed part that ends at pos: some fields keep two
    ''' reserved bytes before them, so pos + 2 is taken when only that start reads as a
    ''' chain.</summary>
    Private Function MODCA_TripletStart(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer) As Integer
        If MODCA_TripletChainOK(d, pos, dEnd) Then Return pos
        If MODCA_TripletChainOK(d, pos + 2, dEnd) Then Return pos + 2
        Return pos
    End Function

    ''' <summary>Finds the first triplet tid in the chain from pos; for an FQN triplet (X'02') a
    ''' fqnType of 0 or more asks for that FQN type. The chain stops at a malformed
    ''' triplet.</summary>
    Private Function MODCA_FindTriplet(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByVal tid As Integer, ByRef tPos As Integer, ByRef tLen As Integer, Optional ByVal fqnType As Integer = -1) As Boolean
        If dEnd > d.Length Then dEnd = d.Length
        Do While pos >= 0 AndAlso pos + 1 < dEnd
            Dim tl As Integer = d(pos)
            If tl < 2 OrElse pos + tl > dEnd Then Return False
            If d(pos + 1) = tid AndAlso (fqnType < 0 OrElse (tl > 2 AndAlso d(pos + 2) = fqnType)) Then
                tPos = pos
                tLen = tl
                Return True
            End If
            pos += tl
        Loop
        Return False
    End Function

    ''' <summary>The name in a Fully Qualified Name triplet (X'02') of the given type: a character
    ''' name as its characters, an object identifier (format X'10') as hex.</summary>
    Private Function MODCA_GetFQN(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByVal fqnType As Integer, ByRef retName As String) As Boolean
        Dim tp, tl As Integer
        If Not MODCA_FindTriplet(d, pos, dEnd, &H2, tp, tl, fqnType) OrElse tl < 4 Then Return False
        If d(tp + 3) = &H10 Then
            retName = MODCA_Hex(d, tp + 4, tl - 4, dEnd)
        Else
            retName = modDC.ArrayB_GetString(d, tp + 4, Math.Min(tl - 4, dEnd - tp - 4))
        End If
        Return True
    End Function

    ''' <summary>The text of the Comment triplet (X'65'), "" when there is none.</summary>
    Private Function MODCA_GetComment(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer) As String
        Dim tp, tl As Integer
        If Not MODCA_FindTriplet(d, pos, dEnd, &H65, tp, tl) Then Return ""
        Return modDC.ArrayB_GetString(d, tp + 2, Math.Min(tl - 2, dEnd - tp - 2))
    End Function

    ''' <summary>The Local Date and Time Stamp triplet (X'62') as "yyyy-MM-dd" and
    ''' "HH:mm:ss.hh"; both stay "" when the triplet is missing or its digits are not
    ''' digits.</summary>
    Private Sub MODCA_GetTimeStamp(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retDate As String, ByRef retTime As String)
        Dim tp, tl As Integer
        retDate = ""
        retTime = ""
        If Not MODCA_FindTriplet(d, pos, dEnd, &H62, tp, tl) OrElse tl < 17 Then Return
        ' THunYear: blank for 1900-1999, digit n for (20 + n) hundreds.
        Dim century As Integer = 1900
        Dim hun As Integer = MODCA_Digits(d, tp + 3, 1, dEnd)
        If hun >= 0 Then century = 2000 + hun * 100
        Dim yy As Integer = MODCA_Digits(d, tp + 4, 2, dEnd)
        Dim ddd As Integer = MODCA_Digits(d, tp + 6, 3, dEnd)
        If yy >= 0 AndAlso ddd >= 1 AndAlso ddd <= 366 Then
            retDate = New DateTime(century + yy, 1, 1).AddDays(ddd - 1).ToString("yyyy-MM-dd")
        End If
        Dim hh As Integer = MODCA_Digits(d, tp + 9, 2, dEnd)
        Dim mi As Integer = MODCA_Digits(d, tp + 11, 2, dEnd)
        Dim ss As Integer = MODCA_Digits(d, tp + 13, 2, dEnd)
        Dim hs As Integer = MODCA_Digits(d, tp + 15, 2, dEnd)
        If hh >= 0 AndAlso mi >= 0 AndAlso ss >= 0 AndAlso hs >= 0 Then
            retTime = Format(hh, "00") & ":" & Format(mi, "00") & ":" & Format(ss, "00") & "." & Format(hs, "00")
        End If
    End Sub

    ''' <summary>Colour Specification triplet (X'4E'): the colour space code (1 RGB, 4 CMYK, 6
    ''' highlight, 8 CIELAB, 64 standard OCA) and its component values, at least four (unused ones
    ''' 0).</summary>
    Private Function MODCA_GetColorSpec(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retColorSpace As Integer, ByRef retComponents As List(Of Integer)) As Boolean
        Dim tp, tl As Integer
        If retComponents Is Nothing Then retComponents = New List(Of Integer)
        retComponents.Clear()
        If Not MODCA_FindTriplet(d, pos, dEnd, &H4E, tp, tl) OrElse tl < 12 Then Return False
        Dim tEnd As Integer = tp + tl
        retColorSpace = d(tp + 3)
        Dim v As Integer = tp + 12
        Select Case retColorSpace
            Case 1, 4, 8
                Dim n As Integer = If(retColorSpace = 4, 4, 3)
                For i As Integer = 0 To n - 1
                    Dim nb As Integer = Math.Max(1, (d(tp + 8 + i) + 7) \ 8)
                    If retColorSpace = 8 AndAlso i > 0 Then
                        retComponents.Add(CInt(ArrayB_GetBigEndian(d, v, nb, tEnd, True)))
                    Else
                        retComponents.Add(CInt(ArrayB_GetBigEndian(d, v, nb, tEnd)))
                    End If
                    v += nb
                Next
            Case 6
                retComponents.Add(CInt(ArrayB_GetBigEndian(d, v, 2, tEnd)))
                retComponents.Add(CInt(ArrayB_GetBigEndian(d, v + 2, 1, tEnd)))
                retComponents.Add(CInt(ArrayB_GetBigEndian(d, v + 3, 1, tEnd)))
            Case &H40
                retComponents.Add(CInt(ArrayB_GetBigEndian(d, v, 1, tEnd)))
                retComponents.Add(CInt(ArrayB_GetBigEndian(d, v + 1, 1, tEnd)))
        End Select
        Do While retComponents.Count < 4
            retComponents.Add(0)
        Loop
        Return True
    End Function

    ''' <summary>Measurement Units triplet (X'4B'): units per inch on both axes.</summary>
    Private Function MODCA_GetMeasurementUnits(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retDpiX As Integer, ByRef retDpiY As Integer) As Boolean
        Dim tp, tl As Integer
        If Not MODCA_FindTriplet(d, pos, dEnd, &H4B, tp, tl) OrElse tl < 8 Then Return False
        retDpiX = MODCA_PerInch(d(tp + 2), ArrayB_GetBigEndian(d, tp + 4, 2, dEnd))
        retDpiY = MODCA_PerInch(d(tp + 3), ArrayB_GetBigEndian(d, tp + 6, 2, dEnd))
        Return True
    End Function

    ''' <summary>Object Area Size triplet (X'4C'): width and height in the area's units.</summary>
    Private Function MODCA_GetAreaSize(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer) As Boolean
        Dim tp, tl As Integer
        If Not MODCA_FindTriplet(d, pos, dEnd, &H4C, tp, tl) OrElse tl < 9 Then Return False
        retWidth = CInt(ArrayB_GetBigEndian(d, tp + 3, 3, dEnd))
        retHeight = CInt(ArrayB_GetBigEndian(d, tp + 6, 3, dEnd))
        Return True
    End Function

    ''' <summary>Object Offset (X'5A', a page index: paginated) or Object Byte Offset (X'2D', a
    ''' byte offset) of an object; -1 when neither is there.</summary>
    Private Function MODCA_GetObjectOffset(ByRef d() As Byte, ByVal pos As Integer, ByVal dEnd As Integer, ByRef retPaginated As Boolean) As Long
        Dim tp, tl As Integer
        retPaginated = False
        If MODCA_FindTriplet(d, pos, dEnd, &H5A, tp, tl) AndAlso tl >= 8 Then
            retPaginated = True
            Dim v As Long = ArrayB_GetBigEndian(d, tp + 4, 4, dEnd)
            If tl >= 12 Then v += ArrayB_GetBigEndian(d, tp + 8, 4, dEnd) << 32
            Return v
        End If
        If MODCA_FindTriplet(d, pos, dEnd, &H2D, tp, tl) AndAlso tl >= 6 Then
            Dim v As Long = ArrayB_GetBigEndian(d, tp + 2, 4, dEnd)
            If tl >= 10 Then v += ArrayB_GetBigEndian(d, tp + 6, 4, dEnd) << 32
            Return v
        End If
        Return -1
    End Function

    ''' <summary>The fields that open with an 8-byte token name and go on with triplets: the name
    ''' (a Fully Qualified Name X'01' in the triplets stands in for it), the start of the triplets
    ''' and the end of the data. False when the field holds no whole name.</summary>
    Private Function MODCA_NamedField(ByRef d() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retTriplets As Integer, ByRef retEnd As Integer) As Boolean
        Dim p As Integer = AFPfield_GetDataStart(d)
        retEnd = AFPfield_GetDataEnd(d, fieldLength)
        retName = modDC.ArrayB_GetString(d, p, Math.Min(8, retEnd - p))
        retTriplets = MODCA_TripletStart(d, Math.Min(p + 8, Math.Max(p, retEnd)), retEnd)
        Dim fqn As String = ""
        If MODCA_GetFQN(d, retTriplets, retEnd, &H1, fqn) Then retName = fqn
        Return retEnd - p >= 8
    End Function

    ''' <summary>Name, comment and time stamp of a begin field.</summary>
    Private Function MODCA_BeginField(ByRef d() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Dim t, e As Integer
        MODCA_BeginField = MODCA_NamedField(d, fieldLength, retName, t, e)
        retComment = MODCA_GetComment(d, t, e)
        MODCA_GetTimeStamp(d, t, e, retDate, retTime)
    End Function

    ''' <summary>Name of a field that carries only a name (and optional triplets).</summary>
    Private Function MODCA_NameOnly(ByRef d() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Dim t, e As Integer
        Return MODCA_NamedField(d, fieldLength, retName, t, e)
    End Function

#End Region

#Region "Begin and end fields"

    Public Function AFP_GetBPTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBFMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBIMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBGRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBBCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function
    Public Function AFP_GetBPSinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
    End Function

    ''' <summary>Begin Resource Group: name, comment, the document it belongs to (FQN X'83',
    ''' Begin Document Reference) and time stamp.</summary>
    Public Function AFP_GetBRGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDocName As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Dim t, e As Integer
        AFP_GetBRGinfo_Bytes = MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
        MODCA_NamedField(fieldData, fieldLength, "", t, e)
        retDocName = ""
        MODCA_GetFQN(fieldData, t, e, &H83, retDocName)
    End Function

    ''' <summary>Begin Document Index: name, the indexed document (FQN X'83'), comment, time
    ''' stamp.</summary>
    Public Function AFP_GetBDIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retDocName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String) As Boolean
        Return AFP_GetBRGinfo_Bytes(fieldData, fieldLength, retName, retComment, retDocName, retDate, retTime)
    End Function

    Public Function AFP_GetBOGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, "", "")
    End Function
    Public Function AFP_GetBCAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, "", "")
    End Function
    Public Function AFP_GetBDGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String) As Boolean
        Return MODCA_BeginField(fieldData, fieldLength, retName, retComment, "", "")
    End Function

    ''' <summary>Begin Resource: name, resource type (Resource Object Type triplet X'21') as text
    ''' and as its code (0 when the triplet is missing).</summary>
    Public Function AFP_GetBRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retType As String, ByRef retTypeCode As Integer) As Boolean
        Dim t, e, tp, tl As Integer
        AFP_GetBRinfo_Bytes = MODCA_NamedField(fieldData, fieldLength, retName, t, e)
        retTypeCode = 0
        retType = ""
        If MODCA_FindTriplet(fieldData, t, e, &H21, tp, tl) AndAlso tl >= 3 Then
            retTypeCode = fieldData(tp + 2)
            retType = AFP_GetResourceTypeString(retTypeCode)
        End If
    End Function

    ''' <summary>Begin Page: name, the medium map that lays it out (FQN X'8D'), its page number in
    ''' that medium map (X'56') and the Page Position repeating group that places it
    ''' (X'81'); the numbers are 0 when the triplets are missing.</summary>
    Public Function AFP_GetBPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retMediumMap As String, ByRef retMMpageNum As Integer, ByRef retPGPrepeatGroup As Integer) As Boolean
        Dim t, e, tp, tl As Integer
        AFP_GetBPGinfo_Bytes = MODCA_NamedField(fieldData, fieldLength, retName, t, e)
        retMediumMap = ""
        retMMpageNum = 0
        retPGPrepeatGroup = 0
        MODCA_GetFQN(fieldData, t, e, &H8D, retMediumMap)
        If MODCA_FindTriplet(fieldData, t, e, &H56, tp, tl) AndAlso tl >= 6 Then retMMpageNum = CInt(ArrayB_GetBigEndian(fieldData, tp + 2, 4, e))
        If MODCA_FindTriplet(fieldData, t, e, &H81, tp, tl) AndAlso tl >= 3 Then retPGPrepeatGroup = fieldData(tp + 2)
    End Function

    ''' <summary>Begin Named Page Group: name and medium map (FQN X'8D').</summary>
    Public Function AFP_GetBNGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retMediumMap As String) As Boolean
        Dim t, e As Integer
        AFP_GetBNGinfo_Bytes = MODCA_NamedField(fieldData, fieldLength, retName, t, e)
        retMediumMap = ""
        MODCA_GetFQN(fieldData, t, e, &H8D, retMediumMap)
    End Function

    ''' <summary>Begin Object Container: name, comment, time stamp, the object's size in bytes
    ''' (Object Byte Extent X'57', 0 when missing) and its registered object type identifier
    ''' (Object Classification X'10') as hex, DER tag and length included
    ''' ("06072B12000401010E").</summary>
    Public Function AFP_GetBOCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String, ByRef retComment As String, ByRef retDate As String, ByRef retTime As String, ByRef retByteCount As Integer, ByRef retTypeOID As String) As Boolean
        Dim t, e, tp, tl As Integer
        AFP_GetBOCinfo_Bytes = MODCA_BeginField(fieldData, fieldLength, retName, retComment, retDate, retTime)
        MODCA_NamedField(fieldData, fieldLength, "", t, e)
        retByteCount = 0
        retTypeOID = ""
        If MODCA_FindTriplet(fieldData, t, e, &H57, tp, tl) AndAlso tl >= 6 Then retByteCount = CInt(Math.Min(ArrayB_GetBigEndian(fieldData, tp + 2, 4, e), Integer.MaxValue))
        If MODCA_FindTriplet(fieldData, t, e, &H10, tp, tl) AndAlso tl >= 10 Then
            ' RegObjId: 16 bytes holding the DER-coded OID (X'06', length, value) padded with zeros.
            Dim oidPos As Integer = tp + 8
            If fieldData(oidPos) = &H6 AndAlso oidPos + 1 < e Then
                retTypeOID = MODCA_Hex(fieldData, oidPos, Math.Min(2 + fieldData(oidPos + 1), 16), Math.Min(e, tp + tl))
            End If
        End If
    End Function

    Public Function AFP_GetBSGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetESGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetERinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBAGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEAGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBIIinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEIIinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBMMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEMMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEFMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEOGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBFGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEFGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEDGinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBPMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEPMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBDMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEDMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBDXinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEDXinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBCFinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetECFinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBFNinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEFNinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetBCPinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetECPinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function
    Public Function AFP_GetEPSinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function

    ''' <summary>Invoke Data Map: the name of the data map to use.</summary>
    Public Function AFP_GetIDMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, -1, retName)
    End Function

    ''' <summary>Invoke Medium Map: the name of the medium map to use (a Begin Medium Map
    ''' Reference, FQN X'8D', or a full name X'01' stands in for the token name).</summary>
    Public Function AFP_GetIMMinfo_Bytes(ByRef fieldData() As Byte, ByRef retName As String) As Boolean
        Dim t, e As Integer
        AFP_GetIMMinfo_Bytes = MODCA_NamedField(fieldData, -1, retName, t, e)
        MODCA_GetFQN(fieldData, t, e, &H8D, retName)
    End Function

    Public Function AFP_GetEPTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetBPFinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetBDTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEDTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEPFinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetERGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEIMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEGRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEDIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetENGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEOCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    Public Function AFP_GetEMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function
    ''' <summary>End Colour Attribute Table; the explorer also reads End Bar Code Object with
    ''' it, both carry just a name.</summary>
    Public Function AFP_GetECAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef retName As String) As Boolean
        Return MODCA_NameOnly(fieldData, fieldLength, retName)
    End Function

#End Region

End Class
