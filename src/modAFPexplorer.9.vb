Partial Module modAFPexplorer
#Region "Global access vars"

#End Region

    ''' <summary>
    ''' Trims and upper-cases first, so lower-case a-f pass as well. An empty or all-blank string
    ''' returns True because the loop never runs.
    ''' </summary>
    Public Function AFPexp_IsStringHex(ByVal strHex$) As Boolean
        Dim s$, c%, Ascii%
        Dim i%

        strHex$ = Trim$(UCase(strHex$))
        c% = Len(strHex$)
        AFPexp_IsStringHex = True
        For i% = 1 To c%
            s$ = Mid$(strHex$, i%, 1)
            Ascii% = Asc(s$)
            If Ascii% < 48 Then 'less than zero
                AFPexp_IsStringHex = False
                Exit For
            End If
            ' Rejects the punctuation codes between "9" (57) and "A" (65).
            If Ascii% > 57 And Ascii% < 65 Then
                AFPexp_IsStringHex = False
                Exit For
            End If
            If Ascii% > 70 Then 'GT F
                AFPexp_IsStringHex = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Accepts only "0" and "1" after trimming. An empty string returns True.
    ''' </summary>
    Public Function AFPexp_IsStringBinary(ByVal strHex$) As Boolean
        Dim s$, c%, Ascii%
        Dim i%

        strHex$ = Trim$(UCase(strHex$))
        c% = Len(strHex$)
        AFPexp_IsStringBinary = True
        For i% = 1 To c%
            s$ = Mid$(strHex$, i%, 1)
            Ascii% = Asc(s$)
            If Ascii% < 48 Or Ascii% > 49 Then 'less than ZERO or greater than ONE
                AFPexp_IsStringBinary = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Accepts only the digits 0-9, so a sign, decimal point or inner blank makes it False. An
    ''' empty string returns True.
    ''' </summary>
    Public Function AFPexp_IsStringInteger(ByVal strNum$) As Boolean
        Dim s$, c%, Ascii%
        Dim i%

        strNum$ = Trim$(UCase(strNum$))
        c% = Len(strNum$)
        AFPexp_IsStringInteger = True
        For i% = 1 To c%
            s$ = Mid$(strNum$, i%, 1) 'less than ZERO or greater than NINE
            Ascii% = Asc(s$)
            If Ascii% < 48 Or Ascii% > 57 Then
                AFPexp_IsStringInteger = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' By default the rightmost character is bit 0; with ReverseBits the leftmost is. Example:
    ''' "110" gives 6, or 3 reversed. Any character other than "1" counts as a zero bit.
    ''' </summary>
    Public Function AFPexp_ConvertBinToLong(ByRef sBin$, Optional ByVal ReverseBits As Boolean = False) As Integer
        Dim charPos%, bitIndex%
        Dim loopStart%, loopEnd%, loopInc%

        AFPexp_ConvertBinToLong = 0
        bitIndex% = 0
        If ReverseBits Then
            loopStart = 1
            loopEnd = Len(sBin$)
            loopInc = 1
        Else
            loopStart = Len(sBin$)
            loopEnd = 1
            loopInc = -1
        End If
        For charPos% = loopStart To loopEnd Step loopInc
            ' The sum is converted back to Integer, so a "1" at bit 31 or higher raises an
            ' overflow.
            If StrComp(Mid$(sBin$, charPos%, 1), "1", vbBinaryCompare) = 0 Then AFPexp_ConvertBinToLong = AFPexp_ConvertBinToLong + (2 ^ bitIndex%)
            bitIndex = bitIndex + 1
        Next
    End Function

    Public Function AFPexp_ReadFileField(ByVal theFileName$, _
                                         ByVal theFileOffset&, _
                                         ByRef theFieldTypeLONG%, _
                                         ByRef theFieldTypeSTR$, _
                                         ByRef theFieldLength%, _
                                         ByRef theOffsetIncrement As Integer, _
                                         ByRef pclFieldParam$, _
                                         Optional ByVal openFileNumber& = -1, _
                                         Optional ByRef afpFieldChained As Boolean = False) As Boolean
        Dim crlfStr$
        Dim pBuffer() As Byte, dmfFileOffsets&(), dmfFPs%()
        Dim dmfTotalPages%

        ' Both type outputs are cleared first, so a file type not listed below returns False with
        ' no field type set.
        theFieldTypeLONG = 0
        theFieldTypeSTR = ""
        Select Case AFPexp_FileTypeString
            '
            Case "AFP"
                AFPexp_ReadFileField = modAFP.AFPfile_ReadField(theFileName$, theFileOffset&, theFieldTypeLONG%, theFieldLength%, openFileNumber&, afpFieldChained)
                theOffsetIncrement% = theFieldLength%
                ' An AFP record may be followed by a CR LF pair. It is counted in the offset
                ' increment but not in theFieldLength%, so the next read starts at the next record
                ' while the field buffer excludes the line end.
                crlfStr$ = Space$(2)
                Call FileNum_Binary_GetString(AFPexp_FileNumber, theFileOffset& + theFieldLength%, -1, crlfStr$)
                If crlfStr$ = vbCrLf Then theOffsetIncrement% = theOffsetIncrement% + 2
            Case "IPDS"
                AFPexp_ReadFileField = modIPDS.IPDSfile_ReadField(theFileName$, theFileOffset&, theFieldTypeLONG%, theFieldLength%, openFileNumber&)
                theOffsetIncrement% = theFieldLength%
            Case "PCL"
                AFPexp_ReadFileField = PCLfile_ReadCommand(theFileName$, theFileOffset&, theFieldTypeSTR$, theFieldLength%, pclFieldParam$, openFileNumber&)
                theOffsetIncrement% = theFieldLength%
            Case "DMF"
                ReDim pBuffer(0), dmfFileOffsets(0), dmfFPs(0)
                ' In a DMF file, offset 1 is the file header, not a command. It is reported with
                ' field type -1 so callers can tell it apart from real commands.
                If theFileOffset& = 1 Then
                    AFPexp_ReadFileField = modDMF.DMFfile_ReadHeaderInfo(theFileName$, theFieldLength%, dmfFileOffsets, dmfFPs, dmfTotalPages%, openFileNumber&)
                    theFieldTypeLONG = -1
                Else
                    AFPexp_ReadFileField = modDMF.DMFfile_ReadCommand(theFileName$, theFileOffset&, theFieldLength%, theFieldTypeLONG%, pBuffer, dmfTotalPages%, openFileNumber&)
                End If
                theOffsetIncrement% = theFieldLength%
        End Select
    End Function

    Public Function AFPexp_SaveAsText(ByVal outFileName$, _
                                      ByVal startPage%, _
                                      ByVal endPage%, _
                                      ByVal includeResources As Boolean, _
                                      ByVal dataIsEBCDIC As Boolean, _
                                      ByRef saveFieldTypes%(), _
                                      ByVal saveFieldCount%) As Boolean
        Dim outFileNum&
        Dim nextStart&, fLen%, endOffset&, fieldType%, tmpFieldTypeStr$, fieldParam$
        Dim afpFieldChained As Boolean
        Dim pFieldBuffer() As Byte, fieldText$, fieldHeader$, bytesRead%
        Dim In_SaveFieldTypes As Boolean
        '
        On Error GoTo ErrHandler
        ' Only failures while opening the report reach ErrHandler. Later errors close the report
        ' and propagate to the caller.
        FileNum_OpenOUTPUT(outFileName$, outFileNum&)
        FileNum_Close(outFileNum)
        FileNum_OpenBINARY(outFileName$, outFileNum&)
        On Error GoTo ErrCloseAndRethrow

        fieldParam$ = ""
        tmpFieldTypeStr$ = ""
        ReDim pFieldBuffer(0)
        fieldHeader$ = ""
        fieldText$ = ""
        '
        Dim strIndex As Integer
        ' This starts with one element but a count of 0. The sort routines treat it as empty, so
        ' the first added type lands at index 0.
        Dim sortedFieldTypes(0) As Integer
        Dim saveFieldCount2% = 0
        Dim fieldIndex As Integer
        ' The chosen types are sorted with duplicates dropped, because ArrayINT32sorted_FindItem
        ' relies on ascending order. A count of 0 afterwards means every field type is saved.
        For fieldIndex = 0 To saveFieldCount - 1 Step 1
            ArrayINT32sorted_AddItem(sortedFieldTypes, saveFieldCount2, saveFieldTypes(fieldIndex), True)
        Next
        '
        afpFieldChained = False
        If includeResources Then
            nextStart& = 1
            ' The resource section runs from offset 1 up to the start of page 1, and is empty when
            ' page 1 starts at offset 1. The file-size test ends the loop if that page offset is
            ' never reached.
            Do Until nextStart& >= AFPexp_FilePageOffsets(0) Or nextStart& > AFPexp_FileSize
                In_SaveFieldTypes = False
                AFPexp_ReadFileField(AFPexp_FileName$, nextStart&, fieldType%, tmpFieldTypeStr$, fLen%, bytesRead%, fieldParam$, AFPexp_FileNumber, afpFieldChained)
                '
                If saveFieldCount2% = 0 Then
                    In_SaveFieldTypes = True
                Else
                    strIndex = ArrayINT32sorted_FindItem(sortedFieldTypes, saveFieldCount2, fieldType)
                    In_SaveFieldTypes = (strIndex <> -1)
                End If
                '
                If In_SaveFieldTypes Then
                    ReDim pFieldBuffer(fLen% - 1)
                    Call FileNum_Binary_GetBytes(AFPexp_FileNumber, nextStart&, -1, pFieldBuffer)
                    ' get header info, by the file type as the field list does
                    AFPexp_GetFieldExplanation(fieldType%, tmpFieldTypeStr$, fieldHeader$, "", 0, nextStart&)
                    ' get field info; AFP keeps its own text in every view, the others take the list's
                    fieldText$ = If(AFPexp_FileTypeString = "AFP", AFPexp_GetAFPfieldInformation(fieldType%, pFieldBuffer, fLen%, dataIsEBCDIC), AFPexp_GetFieldInformation(fieldType%, tmpFieldTypeStr$, pFieldBuffer, fLen%, fieldParam$, dataIsEBCDIC, afpFieldChained))
                    ' a name longer than 10 characters is written whole
                    Call FileNum_Binary_PutString(outFileNum, -1&, fieldHeader$ & Space(Math.Max(0, 10 - Len(fieldHeader$))) & fieldText$ & vbCrLf)
                    '
                End If
                ' bytesRead% includes any trailing CR LF, so the next read starts on the following
                ' record.
                nextStart& = nextStart& + bytesRead%
            Loop
        End If
        ' startPage% is 1-based, and page p starts at AFPexp_FilePageOffsets(p - 1). Example:
        ' pages 2-3 of 5 read from offset index 1 up to the start of page 4 at index 3. The last
        ' page runs to the end of the file, whose last byte is at offset AFPexp_FileSize.
        If startPage% > 0 Then
            nextStart& = AFPexp_FilePageOffsets(startPage% - 1)
            If endPage% = AFPexp_FilePageCount Then
                endOffset& = AFPexp_FileSize + 1
            Else
                endOffset& = AFPexp_FilePageOffsets(endPage%)
            End If
        Else
            ' A startPage% of 0 saves the whole file from its first byte, or on from where the
            ' fields before page 1 that were saved above end.
            If Not includeResources Then nextStart& = 1&
            endOffset& = AFPexp_FileSize + 1
        End If
        ' Do...Loop Until reads at least one record even when the start offset is already at
        ' endOffset&.
        Do
            In_SaveFieldTypes = False
            Call modAFP.AFPfile_ReadField(AFPexp_FileName$, nextStart&, fieldType%, fLen%, AFPexp_FileNumber, False)
            Call AFPexp_ReadFileField(AFPexp_FileName$, nextStart&, fieldType%, tmpFieldTypeStr$, fLen%, bytesRead%, fieldParam$, AFPexp_FileNumber, afpFieldChained)
            '
            If saveFieldCount2% = 0 Then
                In_SaveFieldTypes = True
            Else
                strIndex = ArrayINT32sorted_FindItem(sortedFieldTypes, saveFieldCount2, fieldType)
                In_SaveFieldTypes = (strIndex <> -1)
            End If
            '
            If In_SaveFieldTypes Then
                ReDim pFieldBuffer(fLen% - 1)
                Call FileNum_Binary_GetBytes(AFPexp_FileNumber, nextStart&, -1, pFieldBuffer)
                ' get header info, by the file type as the field list does
                AFPexp_GetFieldExplanation(fieldType%, tmpFieldTypeStr$, fieldHeader$, "", 0, nextStart&)
                ' get field info; AFP keeps its own text in every view, the others take the list's
                fieldText$ = If(AFPexp_FileTypeString = "AFP", AFPexp_GetAFPfieldInformation(fieldType%, pFieldBuffer, fLen%, dataIsEBCDIC), AFPexp_GetFieldInformation(fieldType%, tmpFieldTypeStr$, pFieldBuffer, fLen%, fieldParam$, dataIsEBCDIC, afpFieldChained))
                ' a name longer than 10 characters is written whole
                Call FileNum_Binary_PutString(outFileNum, -1&, fieldHeader$ & Space(Math.Max(0, 10 - Len(fieldHeader$))) & fieldText$ & vbCrLf)
                '
            End If
            nextStart& = nextStart& + bytesRead%
        Loop Until nextStart& >= endOffset&

        Call FileNum_Close(outFileNum)
        Return True

ErrHandler:
        Call FileNum_Close(outFileNum)
        Return False

ErrCloseAndRethrow:
        Dim pendingErr As Exception = Err.GetException()
        Call FileNum_Close(outFileNum)
        Throw pendingErr
    End Function

    '****************************************************************************************************************************
    '                                           SORTED ARRAY SUBROUTINES.
    '****************************************************************************************************************************
    '
    '(1a) ArrayINT32sorted_FindItemPos(lngArray%(), lngArrayItemCount%, lngItemToFind%)
    'Returns the index position of the item, or the position where the item would be inserted if it is not in the array;
    'that position could be at the last array element + 1.
    'Function results are undefined if the array is not kept sorted in ascending order.
    'Returns 0 if the array has no bounds or lngArrayItemCount% is less than 1.
    'To actually add the item into the array use ArrayINT32sorted_AddItem(dstArray%(), dstItemCount%, lngItemToAdd%, NoDupesAllowed)
    Private Function ArrayINT32sorted_FindItemPos(ByRef lngArray%(), ByVal lngArrayItemCount%, ByVal lngItemToFind%) As Integer
        ' Binary search that returns either the match index or the insertion index. Example: in
        ' [3, 7], searching 5 returns 1 and searching 9 returns 2, one past the last item.
        Dim LoBound%
        Dim HiBound%
        'check the bounds of the array to see if array is in error
        LoBound% = 0
        HiBound% = -1
        ' LBound and UBound raise an error on an array with no bounds. The preset -1/0 pair then
        ' reports it as empty.
        On Error Resume Next
        LoBound% = LBound(lngArray)
        HiBound% = UBound(lngArray)
        On Error GoTo 0
        If HiBound% < LoBound% Then
            ArrayINT32sorted_FindItemPos = 0
            Exit Function
        End If
        'great! The array has items and the array index can be found...
        Dim mid%, low%, high%
        '
        If lngArrayItemCount% < 1 Then ArrayINT32sorted_FindItemPos = 0 : Exit Function
        low% = LoBound%
        ' Only the first lngArrayItemCount% elements are searched, so spare elements past the
        ' count are ignored.
        high% = lngArrayItemCount% - 1 + LoBound%
        Do
            mid% = (high + low) \ 2
            If lngItemToFind% > lngArray(mid%) Then 'so look in higher section of array for it
                low% = mid% + 1
                ' The search ran past the last larger item, so the insertion point is one past
                ' high%.
                If low% > high% Then mid% = low% : Exit Do
            ElseIf lngItemToFind% < lngArray(mid%) Then 'so look in lower portion
                ' high% is set to mid%, not mid% - 1, so the search settles on the first larger
                ' item, which is the insertion point.
                high% = mid%
                If high% = low% Then Exit Do
            Else    'great! found a match, 'exit loop
                Exit Do
            End If
        Loop
        ArrayINT32sorted_FindItemPos = mid%
    End Function

    '(2a) ArrayINT32_ShiftItemsRight(lngArray%(), lngArrayItemCount%, firstItemToShift%)
    '   moves elements from firstItemToShift% to Array(lngArrayItemCount% - 1) to the right one index position.
    'Used internally by ArrayINT32sorted_AddItem.
    'The array is grown by one element when it is full, and the element at firstItemToShift% is set to 0.
    'If the array has no bounds, it is re-dimensioned to a single element.
    Private Sub ArrayINT32_ShiftItemsRight(ByRef lngArray%(), ByVal lngArrayItemCount%, ByVal firstItemToShift%)
        Dim LoBound%
        Dim HiBound%
        'check the bounds of the array to see if array is in error
        LoBound% = 0
        HiBound% = -1
        On Error Resume Next
        LoBound% = LBound(lngArray)
        HiBound% = UBound(lngArray)
        On Error GoTo 0
        ' An array with no bounds becomes a single element and nothing is shifted. Callers may
        ' then write only to index 0.
        If HiBound% < LoBound% Then
            ReDim lngArray(0)
            Exit Sub
        End If
        'great! The array has items and the array index can be found...
        'If the array is full, then ReDim lngArray to (UBound(lngArray) + 1)
        If lngArrayItemCount% - 1 + LoBound% >= HiBound% Then 'ReDim the array.
            ReDim Preserve lngArray(HiBound% + 1)
        End If
        'now shift the items to the right one element starting at firstItemToShift%
        Dim CurItem%
        ' Items are moved from the top down so that no item is overwritten before it has been
        ' copied.
        For CurItem% = lngArrayItemCount% - 1 To firstItemToShift% Step -1
            lngArray%(CurItem% + 1) = lngArray%(CurItem%)
        Next
        lngArray%(firstItemToShift%) = 0 'Set the shifted element to zero, so the data can be over written.
    End Sub

    '(3a). ArrayINT32sorted_AddItem(dstArray%(), dstItemCount%, lngItemToAdd%, NoDupesAllowed As Boolean)
    '   This procedure can be used to populate an empty array (array with no items) or an array with items.
    'The item is inserted at its sorted position.
    'If NoDupesAllowed and the item already exists in the array then it is not added again.
    Private Sub ArrayINT32sorted_AddItem(ByRef dstArray%(), ByRef dstItemCount%, ByVal lngItemToAdd%, ByVal NoDupesAllowed As Boolean)
        Dim LoBound%
        Dim HiBound%
        'check the bounds of the array to see if array is in error
        LoBound% = 0
        HiBound% = -1
        On Error Resume Next
        LoBound% = LBound(dstArray)
        HiBound% = UBound(dstArray)
        On Error GoTo 0
        ' This branch sets the count to 1 whatever dstItemCount% held before.
        If HiBound% < LoBound% Then 'there are no items in the array... empty
            ReDim dstArray(0)
            dstArray%(0) = lngItemToAdd%
            dstItemCount% = 1
            Exit Sub
        End If
        'assume that the array has dstItemCount% valid items
        'so, find insertion place in the array.
        Dim nextPos%
        nextPos% = ArrayINT32sorted_FindItemPos(dstArray, dstItemCount%, lngItemToAdd%)
        'check to make sure that a duplicate item is not being added
        If NoDupesAllowed Then
            ' Skips the add only when the insertion point already holds the same value. Otherwise
            ' the value is inserted at its sorted position.
            If nextPos% <= HiBound% And nextPos% >= LoBound% Then If dstArray%(nextPos%) = lngItemToAdd% Then Exit Sub
        End If
        'So, no dupes if option is set... add item...
        ArrayINT32_ShiftItemsRight(dstArray, dstItemCount%, nextPos%)
        dstArray%(nextPos%) = lngItemToAdd%
        dstItemCount% = dstItemCount% + 1
    End Sub

    '(4a) lngArrayIndexPos% = ArrayINT32sorted_FindItem(lngArray%(), lngArrayItemCount%, lngItemToFind%)
    'This function uses ArrayINT32sorted_FindItemPos(lngArray%(), lngArrayItemCount%, lngItemToFind%) to return the index position of the item.
    'If the item is not in the array then return -1.
    'Only useful if the array has been kept sorted in ascending item order.
    Private Function ArrayINT32sorted_FindItem(ByRef lngArray%(), ByVal lngArrayItemCount%, ByVal lngItemToFind%) As Integer
        Dim LoBound%
        Dim HiBound%
        Dim IndexPos%
        'check the bounds of the array to see if array is in error
        LoBound% = 0
        HiBound% = -1
        On Error Resume Next
        LoBound% = LBound(lngArray)
        HiBound% = UBound(lngArray)
        On Error GoTo 0
        If HiBound% < LoBound% Then ArrayINT32sorted_FindItem = -1 : Exit Function
        IndexPos% = ArrayINT32sorted_FindItemPos(lngArray, lngArrayItemCount%, lngItemToFind%)
        ' An insertion point past the last counted item means the value is absent.
        If IndexPos% < LoBound% Or IndexPos% > lngArrayItemCount% - 1 + LoBound% Then ArrayINT32sorted_FindItem = -1 : Exit Function
        'if item in array... then return the index position where found... else return -1
        If lngArray%(IndexPos%) = lngItemToFind% Then ArrayINT32sorted_FindItem = IndexPos% Else ArrayINT32sorted_FindItem = -1
    End Function

#Region "AFP field display routines"
    Public Sub AFPexp_SetFieldColor(ByVal mCode As String, ByRef txtIndex As Integer)
        '
        mCode$ = Left$(mCode$, 4)
        Select Case mCode$
            '===============================================================================================================
            Case "NOP"
                ' RGB builds an OLE colour value, so it has to go through ColorTranslator.FromOle
                ' to become a Color.
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(200, 210, 215))
                '============
            Case "PTX"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Magenta
                '============
            Case "IPD"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Cyan
                '============
            Case "BDT"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Yellow
                '============
            Case "GAD"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Cyan
                '============
                '===============================================================================================================
            Case "FNI"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Orange
                '============
            Case "CPI"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Orange
                '============
                '===============================================================================================================
            Case "TEXT"
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(255, 128, 255))
                '============
            Case "WRAP"
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(255, 128, 255))
                '============
            Case "JUST"
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(255, 128, 255))
                '============
                '===============================================================================================================
            Case "FONT"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Orange
                '============
            Case "LINE"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Cyan
                '============
            Case "BOX"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Cyan
                '============
            Case "BOXT"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Cyan
                '============
            Case "MARG"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Yellow
                '============
            Case "MISC"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Lime
                '============
            Case "JOB_"
                frmMain.aFTtext(txtIndex).ForeColor = Color.Yellow
                '============
            Case "PAGE"
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(200, 228, 255))
                '============
            Case "RECT"
                frmMain.aFTtext(txtIndex).ForeColor = ColorTranslator.FromOle(RGB(0, 255, 0))
                '============
                '===============================================================================================================
            Case Else
                frmMain.aFTtext(txtIndex).ForeColor = Color.White
        End Select
    End Sub

    Public Sub AFPexp_ShowRCMenu_Field(ByVal txtFieldType$)
        ' The field type is stored before the menu opens, so the menu item handlers can read which
        ' field was clicked.
        AFPexp_RightClick_FieldType = txtFieldType$
        frmMain.ContextMenuStrip1.Show(Cursor.Position)
    End Sub
#End Region

    Public Sub HEXvwr_DisplayLines(ByVal lineOffset&)
        '
        Dim i%, j%, localStart&, k%
        Dim tmp() As Byte, tmpStr$
        Dim exactRowCount#, rowCount%
        '
        If HEXvwr_LineLength < 1 Then HEXvwr_LineLength = 16
        localStart& = lineOffset&
        ReDim tmp(HEXvwr_LineLength - 1)
        ReDim tmp(HEXvwr_RangeSize - 1)
        Call FileNum_Binary_GetBytes(AFPexp_FileNumber, HEXvwr_RangeStart, HEXvwr_RangeSize, tmp)

        ' The row count is the ceiling of RangeSize / LineLength. Example: 40 bytes at 16 per row
        ' gives 2.5, which the Integer conversion rounds to 2 and the check below raises to 3. A
        ' value like 3.5 rounds up to 4 and is left as it is.
        exactRowCount# = HEXvwr_RangeSize / HEXvwr_LineLength
        rowCount% = HEXvwr_RangeSize / HEXvwr_LineLength
        If exactRowCount# > rowCount% Then rowCount% = rowCount% + 1
        '
        HEXvwr_RangeLineCount = rowCount%
        ' The label is kept off screen. Its text is the widest value for the current view, because
        ' its Font is the cells' font and its Width the width of every cell. Each row is a line of
        ' that font and 5 pixels more: a cell's text is drawn only where its whole line fits
        ' inside the cell's border and margins.
        frmFieldData.invisLabel.Left = -1000
        frmFieldData.invisLabel.Text = "000"
        ' Byte values can be up to 255 and binary shows 8 digits, so these views need wider cells
        ' than the 2-character hex.
        If frmFieldData.mnuView_ByteValues.Checked Then frmFieldData.invisLabel.Text = "0000"
        If frmFieldData.mnuView_Binary.Checked Then frmFieldData.invisLabel.Text = "000000000"
        frmFieldData.DataGridView1.ColumnHeadersVisible = False
        frmFieldData.DataGridView1.RowHeadersVisible = False
        frmFieldData.DataGridView1.Columns.Clear()
        frmFieldData.DataGridView1.Font = frmFieldData.invisLabel.Font
        frmFieldData.DataGridView1.DefaultCellStyle.Font = frmFieldData.invisLabel.Font
        tmpStr$ = ""
        For i% = 0 To HEXvwr_LineLength - 1 'columns
            frmFieldData.DataGridView1.Columns.Add("Col" & i%, "Col" & i%)
            frmFieldData.DataGridView1.Columns(i%).Width = frmFieldData.invisLabel.Width
        Next
        '
        frmFieldData.DataGridView1.Rows.Add(HEXvwr_RangeLineCount)
        For j% = 0 To HEXvwr_RangeLineCount - 1 'rows
            frmFieldData.DataGridView1.Rows(j%).Height = TextRenderer.MeasureText(frmFieldData.invisLabel.Text, frmFieldData.invisLabel.Font).Height + 5
        Next
        Dim hexByte As Byte
        For j% = 0 To HEXvwr_RangeLineCount - 1 ' rows
            For i% = 0 To HEXvwr_LineLength - 1 'columns
                k% = j% * HEXvwr_LineLength + i%
                ' Cells past the end of the range on the last row are left blank and carry no Tag.
                If k% > HEXvwr_RangeSize - 1 Then
                    tmpStr$ = ""
                Else
                    hexByte = tmp(k%)
                    ' The Tag and tooltip keep the raw byte whatever notation is shown.
                    frmFieldData.DataGridView1(i%, j%).Tag = hexByte
                    ' The offset shown is zero-based. HEXvwr_RangeStart is a 1-based file
                    ' position, hence the -1. Example: start 1, 16 per row, row 1, column 0 gives
                    ' 16.
                    frmFieldData.DataGridView1(i%, j%).ToolTipText = "ByteValue = " & hexByte & "    Offset = " & _
                                                                     (j% * HEXvwr_LineLength + HEXvwr_RangeStart + i% - 1)
                    If frmFieldData.mnuView_Hex.Checked Then
                        ' Pads single-digit hex to two characters so the columns line up.
                        If hexByte < 16 Then
                            tmpStr$ = "0" & Hex(hexByte)
                        Else
                            tmpStr$ = Hex(hexByte)
                        End If
                    ElseIf frmFieldData.mnuView_ASCII.Checked Then
                        tmpStr$ = Chr(hexByte)
                    ElseIf frmFieldData.mnuView_EBCDIC.Checked Then
                        tmpStr$ = modAFP.AFP_ebcdic2ascii_String(Chr(hexByte))
                    ElseIf frmFieldData.mnuView_Binary.Checked Then
                        tmpStr$ = modAFP.AFP_Dec2Bin(hexByte, False)
                    ElseIf frmFieldData.mnuView_ByteValues.Checked Then
                        tmpStr$ = hexByte
                    End If
                End If
                frmFieldData.DataGridView1(i%, j%).Value = tmpStr$
            Next
        Next
        frmFieldData.Refresh()
        '
    End Sub
End Module
