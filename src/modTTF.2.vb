Option Strict Off
Option Explicit On

Partial Module modTTF
	
	'Windows message that a font is added/removed to/from the system:

#Region "TTF Internal functions of table CMAP - get CMAP info from table"

	Private Sub TTF_GetCMAPsubTableInfo_Format4(ByRef cmapBytes As Byte(), ByVal cmapSubTablePos As Integer, ByRef cmapSubTableVersion As Integer, ByRef cmapSubTableGlyphIndex() As Integer, ByRef cmapSubTableIndexMax As Integer)

		Dim cmapSubTableLength As Integer = TTF_4BytesToINT(0, 0, cmapBytes(2 + cmapSubTablePos), cmapBytes(3 + cmapSubTablePos), 0)
		cmapSubTableVersion = TTF_4BytesToINT(0, 0, cmapBytes(4 + cmapSubTablePos), cmapBytes(5 + cmapSubTablePos), 0)

		Dim cmapHighestIndex As Integer = UBound(cmapBytes)
		Dim segCount2 As Integer = TTF_4BytesToINT(0, 0, cmapBytes(6 + cmapSubTablePos), cmapBytes(7 + cmapSubTablePos), 0)
		Dim segCount As Integer = segCount2 \ 2
		Dim searchRange As Integer = TTF_4BytesToINT(0, 0, cmapBytes(8 + cmapSubTablePos), cmapBytes(9 + cmapSubTablePos), 0)
		Dim entrySelector As Integer = TTF_4BytesToINT(0, 0, cmapBytes(10 + cmapSubTablePos), cmapBytes(11 + cmapSubTablePos), 0)
		Dim rangeShift As Integer = TTF_4BytesToINT(0, 0, cmapBytes(12 + cmapSubTablePos), cmapBytes(13 + cmapSubTablePos), 0)

		Dim endCode(0 To segCount - 1) As Integer
		Dim endCodeHIGHEST As Integer
		Dim startCode(0 To segCount - 1) As Integer
		Dim idDelta(0 To segCount - 1) As Integer
		Dim idRangeOffset(0 To segCount - 1) As Integer

		Dim cmapPtr As Integer = 14 + cmapSubTablePos
		Dim s As Integer
		Dim i As Integer
		Dim card As Integer

		'Read in endCode segment values...
		For i = 0 To segCount - 1
			endCode(i) = TTF_4BytesToINT(0, 0, cmapBytes(cmapPtr + (i * 2)), cmapBytes(cmapPtr + (i * 2) + 1), 0)
			If endCode(i) > endCodeHIGHEST And endCode(i) <> 65535 Then
				endCodeHIGHEST = endCode(i)
			End If
		Next i
		cmapPtr = cmapPtr + (segCount * 2) 'Skip to startCode segment...
		cmapPtr = cmapPtr + 2 'Skip "reserved pad"...
		'Read in startCode segment values...
		For i = 0 To segCount - 1
			startCode(i) = TTF_4BytesToINT(0, 0, cmapBytes(cmapPtr + (i * 2)), cmapBytes(cmapPtr + (i * 2) + 1), 0)
		Next i
		cmapPtr = cmapPtr + (segCount * 2) 'Skip to idDelta segment...
		'Read in idDelta segment values...
		For i = 0 To segCount - 1
			idDelta(i) = TTF_4BytesToINT(0, 0, cmapBytes(cmapPtr + (i * 2)), cmapBytes(cmapPtr + (i * 2) + 1), 0)
		Next i
		cmapPtr = cmapPtr + (segCount * 2) 'Skip to idRangeOffset segment...
		'Read in idRangeOffset segment values...
		For i = 0 To segCount - 1
			idRangeOffset(i) = TTF_4BytesToINT(0, 0, cmapBytes(cmapPtr + (i * 2)), cmapBytes(cmapPtr + (i * 2) + 1), 0)
			'Set pointer of glyphIndexArray, for current segment...
			If idRangeOffset(i) Then
				idRangeOffset(i) = idRangeOffset(i) + cmapPtr + (i * 2) 'Move pointer to glyphIndexArray
			End If
		Next i
		cmapPtr = cmapPtr + (segCount * 2)
		'Fill in the cmapGlyphIndexArray...
		cmapSubTableIndexMax = endCodeHIGHEST
		ReDim cmapSubTableGlyphIndex(0 To cmapSubTableIndexMax)
		For s = 0 To segCount - 1
			If idRangeOffset(s) Then
				If startCode(s) = 65535 Then GoTo abortGlyphIndexArrayFill

				Dim j As Integer = 0
				For i = 0 To endCode(s) - startCode(s)
					card = TTF_4BytesToINT(0, 0, cmapBytes(idRangeOffset(s) + (i * 2)), cmapBytes(idRangeOffset(s) + (i * 2) + 1), 0)
					If card Then 'Don't compute anything if glyph index value is 0 (i.e. not valid)...
						card = (card + idDelta(s)) Mod 65536
					End If
					cmapSubTableGlyphIndex(startCode(s) + j) = card
					j += 1
				Next i
			Else
				If startCode(s) = 65535 Then GoTo abortGlyphIndexArrayFill
				For i = 0 To endCode(s) - startCode(s)
					card = (startCode(s) + i + idDelta(s)) Mod 65536
					cmapSubTableGlyphIndex(startCode(s) + i) = card
				Next i
			End If
		Next s
abortGlyphIndexArrayFill:
	End Sub

	Private Sub TTF_GetCMAPsubtableInfo_CorrectChar(ByRef inpGlyphIndexArray() As Integer, ByVal checkASCII As Integer, ByVal checkUNICODE As Integer)
		If inpGlyphIndexArray.Length > checkASCII Then
			If inpGlyphIndexArray(checkASCII) <= 0 Then 'Char with checkASCII code is not defined?
				'...then copy char contained behind checkUNICODE:
				If inpGlyphIndexArray.Length > checkUNICODE Then
					inpGlyphIndexArray(checkASCII) = inpGlyphIndexArray(checkUNICODE)
				End If
			End If
		End If
	End Sub

	Private Sub TTF_GetCMAPsubTableInfo_Format6(ByRef cmapBytes As Byte(), ByVal cmapSubTablePos As Integer, ByRef cmapSubTableVersion As Integer, ByRef cmapSubTableGlyphIndex() As Integer, ByRef cmapSubTableIndexMax As Integer)

		Dim cmapSubTableLength As Integer = TTF_4BytesToINT(0, 0, cmapBytes(2 + cmapSubTablePos), cmapBytes(3 + cmapSubTablePos), 0)
		cmapSubTableVersion = TTF_4BytesToINT(0, 0, cmapBytes(4 + cmapSubTablePos), cmapBytes(5 + cmapSubTablePos), 0)

		Dim cmapFirstCode As Integer = TTF_4BytesToINT(0, 0, cmapBytes(6 + cmapSubTablePos), cmapBytes(7 + cmapSubTablePos), 0)
		Dim cmapEntriesCount As Integer = TTF_4BytesToINT(0, 0, cmapBytes(8 + cmapSubTablePos), cmapBytes(9 + cmapSubTablePos), 0)

		ReDim cmapSubTableGlyphIndex(0 To cmapFirstCode + cmapEntriesCount - 1)
		Dim cmapSubTablePtr As Integer = 10 + cmapSubTablePos
		Dim i As Integer
		For i = 0 To cmapEntriesCount - 1
			cmapSubTableGlyphIndex(i + cmapFirstCode) = TTF_4BytesToINT(0, 0, cmapBytes(cmapSubTablePtr + (i * 2)), cmapBytes(cmapSubTablePtr + (i * 2) + 1), 0)
		Next i
		cmapSubTableIndexMax = cmapFirstCode + cmapEntriesCount - 1
	End Sub

#End Region

#Region "TTF Internal functions of table GLYF"

	Public Sub TTF_GetGLYFinfo(ByRef glyfBytes As Byte()) 'Pointer to array containing data of TrueType-Table "GLYF" (do not use this sub to modify any glyph data!)
		Exit Sub
		'Not used for now!

		Dim lowestItem As Integer
		Dim highestItem As Integer = -1
		Dim testByte As Integer
		Dim testPtr As Integer
		On Error Resume Next
		highestItem = UBound(glyfBytes)
		On Error GoTo 0
		If highestItem < 1 Or (highestItem + 1) Mod 10 <> 0 Then Exit Sub
		lowestItem = LBound(glyfBytes)
		Dim yMin As Integer
		Dim xMin As Integer
		Dim yMax As Integer
		Dim xMax As Integer
		Dim numofContours As Integer
		Dim loopCount As Integer
		Dim byteCount As Integer
		Dim i As Integer = 0

nextGlyph:
		If i > glyfBytes.Length - 9 Then Exit Sub
		numOfContours = TTF_4BytesToINT(0, 0, glyfBytes(i + 0 + 0), glyfBytes(i + 0 + 1), 0) 'Number of contours in the glyph...
		xMin = TTF_4BytesToINT(0, 0, glyfBytes(i + 2 + 0), glyfBytes(i + 2 + 1), 16) 'xMin - minimal x-coordinate of the current glyph...
		yMin = TTF_4BytesToINT(0, 0, glyfBytes(i + 4 + 0), glyfBytes(i + 4 + 1), 16) 'yMin - minimal y-coordinate of the current glyph...
		xMax = TTF_4BytesToINT(0, 0, glyfBytes(i + 6 + 0), glyfBytes(i + 6 + 1), 16) 'xMax - maximal x-coordinate of the current glyph...
		yMax = TTF_4BytesToINT(0, 0, glyfBytes(i + 8 + 0), glyfBytes(i + 8 + 1), 16) 'yMax - maximal y-coordinate of the current glyph...

		i = i + 10 'Header has 10 Bytes!
		i = i + (numofContours * 2) 'Each contour is specified by an unsigned short integer...
		byteCount = TTF_4BytesToINT(0, 0, glyfBytes(i + 0), glyfBytes(i + 1), 0) 'First byte of "TrueType Hinting instructions" for current glyph...
		i = i + 2 'Skip "TrueType Hinting instructions"...
		i = i + byteCount 'First byte is number of following bytes...

		GoTo nextGlyph
	End Sub

#End Region

#Region "TTF Internal functions of table HHEA - build / read out data"

	Public Sub TTF_BuildTable_HHEA( _
		ByRef hheaBytes As Byte(), _
		ByVal hheaAscender_FUnits As Integer, _
		ByVal hheaDescender_FUnits As Integer, _
		ByVal hheaLineGap_FUnits As Integer, _
		ByVal hheaMaxAdvWidth_FUnits As Integer, _
		ByVal hheaMinLeftSideBearing_FUnits As Integer, _
		ByVal hheaMinRightSideBearing_FUnits As Integer, _
		ByVal hheaMaxExtentX_FUnits As Integer, _
		ByVal hheaCaretSlopeRise As Integer, _
		ByVal hheaCaretSlopeRun As Integer, _
		ByVal hheaHMetricCount As Integer _
	)

		Const hheaLen As Integer = 36
		ReDim hheaBytes(0 To hheaLen - 1)

		Dim hheaVersion As Double = 1.0
		Dim hheaTemp(3) As Byte
		TTF_DoubleToFIXED_Bytes(hheaVersion, hheaTemp)
		Array.Copy(hheaTemp, 0, hheaBytes, 0, 4)

		'Ascender (Position 4, 2 Bytes, SHORT SIGNED INTEGER)...
		Dim msByte As Byte = 0
		Dim lsByte As Byte = 0
		TTF_4BytesFromLONG(hheaAscender_FUnits, msByte, lsByte, hheaBytes(4), hheaBytes(5))

		'Descender (Position 6, 2 Bytes, SHORT SIGNED INTEGER)...
		lsByte = 0
		msByte = 0
		TTF_4BytesFromLONG(hheaDescender_FUnits, lsByte, msByte, hheaBytes(6), hheaBytes(7))

		'Line Gap (Position 8, 2 Bytes, SHORT SIGNED INTEGER)...
		msByte = 0
		lsByte = 0
		TTF_4BytesFromLONG(hheaLineGap_FUnits, msByte, lsByte, hheaBytes(8), hheaBytes(9))

		'advanceWidthMax (Position 10, 2 Bytes, SHORT UNSIGNED INTEGER)...
		lsByte = 0
		msByte = 0
		TTF_4BytesFromLONG(hheaMaxAdvWidth_FUnits, lsByte, msByte, hheaBytes(10), hheaBytes(11))

		'minLeftSideBearing (Position 12, 2 Bytes, SHORT SIGNED INTEGER)...
		msByte = 0
		lsByte = 0
		TTF_4BytesFromLONG(hheaMinLeftSideBearing_FUnits, msByte, lsByte, hheaBytes(12), hheaBytes(13))

		'minRightSideBearing (Position 14, 2 Bytes, SHORT SIGNED INTEGER)...
		lsByte = 0
		msByte = 0
		TTF_4BytesFromLONG(hheaMinRightSideBearing_FUnits, lsByte, msByte, hheaBytes(14), hheaBytes(15))

		'maxExtentX (Position 16, 2 Bytes, SHORT SIGNED INTEGER)...
		msByte = 0
		lsByte = 0
		TTF_4BytesFromLONG(hheaMaxExtentX_FUnits, msByte, lsByte, hheaBytes(16), hheaBytes(17))

		'caretSlopeRise (Position 18, 2 Bytes, SHORT SIGNED INTEGER)...
		lsByte = 0
		msByte = 0
		TTF_4BytesFromLONG(hheaCaretSlopeRise, lsByte, msByte, hheaBytes(18), hheaBytes(19))

		'caretSlopeRun (Position 20, 2 Bytes, SHORT SIGNED INTEGER)...
		msByte = 0
		lsByte = 0
		TTF_4BytesFromLONG(hheaCaretSlopeRun, msByte, lsByte, hheaBytes(20), hheaBytes(21))

		'reserved1 (Position 22, 2 Bytes, SHORT SIGNED INTEGER)...
		'reserved2 (Position 24, 2 Bytes, SHORT SIGNED INTEGER)...
		'reserved3 (Position 26, 2 Bytes, SHORT SIGNED INTEGER)...
		'reserved4 (Position 28, 2 Bytes, SHORT SIGNED INTEGER)...
		'metricDataFormat (Position 30, 2 Bytes, SHORT SIGNED INTEGER)...
		'All values = 0...

		Dim hheaTemp32 As Integer = 0
		lsByte = 0
		msByte = 0
		TTF_4BytesFromLONG(hheaTemp32, lsByte, msByte, hheaBytes(32), hheaBytes(33))

		'numofLongHorMetrics (Position 34, 2 Bytes, SHORT UNSIGNED INTEGER)...
		msByte = 0
		lsByte = 0
		TTF_4BytesFromLONG(hheaHMetricCount, msByte, lsByte, hheaBytes(34), hheaBytes(35))

	End Sub

	Public Sub TTF_GetHHEAinfo( _
	ByRef hheaBytes As Byte(), _
		ByRef hheaTableVersion As Double, _
		ByRef hheaAscender_FUnits As Integer, _
		ByRef hheaDescender_FUnits As Integer, _
		ByRef hheaLineGap_FUnits As Integer, _
		ByRef hheaMaxAdvWidth_FUnits As Integer, _
		ByRef hheaMinLeftSideBearing_FUnits As Integer, _
		ByRef hheaMinRightSideBearing_FUnits As Integer, _
		ByRef hheaMaxExtentX_FUnits As Integer, _
		ByRef hheaCaretSlopeRise As Integer, _
		ByRef hheaCaretSlopeRun As Integer, _
		ByRef hheaHMetricCount As Integer _
	)

		'Version (Position 0, 4 Bytes, FIXED 16.16)...
		Dim hheaTemp As Integer = TTF_4BytesToINT(0, 0, hheaBytes(0), hheaBytes(1), 0)
		Dim hheaTempDec As Integer = TTF_4BytesToINT(0, 0, hheaBytes(2), hheaBytes(3), 0)
		hheaTableVersion = TTF_FIXEDtoDOUBLE(hheaTemp, hheaTempDec)

		'Ascender (Position 4, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaAscender_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(4), hheaBytes(5), 16)

		'Descender (Position 6, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaDescender_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(6), hheaBytes(7), 16)

		'Line Gap (Position 8, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaLineGap_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(8), hheaBytes(9), 16)

		'advanceWidthMax (Position 10, 2 Bytes, SHORT UNSIGNED INTEGER)...
		hheaMaxAdvWidth_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(10), hheaBytes(11), 0)

		'minLeftSideBearing (Position 12, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaMinLeftSideBearing_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(12), hheaBytes(13), 16)

		'minRightSideBearing (Position 14, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaMinRightSideBearing_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(14), hheaBytes(15), 16)

		'maxExtentX (Position 16, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaMaxExtentX_FUnits = TTF_4BytesToINT(0, 0, hheaBytes(16), hheaBytes(17), 16)

		'caretSlopeRise (Position 18, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaCaretSlopeRise = TTF_4BytesToINT(0, 0, hheaBytes(18), hheaBytes(19), 16)

		'caretSlopeRun (Position 20, 2 Bytes, SHORT SIGNED INTEGER)...
		hheaCaretSlopeRun = TTF_4BytesToINT(0, 0, hheaBytes(20), hheaBytes(21), 16)

		'numofLongHorMetrics (Position 34, 2 Bytes, SHORT UNSIGNED INTEGER)...
		hheaHMetricCount = TTF_4BytesToINT(0, 0, hheaBytes(34), hheaBytes(35), 0)

	End Sub

#End Region

#Region "TTF Internal functions of table LOCA - read all relevant info"

	Public Sub TTF_GetLOCAinfo(ByRef locaBytes As Byte(), ByVal headIndexToLocFormat As Integer, ByVal maxpNumGlyphs As Integer, ByRef locaGlyphOffsets() As Integer, ByRef locaGlyphLengths() As Integer)

		ReDim locaGlyphOffsets(0 To maxpNumGlyphs - 1)
		ReDim locaGlyphLengths(0 To maxpNumGlyphs - 1)

		Dim locaElementLen As Integer = 2
		If headIndexToLocFormat = 1 Then
			locaElementLen = 4
		End If

		Dim tempNextlocaGlyphOffset As Integer = 0

		Dim i As Integer
		Dim ptr As Integer
		Dim j As Integer

		ptr = 0
		For i = 0 To maxpNumGlyphs - 1

			If locaElementLen = 2 Then

				locaGlyphOffsets(i) = TTF_4BytesToINT(0, 0, locaBytes(ptr + 0), locaBytes(ptr + 1), 0)
				locaGlyphOffsets(i) = locaGlyphOffsets(i) * 2

				locaGlyphLengths(i) = TTF_4BytesToINT(0, 0, locaBytes(ptr + 2), locaBytes(ptr + 3), 0)
				For j = ptr + 2 To locaBytes.Length - 2 Step 2
					locaGlyphLengths(i) = TTF_4BytesToINT(0, 0, locaBytes(j), locaBytes(j + 1), 0)
					locaGlyphLengths(i) = locaGlyphLengths(i) * 2
					If locaGlyphLengths(i) > locaGlyphOffsets(i) Then Exit For
				Next j
				locaGlyphLengths(i) = locaGlyphLengths(i) - locaGlyphOffsets(i)

				tempNextlocaGlyphOffset = TTF_4BytesToINT(0, 0, locaBytes(ptr + 2), locaBytes(ptr + 3), 0)
				tempNextlocaGlyphOffset = tempNextlocaGlyphOffset * 2
				locaGlyphLengths(i) = tempNextlocaGlyphOffset - locaGlyphOffsets(i)

				If locaGlyphLengths(i) <= 0 Then locaGlyphLengths(i) = 0
				If locaGlyphLengths(i) = 0 Then locaGlyphOffsets(i) = 0 'No glyph here!

			ElseIf locaElementLen = 4 Then

				locaGlyphOffsets(i) = TTF_4BytesToINT(locaBytes(ptr + 0), locaBytes(ptr + 1), locaBytes(ptr + 2), locaBytes(ptr + 3), 0)

				For j = ptr + 4 To locaBytes.Length - 4 Step 4
					locaGlyphLengths(i) = TTF_4BytesToINT(locaBytes(j), locaBytes(j + 1), locaBytes(j + 2), locaBytes(j + 3), 0)
					If locaGlyphLengths(i) > locaGlyphOffsets(i) Then Exit For
				Next j
				locaGlyphLengths(i) = locaGlyphLengths(i) - locaGlyphOffsets(i)

				tempNextlocaGlyphOffset = TTF_4BytesToINT(locaBytes(ptr + 4), locaBytes(ptr + 5), locaBytes(ptr + 6), locaBytes(ptr + 7), 0)
				locaGlyphLengths(i) = tempNextlocaGlyphOffset - locaGlyphOffsets(i)

				If locaGlyphLengths(i) < 0 Then locaGlyphLengths(i) = 0
				If locaGlyphLengths(i) = 0 Then locaGlyphOffsets(i) = 0 'No glyph here!

			End If

			ptr = ptr + locaElementLen
		Next i

	End Sub

#End Region

#Region "TTF Internal functions of table HMTX - read all relevant info"

	Public Sub TTF_GetHMTXinfo(ByRef hmtxBytes As Byte(), ByVal hheaNumOfHMetrics As Integer, ByRef charAdvanceWidths_FUnits() As Integer, ByRef charLSBs() As Integer)

		Dim LSB As Integer
		Dim advanceWidth As Integer

		ReDim charAdvanceWidths_FUnits(0 To hheaNumOfHMetrics - 1)
		ReDim charLSBs(0 To hheaNumOfHMetrics - 1)

		Dim i As Integer
		For i = 0 To hheaNumOfHMetrics - 1
			advanceWidth = TTF_4BytesToINT(0, 0, hmtxBytes(i * 4 + 0), hmtxBytes(i * 4 + 1), 0)
			LSB = TTF_4BytesToINT(0, 0, hmtxBytes(i * 4 + 2), hmtxBytes(i * 4 + 3), 16)
			charAdvanceWidths_FUnits(i) = advanceWidth
			charLSBs(i) = LSB
		Next i

	End Sub

#End Region

#Region "TTF Internal functions of table CMAP - build table"

	Public Sub TTF_BuildTable_CMAP_Symbol_P1E0(ByRef cmapBytes As Byte(), ByRef cmapCharCodes As Integer())

		Dim length As Integer = 262 'Format 0: 6 header bytes + 256 glyph index bytes
		ReDim cmapBytes(0 To 12 + length - 1)

		'cmap header and subtable record (platform 1, encoding 0)...
		cmapBytes(0) = &H0S
		cmapBytes(1) = &H0S
		cmapBytes(2) = &H0S
		cmapBytes(3) = &H1S
		cmapBytes(4) = &H0S
		cmapBytes(5) = &H1S
		cmapBytes(6) = &H0S
		cmapBytes(7) = &H0S
		cmapBytes(8) = &H0S
		cmapBytes(9) = &H0S
		cmapBytes(10) = &H0S
		cmapBytes(11) = &HCS 'OFFSET TO "cmap" TABLE BYTE STREAM IS 12 HERE
		cmapBytes(12) = &H0S
		cmapBytes(13) = &H0S

		'Subtable length (Position 14, 2 Bytes, USHORT)...
		Dim msByte As Byte = &H0S
		Dim lsByte As Byte = &H0S
		TTF_4BytesFromLONG(length, msByte, lsByte, cmapBytes(14), cmapBytes(15))
		cmapBytes(16) = &H0S
		cmapBytes(17) = &H0S

		'Load char code array into "cmap" table data...
		Dim cmapPosition As Integer = 0
		Dim i As Integer
		For i = 0 To cmapCharCodes.Length - 1
			cmapPosition = cmapCharCodes(i) + 6 + 12
			cmapBytes(cmapPosition) = CType(i, Byte)
		Next i

	End Sub

	Public Sub TTF_BuildTable_CMAP_Symbol_P3E0(ByRef cmapBytes As Byte(), ByRef cmapCharCodes As Integer())

		Dim length As Integer = 262 'Format 0: 6 header bytes + 256 glyph index bytes
		ReDim cmapBytes(0 To 12 + length - 1)

		'cmap header and subtable record (platform 3, encoding 0)...
		cmapBytes(0) = &H0S
		cmapBytes(1) = &H0S
		cmapBytes(2) = &H0S
		cmapBytes(3) = &H1S
		cmapBytes(4) = &H0S
		cmapBytes(5) = &H3S
		cmapBytes(6) = &H0S
		cmapBytes(7) = &H0S
		cmapBytes(8) = &H0S
		cmapBytes(9) = &H0S
		cmapBytes(10) = &H0S
		cmapBytes(11) = &HCS 'OFFSET TO "cmap" TABLE BYTE STREAM IS 12 HERE
		cmapBytes(12) = &H0S
		cmapBytes(13) = &H0S

		'Subtable length (Position 14, 2 Bytes, USHORT)...
		Dim msByte As Byte = &H0S
		Dim lsByte As Byte = &H0S
		TTF_4BytesFromLONG(length, msByte, lsByte, cmapBytes(14), cmapBytes(15))
		cmapBytes(16) = &H0S
		cmapBytes(17) = &H0S

		'Load char code array into "cmap" table data...
		Dim cmapPosition As Integer = 0
		Dim i As Integer
		For i = 0 To cmapCharCodes.Length - 1
			cmapPosition = cmapCharCodes(i) + 6 + 12
			cmapBytes(cmapPosition) = CType(i, Byte)
		Next i

	End Sub

	Public Function TTF_GetLargestPowerOf2(ByVal maxValue As Integer) As Long

		'Sample calls: debug.WriteLine(TTF_GetLargestPowerOf2(3)) -> Result: 2
		'              debug.WriteLine(TTF_GetLargestPowerOf2(4)) -> Result: 4
		'              debug.WriteLine(TTF_GetLargestPowerOf2(5)) -> Result: 4
		'              debug.WriteLine(TTF_GetLargestPowerOf2(7)) -> Result: 4
		'              debug.WriteLine(TTF_GetLargestPowerOf2(8)) -> Result: 8

		TTF_GetLargestPowerOf2 = 0 'Default-Rückgabewert festlegen

		Dim currentPotence As Integer = 0
		Dim currentPowerOf2 As Long
		Do
			currentPowerOf2 = CType(2 ^ currentPotence, Long)
			If currentPowerOf2 <= maxValue Then
				TTF_GetLargestPowerOf2 = currentPowerOf2
			Else
				Exit Do
			End If
			currentPotence += 1
		Loop While currentPotence <= 63

	End Function

	Public Sub TTF_BuildTable_CMAP_Unicode_P3E1_Deltas_GetSegmentRanges( _
			ByRef cmapCharCodes As Integer(), _
			ByRef retSegStarts As Integer(), _
			ByRef retSegEnds As Integer(), _
			ByRef retSegDeltas As Integer(), _
			ByRef retSegRangeOffsets As Integer(), _
			ByRef retSegCount As Integer, _
			ByRef retSearchRange As Integer, _
			ByRef retEntrySelector As Integer, _
			ByRef retRangeShift As Integer _
		)

		Dim cmapCardinalNumbersCount As Integer = cmapCharCodes.Length

		ReDim retSegStarts(0 To cmapCardinalNumbersCount) 'Set to maximum possible value here...
		ReDim retSegEnds(0 To cmapCardinalNumbersCount) 'Set to maximum possible value here...
		ReDim retSegDeltas(0 To cmapCardinalNumbersCount) 'Set to maximum possible value here...
		ReDim retSegRangeOffsets(0 To cmapCardinalNumbersCount) 'Set to maximum possible value here...

		retSegCount = 0

		'Variables needed for segment calculation part...
		Dim parseCharCode0 As Integer
		Dim parseCharCodeN As Integer
		Dim delta As Boolean = False
		Dim cardCount As Integer
		Dim segDeltasCount As Integer = 0
		Dim sectionRange As Integer

		'PART 1: Build segments...
		For parseCharCode0 = 0 To cmapCardinalNumbersCount - 1

			cardCount = 1
			delta = False

			retSegStarts(retSegCount) = cmapCharCodes(parseCharCode0)
			For parseCharCodeN = parseCharCode0 + 1 To cmapCardinalNumbersCount - 1
				If cmapCharCodes(parseCharCodeN) <> cmapCharCodes(parseCharCodeN - 1) + 1 Then
					retSegEnds(retSegCount) = cmapCharCodes(parseCharCodeN - 1)
					retSegDeltas(retSegCount) = -retSegStarts(retSegCount) + 1 + segDeltasCount
					segDeltasCount += retSegEnds(retSegCount) - retSegStarts(retSegCount) + 1
					retSegCount += 1
					delta = True
					Exit For
				End If
				cardCount += 1
			Next parseCharCodeN

			'Skip cardinal numbers in ascending order...
			parseCharCode0 = parseCharCode0 + cardCount - 1

		Next parseCharCode0

		If Not delta Then
			retSegEnds(retSegCount) = cmapCharCodes(cmapCardinalNumbersCount - 1)
			retSegDeltas(retSegCount) = -retSegStarts(retSegCount) + 1 + segDeltasCount
			retSegCount += 1
		End If

		'PART 2: Set fields for end Code 0xFFFF...
		retSegStarts(retSegCount) = &HFFFF
		retSegEnds(retSegCount) = &HFFFF
		retSegDeltas(retSegCount) = 1 'Starts always at index 0, so delta = 1
		retSegRangeOffsets(retSegCount) = 0 'Delta used exclusively

		retSegCount += 1

		'PART 3: Fit array sizes to actual segment count now...
		ReDim Preserve retSegStarts(0 To retSegCount - 1)
		ReDim Preserve retSegEnds(0 To retSegCount - 1)
		ReDim Preserve retSegDeltas(0 To retSegCount - 1)
		ReDim Preserve retSegRangeOffsets(0 To retSegCount - 1)

		'PART 4: Fill in embedding structure...
		sectionRange = TTF_GetLargestPowerOf2(retSegCount)
		retSearchRange = 2 * sectionRange
		retEntrySelector = CType(System.Math.Log(sectionRange, 2), Integer)
		retRangeShift = (2 * retSegCount) - retSearchRange

	End Sub

	Public Sub TTF_BuildTable_CMAP_Unicode_P3E1_Deltas(ByRef cmapBytes As Byte(), ByRef cmapCharCodes As Integer())

		'Keep a copy of the char codes...
		Dim cmapCharCodesCopy(0 To cmapCharCodes.Length - 1) As Integer
		Array.Copy(cmapCharCodes, 0, cmapCharCodesCopy, 0, cmapCharCodes.Length)

		'Get info about needed sizes of array and segments before filling in all data...
		Dim searchRange As Integer
		Dim entrySelector As Integer
		Dim rangeShift As Integer
		Dim segStart As Integer()
		ReDim segStart(0 To 0)
		Dim segEnd As Integer()
		ReDim segEnd(0 To 0)
		Dim segDelta As Integer()
		ReDim segDelta(0 To 0)
		Dim segRangeOffset As Integer()
		ReDim segRangeOffset(0 To 0)

		Dim segCount As Integer = 0
		TTF_BuildTable_CMAP_Unicode_P3E1_Deltas_GetSegmentRanges(cmapCharCodes, segStart, segEnd, segDelta, segRangeOffset, segCount, searchRange, entrySelector, rangeShift)
		Dim length As Integer = 16 + (segCount * 8)
		ReDim cmapBytes(0 To 12 + length - 1)

		'cmap header and subtable record (platform 3, encoding 1)...
		cmapBytes(0) = &H0S
		cmapBytes(1) = &H0S
		cmapBytes(2) = &H0S
		cmapBytes(3) = &H1S
		cmapBytes(4) = &H0S
		cmapBytes(5) = &H3S
		cmapBytes(6) = &H0S
		cmapBytes(7) = &H1S
		cmapBytes(8) = &H0S
		cmapBytes(9) = &H0S
		cmapBytes(10) = &H0S
		cmapBytes(11) = &HCS 'OFFSET TO "cmap" TABLE BYTE STREAM IS 12 HERE
		cmapBytes(12) = &H0S
		cmapBytes(13) = &H4S

		'Subtable length (Position 14, 2 Bytes, USHORT)...
		Dim msByte As Byte = &H0S
		Dim lsByte As Byte = &H0S
		TTF_4BytesFromLONG(length, msByte, lsByte, cmapBytes(14), cmapBytes(15))
		cmapBytes(16) = &H0S
		cmapBytes(17) = &H0S

		'Now write in all parameters and data...
		Dim SEGCOUNTX2 As Integer = segCount * 2
		lsByte = &H0S
		msByte = &H0S
		TTF_4BytesFromLONG(SEGCOUNTX2, lsByte, msByte, cmapBytes(18), cmapBytes(19))

		msByte = &H0S
		lsByte = &H0S
		TTF_4BytesFromLONG(searchRange, msByte, lsByte, cmapBytes(20), cmapBytes(21)) 'SEARCHRANGE

		lsByte = &H0S
		msByte = &H0S
		TTF_4BytesFromLONG(entrySelector, lsByte, msByte, cmapBytes(22), cmapBytes(23)) 'ENTRYSELECTOR

		msByte = &H0S
		lsByte = &H0S
		TTF_4BytesFromLONG(rangeShift, msByte, lsByte, cmapBytes(24), cmapBytes(25)) 'RANGESHIFT

		Dim cmapBytesPosition As Integer = 26 'ENDCODE ARRAY START
		Dim cardinal As Integer
		For cardinal = 0 To segCount - 1 'ENDCODE ARRAY VALUES
			lsByte = &H0S
			msByte = &H0S
			TTF_4BytesFromLONG(segEnd(cardinal), lsByte, msByte, cmapBytes(cmapBytesPosition), cmapBytes(cmapBytesPosition + 1))
			cmapBytesPosition += 2
		Next cardinal

		cmapBytes(cmapBytesPosition) = &H0S 'PAD
		cmapBytes(cmapBytesPosition + 1) = &H0S 'PAD
		cmapBytesPosition += 2

		For cardinal = 0 To segCount - 1 'STARTCODE ARRAY VALUES
			msByte = &H0S
			lsByte = &H0S
			TTF_4BytesFromLONG(segStart(cardinal), msByte, lsByte, cmapBytes(cmapBytesPosition), cmapBytes(cmapBytesPosition + 1))
			cmapBytesPosition += 2
		Next cardinal

		For cardinal = 0 To segCount - 1 'IDDELTA ARRAY VALUES
			lsByte = &H0S
			msByte = &H0S
			TTF_4BytesFromLONG(segDelta(cardinal), lsByte, msByte, cmapBytes(cmapBytesPosition), cmapBytes(cmapBytesPosition + 1))
			cmapBytesPosition += 2
		Next cardinal

		For cardinal = 0 To segCount - 1 'IDRANGEOFFSET ARRAY VALUES (always 0 here - only deltas are used!)
			msByte = &H0S
			lsByte = &H0S
			TTF_4BytesFromLONG(segRangeOffset(cardinal), msByte, lsByte, cmapBytes(cmapBytesPosition), cmapBytes(cmapBytesPosition + 1))
			cmapBytesPosition += 2
		Next cardinal

		ReDim Preserve cmapBytes(0 To cmapBytesPosition - 1)

	End Sub

	Public Sub TTF_BuildTable_CMAP_Unicode_P3E1_Delta(ByRef cmapBytes As Byte(), ByRef cmapCharCodes As Integer())

		'Keep a copy of the char codes...
		Dim cmapCharCodesCopy(0 To cmapCharCodes.Length - 1) As Integer
		Array.Copy(cmapCharCodes, 0, cmapCharCodesCopy, 0, cmapCharCodes.Length)

		Dim codeRange As Integer = cmapCharCodesCopy(cmapCharCodesCopy.Length - 1) - cmapCharCodesCopy(0) + 1
		Dim length As Integer = 32
		ReDim cmapBytes(0 To 12 + length - 1)

		'cmap header and subtable record (platform 3, encoding 1)...
		cmapBytes(0) = &H0S
		cmapBytes(1) = &H0S
		cmapBytes(2) = &H0S
		cmapBytes(3) = &H1S
		cmapBytes(4) = &H0S
		cmapBytes(5) = &H3S
		cmapBytes(6) = &H0S
		cmapBytes(7) = &H1S
		cmapBytes(8) = &H0S
		cmapBytes(9) = &H0S
		cmapBytes(10) = &H0S
		cmapBytes(11) = &HCS 'OFFSET TO "cmap" TABLE BYTE STREAM IS 12 HERE
		cmapBytes(12) = &H0S
		cmapBytes(13) = &H4S

		'Subtable length (Position 14, 2 Bytes, USHORT)...
		Dim msByte As Byte = &H0S
		Dim lsByte As Byte = &H0S
		TTF_4BytesFromLONG(length, msByte, lsByte, cmapBytes(14), cmapBytes(15))

		'Language code of cmap subtable (set to 0 if language independent)...
		cmapBytes(16) = &H0S
		cmapBytes(17) = &H0S

		'Segment count (multiplied by 2)...
		cmapBytes(18) = &H0S
		cmapBytes(19) = &H4S

		'searchRange...
		cmapBytes(20) = &H0S
		cmapBytes(21) = &H4S

		'entrySelector...
		cmapBytes(22) = &H0S
		cmapBytes(23) = &H1S

		'rangeShift...
		cmapBytes(24) = &H0S
		cmapBytes(25) = &H0S

		'endCode values...
		lsByte = &H0S
		msByte = &H0S
		TTF_4BytesFromLONG(cmapCharCodesCopy(cmapCharCodesCopy.Length - 1), lsByte, msByte, cmapBytes(26), cmapBytes(27))
		cmapBytes(28) = 255
		cmapBytes(29) = 255
		cmapBytes(30) = &H0S 'PAD BYTE
		cmapBytes(31) = &H0S 'PAD BYTE

		'startCode values...
		msByte = &H0S
		lsByte = &H0S
		TTF_4BytesFromLONG(cmapCharCodesCopy(0), msByte, lsByte, cmapBytes(32), cmapBytes(33))
		cmapBytes(34) = 255
		cmapBytes(35) = 255

		'idDelta of 1st segment (as SIGNED int16!)...
		Dim byteArr(0 To 1) As Byte
		byteArr = System.BitConverter.GetBytes(CType((-cmapCharCodesCopy(0) + 1) And &HFFFF, UShort))
		msByte = byteArr(1)
		lsByte = byteArr(0)
		cmapBytes(36) = msByte
		cmapBytes(37) = lsByte

		'idDelta of end segment...
		cmapBytes(38) = &H0S
		cmapBytes(39) = &H1S

		'idRangeOffset values (always 0 here)...
		Dim byteArr2(0 To 1) As Byte
		msByte = byteArr2(1)
		lsByte = byteArr2(0)
		cmapBytes(40) = msByte
		cmapBytes(41) = lsByte
		cmapBytes(42) = &H0S
		cmapBytes(43) = &H0S

		'Draft for computation of range offset (NOT NEEDED HERE!)...
		Dim index As Integer = 0
		Dim offsetMsByte As Byte
		Dim offsetLsByte As Byte
		Dim i As Integer
		For i = 0 To cmapCharCodesCopy.Length - 1
			index = ((cmapCharCodesCopy(i) * 2) + 32 + 12)
			index = index - (cmapCharCodesCopy(0) * 2)
			lsByte = &H0S
			msByte = &H0S
			TTF_4BytesFromLONG(i, lsByte, msByte, offsetMsByte, offsetLsByte) 'Offset glyph index
		Next i

	End Sub

#End Region

End Module
