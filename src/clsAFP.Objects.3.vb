' clsAFP: fonts (FOCA): coded fonts, code pages and font character sets, as the renderer
' loads them (AFP2DC_GetAFPfont_FromFontName_v4) and the explorer's context menu looks at them.
Partial Class clsAFP

    ''' <summary>The data (after the field's header) of the field.</summary>
    Private Function AFPobj_FieldData(ByVal fileNumber As Long, ByRef fieldRef As AFPobj_FieldRef) As Byte()
        Dim fieldBytes() As Byte = AFPobj_FieldBytes(fileNumber, fieldRef)
        Dim s As Integer = AFPfield_GetDataStart(fieldBytes)
        Dim fieldData(Math.Max(AFPfield_GetDataEnd(fieldBytes, -1) - s, 0) - 1) As Byte
        Array.Copy(fieldBytes, s, fieldData, 0, fieldData.Length)
        Return fieldData
    End Function

    ''' <summary>Reads the object at afpFileOffset, or, when the offset is below 1, the resource of
    ''' the name and type in the file (nameIsEBCDIC tells the name's code).</summary>
    Private Function AFPobj_ReadResourceObject(ByVal afpFileName As String, ByVal fNum As Long, ByVal afpFileOffset As Long, ByVal resName As String, ByVal nameIsEBCDIC As Boolean, ByVal resType As Integer, ByRef retFields As List(Of AFPobj_FieldRef)) As Boolean
        Dim nextOffset As Long
        If afpFileOffset < 1 Then
            Dim res As New AFPobj_Resource
            Dim resFile As String = ""
            If nameIsEBCDIC Then resName = AFP_ebcdic2ascii_String(AFPobj_TrimName(resName))
            If Not AFPobj_FindResource(afpFileName, resName, resFile, res, "", False, resType) Then Return False
            afpFileOffset = res.ObjOffset
        End If
        AFPobj_ReadObject(fNum, afpFileOffset, retFields, nextOffset)
        Return retFields.Count > 0 AndAlso AFPobj_ResTypeOfBegin(retFields(0).FieldType) = resType
    End Function

#Region "Coded fonts and code pages"

    ''' <summary>The code page and font character set names (EBCDIC, as in the CFI) of the coded
    ''' font at afpFileOffset (its BCF or BRS; below 1: the coded font of that name in the file),
    ''' from its first Coded Font Index entry, with its section number (double-byte fonts); the
    ''' arrays get the names of every entry.</summary>
    Public Function AFPread_GetCodedFontInfo(ByVal afpFileName As String, ByVal codedFontName As String, ByRef retCodePageName As String, ByRef retCharSetName As String, ByRef retCodePageNames() As String, ByRef retCharSetNames() As String, ByVal nameIsEBCDIC As Boolean, ByVal afpFileOffset As Long, Optional ByVal openFileNumber As Long = -1, Optional ByRef retSection As Integer = 0) As Boolean
        Dim fNum As Long
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim groupLen As Integer = 25
        Dim entries As New List(Of Byte())
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            If Not AFPobj_ReadResourceObject(afpFileName, fNum, afpFileOffset, codedFontName, nameIsEBCDIC, &H42, fields) Then Return False
            For Each fr As AFPobj_FieldRef In fields
                Dim d() As Byte
                If fr.FieldType = &HD3A78A Then 'CFC: length of the CFI entries
                    d = AFPobj_FieldData(fNum, fr)
                    If d.Length > 0 AndAlso d(0) >= 17 Then groupLen = d(0)
                ElseIf fr.FieldType = &HD38C8A Then 'CFI
                    d = AFPobj_FieldData(fNum, fr)
                    For p As Integer = 0 To d.Length - groupLen Step groupLen
                        Dim entry(groupLen - 1) As Byte
                        Array.Copy(d, p, entry, 0, groupLen)
                        entries.Add(entry)
                    Next
                End If
            Next
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        If entries.Count = 0 Then Return False
        ReDim retCodePageNames(entries.Count - 1)
        ReDim retCharSetNames(entries.Count - 1)
        For i As Integer = 0 To entries.Count - 1
            retCharSetNames(i) = modDC.ArrayB_GetString(entries(i), 0, 8)
            retCodePageNames(i) = modDC.ArrayB_GetString(entries(i), 8, 8)
        Next
        retCharSetName = retCharSetNames(0)
        retCodePageName = retCodePageNames(0)
        retSection = If(groupLen >= 25, entries(0)(24), 0)
        Return True
    End Function

    ''' <summary>The characters of the code page at afpFileOffset (its BCP or BRS): graphic
    ''' character IDs (EBCDIC, 8 characters) with their code points, the code points of the default
    ''' and the space character, whether it is a double-byte code page, the bytes of a code point,
    ''' the lowest and highest code point in hex and the highest as a number. A double-byte code
    ''' page gives only the code points of section dbcsSection when that is not 0.</summary>
    Public Function AFPread_GetCodePageInfo_v2(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retGCGIDs() As String, ByRef retCodePoints() As Integer, ByRef retFirstCodePoint As String, ByRef retDefaultCharVal As Integer, ByRef retIsDBCS As Boolean, ByRef retBytesPerCodePoint As Integer, ByRef retSpaceCharVal As Integer, ByRef retLastCodePoint As String, ByRef retMaxCodePoint As Integer, ByVal dbcsSection As UInteger, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim cpc() As Byte = Nothing
        Dim cpi As New List(Of Byte)
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            If Not AFPobj_ReadResourceObject(afpFileName, fNum, afpFileOffset, "", False, &H41, fields) Then Return False
            For Each fr As AFPobj_FieldRef In fields
                If fr.FieldType = &HD3A787 Then cpc = AFPobj_FieldData(fNum, fr) 'CPC
                If fr.FieldType = &HD38C87 Then cpi.AddRange(AFPobj_FieldData(fNum, fr)) 'CPI
            Next
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try

        ' The CPC gives the default character's ID, the entry length (10 single-byte, 11
        ' double-byte) and the space character's section and code point.
        Dim groupLen As Integer = 10
        Dim defaultGCGID As String = ""
        retSpaceCharVal = &H40
        If cpc IsNot Nothing AndAlso cpc.Length >= 12 Then
            defaultGCGID = modDC.ArrayB_GetString(cpc, 0, 8)
            If cpc(9) = 11 Then groupLen = 11
            retSpaceCharVal = cpc(11)
            If groupLen = 11 Then retSpaceCharVal = CInt(cpc(10)) * 256 + cpc(11)
        End If
        retIsDBCS = (groupLen = 11)
        retBytesPerCodePoint = groupLen - 9

        Dim names As New List(Of String)
        Dim points As New List(Of Integer)
        Dim cpiBytes() As Byte = cpi.ToArray
        For p As Integer = 0 To cpiBytes.Length - groupLen Step groupLen
            Dim codePoint As Integer = CInt(ArrayB_GetBigEndian(cpiBytes, p + 9, retBytesPerCodePoint))
            If retIsDBCS And dbcsSection <> 0 And (codePoint >> 8) <> dbcsSection Then Continue For
            names.Add(modDC.ArrayB_GetString(cpiBytes, p, 8))
            points.Add(codePoint)
        Next
        If names.Count = 0 Then
            ReDim retGCGIDs(0)
            ReDim retCodePoints(0)
            Return False
        End If
        retGCGIDs = names.ToArray
        retCodePoints = points.ToArray
        retMaxCodePoint = points.Max
        Dim hexDigits As Integer = 2 * retBytesPerCodePoint
        retFirstCodePoint = Right(New String("0"c, hexDigits) & Hex(points.Min), hexDigits)
        retLastCodePoint = Right(New String("0"c, hexDigits) & Hex(retMaxCodePoint), hexDigits)
        Dim defIdx As Integer = names.IndexOf(defaultGCGID)
        retDefaultCharVal = If(defIdx >= 0, points(defIdx), retSpaceCharVal)
        Return True
    End Function

#End Region

#Region "Font character sets"

    ''' <summary>The fields of a font character set (BFN ... EFN) as its members read them.</summary>
    Private Class AFPobj_Font
        Public BFN As Byte() = New Byte() {}
        Public FNC As Byte() = New Byte() {}
        Public FND As Byte() = New Byte() {}
        Public FNO As Byte() = New Byte() {}
        Public FNP As Byte() = New Byte() {}
        Public FNI As Byte() = Nothing         'the first FNI: the characters of the first orientation
        Public FNM As New List(Of Byte)
        Public FNGstarts As New List(Of Long)  'file offset of each FNG's data
        Public FNGlengths As New List(Of Integer)
        Public Complete As Boolean
    End Class

    ''' <summary>The font character set whose BFN (or BRS) is at afpFileOffset, read from the open
    ''' file openFileNumber, else from afpFileName; its BFN is empty when there is none.</summary>
    Private Function AFPobj_ReadFont(ByVal afpFileName As String, ByVal openFileNumber As Long, ByVal afpFileOffset As Long) As AFPobj_Font
        Dim theFont As New AFPobj_Font
        Dim fNum As Long
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return theFont
        Try
            theFont.Complete = AFPobj_ReadObject(fNum, afpFileOffset, fields, nextOffset)
            If fields.Count = 0 OrElse fields(0).FieldType <> &HD3A889 Then
                theFont.Complete = False
                Return theFont
            End If
            For Each fr As AFPobj_FieldRef In fields
                Select Case fr.FieldType
                    Case &HD3A889 : theFont.BFN = AFPobj_FieldData(fNum, fr)
                    Case &HD3A789 : theFont.FNC = AFPobj_FieldData(fNum, fr)
                    Case &HD3A689 : theFont.FND = AFPobj_FieldData(fNum, fr)
                    Case &HD3AE89 : If theFont.FNO.Length = 0 Then theFont.FNO = AFPobj_FieldData(fNum, fr)
                    Case &HD3AC89 : If theFont.FNP.Length = 0 Then theFont.FNP = AFPobj_FieldData(fNum, fr)
                    Case &HD38C89 : If theFont.FNI Is Nothing Then theFont.FNI = AFPobj_FieldData(fNum, fr)
                    Case &HD3A289 : theFont.FNM.AddRange(AFPobj_FieldData(fNum, fr))
                    Case &HD3EE89
                        Dim fngBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                        Dim s As Integer = AFPfield_GetDataStart(fngBytes)
                        theFont.FNGstarts.Add(fr.Offset + s)
                        theFont.FNGlengths.Add(AFPfield_GetDataEnd(fngBytes, -1) - s)
                End Select
            Next
            If theFont.FNI Is Nothing Then theFont.FNI = New Byte() {}
            Return theFont
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
    End Function

    ''' <summary>File offset of a byte of the font's pattern data (the FNG fields joined), -1 when
    ''' it is past their end.</summary>
    Private Function AFPobj_FNGfileOffset(ByVal theFont As AFPobj_Font, ByVal patternOffset As Long) As Long
        For i As Integer = 0 To theFont.FNGstarts.Count - 1
            If patternOffset < theFont.FNGlengths(i) Then Return theFont.FNGstarts(i) + patternOffset
            patternOffset = patternOffset - theFont.FNGlengths(i)
        Next
        Return -1
    End Function

    ''' <summary>What the font character set at afpFileOffset (its BFN or BRS) holds: the typeface
    ''' (FND, EBCDIC), resolution, pattern technology (5 raster, 30 CID-keyed, 31 Type 1), largest
    ''' character box and unit bases (FNC), file offset of the pattern data (FNG), number of
    ''' characters (FNI), name (BFN), underscore and largest ascender and descender (FNP), nominal
    ''' vertical size (FND, in its units), space increment and the uniform character increment and
    ''' baseline offset when the font has them (FNO, else 0), index of the space character SP010000
    ''' (-1 when none), number of patterns (FNM), character set and typeface IDs (FND).
    ''' retFontOK tells that the font was read to its EFN.</summary>
    Public Function AFPread_GetObjectInfo_BFN(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retTypeFaceName As String, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retTechnology As Byte,
                                              ByRef retMaxBoxW As Integer, ByRef retMaxBoxH As Integer, ByRef retXunitBase As Integer, ByRef retYunitBase As Integer, ByRef retPatternDataOffset As Long, ByRef retNumChars As Integer, ByRef retCharSetName As String,
                                              ByRef retULpos As Integer, ByRef retULwidth As Double, ByRef retMaxAscender As Integer, ByRef retMaxDescender As Integer, ByRef retNomVSize As Double,
                                              ByRef retSpaceCharInc As Integer, ByRef retUniformCharInc As Integer, ByRef retSpaceCharIndex As Integer, ByRef retUniformBLoffset As Integer, ByRef retNumPatterns As Integer,
                                              ByRef retGCSGID As Integer, ByRef retFGID As Integer, Optional ByVal openFileNumber As Long = -1, Optional ByRef retFontOK As Boolean = False) As Boolean
        Dim theFont As AFPobj_Font = AFPobj_ReadFont(afpFileName, openFileNumber, afpFileOffset)
        retFontOK = False
        If theFont.BFN.Length = 0 Then Return False
        retCharSetName = If(theFont.BFN.Length >= 8, modDC.ArrayB_GetString(theFont.BFN, 0, 8), "")

        Dim fnc() As Byte = theFont.FNC
        Dim fniLen As Integer = 28
        If fnc.Length >= 22 Then
            retTechnology = fnc(1)
            retXunitBase = fnc(4)
            retYunitBase = fnc(5)
            retDPIx = MODCA_PerInch(fnc(4), ArrayB_GetBigEndian(fnc, 6, 2))
            retDPIy = MODCA_PerInch(fnc(5), ArrayB_GetBigEndian(fnc, 8, 2))
            retMaxBoxW = CInt(ArrayB_GetBigEndian(fnc, 10, 2))
            retMaxBoxH = CInt(ArrayB_GetBigEndian(fnc, 12, 2))
            If fnc(15) >= 28 Then fniLen = fnc(15)
            If fnc(21) >= 8 Then retNumPatterns = theFont.FNM.Count \ fnc(21) Else retNumPatterns = theFont.FNM.Count \ 8
        End If

        Dim fnd() As Byte = theFont.FND
        If fnd.Length >= 38 Then
            retTypeFaceName = modDC.ArrayB_GetString(fnd, 0, 32)
            retNomVSize = ArrayB_GetBigEndian(fnd, 36, 2)
        End If
        If fnd.Length >= 80 Then
            retGCSGID = CInt(ArrayB_GetBigEndian(fnd, 76, 2))
            retFGID = CInt(ArrayB_GetBigEndian(fnd, 78, 2))
        End If

        Dim fnp() As Byte = theFont.FNP
        If fnp.Length >= 22 Then
            retMaxAscender = ArrayB_GetBigEndian(fnp, 6, 2, , True)
            retMaxDescender = ArrayB_GetBigEndian(fnp, 8, 2, , True)
            retULwidth = ArrayB_GetBigEndian(fnp, 17, 2) + fnp(19) / 256.0
            retULpos = ArrayB_GetBigEndian(fnp, 20, 2, , True)
        End If

        ' The first FNO entry (character rotation 0): flags X'10' uniform baseline offset, X'08'
        ' uniform character increment.
        Dim fno() As Byte = theFont.FNO
        retUniformCharInc = 0
        retUniformBLoffset = 0
        If fno.Length >= 26 Then
            retSpaceCharInc = CInt(ArrayB_GetBigEndian(fno, 8, 2))
            If (fno(12) And &H8) <> 0 Then retUniformCharInc = CInt(ArrayB_GetBigEndian(fno, 20, 2))
            If (fno(12) And &H10) <> 0 Then retUniformBLoffset = ArrayB_GetBigEndian(fno, 4, 2, , True)
        End If

        Dim fni() As Byte = theFont.FNI
        retNumChars = fni.Length \ fniLen
        retSpaceCharIndex = -1
        Dim spaceGCGID As String = AFP_ascii2ebcdic_String("SP010000")
        For i As Integer = 0 To retNumChars - 1
            If modDC.ArrayB_GetString(fni, i * fniLen, 8) = spaceGCGID Then
                retSpaceCharIndex = i
                Exit For
            End If
        Next
        retPatternDataOffset = If(theFont.FNGstarts.Count > 0, theFont.FNGstarts(0), 0)
        retFontOK = theFont.Complete
        Return True
    End Function

    ''' <summary>The characters of the first orientation of the font character set at
    ''' afpFileOffset (its BFN or BRS), from its FNI, with their pattern's box (columns, rows, FNM)
    ''' and the file offset of the pattern's data (an outline font's characters share the offset
    ''' of its data; -1 when there is no pattern); onlyCharName (EBCDIC) gives just that
    ''' character.</summary>
    Public Function AFPread_GetObjectInfo_BFN_Chars_Indexed(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByVal onlyCharName As String,
                                                            ByRef retCharNames() As String, ByRef retOffsets() As Long, ByRef retNumCols() As Integer, ByRef retNumRows() As Integer,
                                                            ByRef retAspaces() As Integer, ByRef retBspaces() As Integer, ByRef retCspaces() As Integer, ByRef retBLoffsets() As Integer, ByRef retIncrements() As Integer,
                                                            ByRef retAscenders() As Integer, ByRef retDescenders() As Integer, ByRef retCount As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim theFont As AFPobj_Font = AFPobj_ReadFont(afpFileName, openFileNumber, afpFileOffset)
        retCount = 0
        If theFont.BFN.Length = 0 Then Return False

        Dim fniLen As Integer = 28, fnmLen As Integer = 8
        If theFont.FNC.Length >= 22 Then
            If theFont.FNC(15) >= 28 Then fniLen = theFont.FNC(15)
            If theFont.FNC(21) >= 8 Then fnmLen = theFont.FNC(21)
        End If
        Dim fni() As Byte = theFont.FNI
        Dim fnm() As Byte = theFont.FNM.ToArray
        Dim numPatterns As Integer = fnm.Length \ fnmLen
        Dim numChars As Integer = fni.Length \ fniLen
        ReDim retCharNames(Math.Max(numChars, 1) - 1), retOffsets(Math.Max(numChars, 1) - 1)
        ReDim retNumCols(Math.Max(numChars, 1) - 1), retNumRows(Math.Max(numChars, 1) - 1)
        ReDim retAspaces(Math.Max(numChars, 1) - 1), retBspaces(Math.Max(numChars, 1) - 1), retCspaces(Math.Max(numChars, 1) - 1)
        ReDim retBLoffsets(Math.Max(numChars, 1) - 1), retIncrements(Math.Max(numChars, 1) - 1)
        ReDim retAscenders(Math.Max(numChars, 1) - 1), retDescenders(Math.Max(numChars, 1) - 1)
        For i As Integer = 0 To numChars - 1
            Dim p As Integer = i * fniLen
            Dim charName As String = modDC.ArrayB_GetString(fni, p, 8)
            If onlyCharName <> "" AndAlso charName <> onlyCharName Then Continue For
            Dim n As Integer = retCount
            retCharNames(n) = charName
            retIncrements(n) = CInt(ArrayB_GetBigEndian(fni, p + 8, 2))
            retAscenders(n) = ArrayB_GetBigEndian(fni, p + 10, 2, , True)
            retDescenders(n) = ArrayB_GetBigEndian(fni, p + 12, 2, , True)
            retAspaces(n) = ArrayB_GetBigEndian(fni, p + 18, 2, , True)
            retBspaces(n) = CInt(ArrayB_GetBigEndian(fni, p + 20, 2))
            retCspaces(n) = ArrayB_GetBigEndian(fni, p + 22, 2, , True)
            retBLoffsets(n) = ArrayB_GetBigEndian(fni, p + 26, 2, , True)
            Dim fnmIdx As Integer = CInt(ArrayB_GetBigEndian(fni, p + 16, 2))
            retOffsets(n) = -1
            If numPatterns = 0 Then
                If theFont.FNGstarts.Count > 0 Then retOffsets(n) = theFont.FNGstarts(0)
            ElseIf fnmIdx < numPatterns Then
                retNumCols(n) = CInt(ArrayB_GetBigEndian(fnm, fnmIdx * fnmLen, 2)) + 1
                retNumRows(n) = CInt(ArrayB_GetBigEndian(fnm, fnmIdx * fnmLen + 2, 2)) + 1
                retOffsets(n) = AFPobj_FNGfileOffset(theFont, ArrayB_GetBigEndian(fnm, fnmIdx * fnmLen + 4, 4))
            End If
            retCount = retCount + 1
        Next
        Return retCount > 0
    End Function

#End Region

End Class
