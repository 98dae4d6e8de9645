' Handles the main form's events for an AFP field list: a scroll bar made of labels, menu and
' context-menu state, and actions on the selected field row. Scrolling goes through
' AFPexp_DisplayFields, and AFPexp_SetCurrField then refreshes the selected field. Each row's
' aFStext holds the field's 1-based file offset in Tag and its size in Text, and most actions
' start from those two values. Edits either write bytes in place through AFPexp_FileNumber, or
' build a temporary copy, close the file, replace it and reopen it. Dropped files are stored in
' AFPexp_DropFN and opened later by a timer.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub ScrollPosLabel_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles ScrollPosLabel.MouseMove
        ' MouseButtons.Left is &H100000 in Windows Forms, so integer division turns it into 1, the
        ' VB6 LeftButton value (Right gives 2, Middle 4).
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        If Button <> VB6.MouseButtonConstants.LeftButton Then Exit Sub
        ' Dragging does nothing while no fields are loaded, so the division on the thumb position
        ' below never runs on an empty list.
        If AFPexp_FileFieldCount < 1 Then Exit Sub
        ' Y is relative to the thumb, so thumb top plus Y plus AFPexp_ScrollingY gives the
        ' pointer's position in the track; past the track bottom the thumb is pinned there and the
        ' last page of fields is shown.
        If VB6.PixelsToTwipsY(ScrollPosLabel.Top) + Y + AFPexp_ScrollingY >= VB6.PixelsToTwipsY(scrollLabel.Height) + VB6.PixelsToTwipsY(scrollLabel.Top) Then
            ScrollPosLabel.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(scrollLabel.Height) + VB6.PixelsToTwipsY(scrollLabel.Top) - VB6.PixelsToTwipsY(ScrollPosLabel.Height))
            AFPexp_DisplayFields(AFPexp_FileFieldCount - AFPexp_VisLines, -1)
        ElseIf VB6.PixelsToTwipsY(ScrollPosLabel.Top) + Y + AFPexp_ScrollingY <= VB6.PixelsToTwipsY(scrollLabel.Top) + VB6.PixelsToTwipsY(ScrollPosLabel.Height) Then 
            ScrollPosLabel.Top = scrollLabel.Top
            AFPexp_DisplayFields(0, -1)
        Else 
            ScrollPosLabel.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(ScrollPosLabel.Top) + Y + AFPexp_ScrollingY - VB6.PixelsToTwipsY(ScrollPosLabel.Height))
            ' The top field is proportional to the thumb's travel, e.g. 100 fields, 20 visible,
            ' track 3000 twips, thumb 300, thumb 1350 below the track top: 80 * 1350 / 2700 = 40.
            AFPexp_DisplayFields((AFPexp_FileFieldCount - AFPexp_VisLines) * (VB6.PixelsToTwipsY(ScrollPosLabel.Top) - VB6.PixelsToTwipsY(scrollLabel.Top)) / ((VB6.PixelsToTwipsY(scrollLabel.Height) - VB6.PixelsToTwipsY(ScrollPosLabel.Height))), -1)
        End If
        ' Redraws the selected field's details once the list has moved.
        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)
    End Sub

    Private Sub Timer_Counting_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer_Counting.Tick

        ' The timer keeps ticking, but the file information is refreshed only while
        ' AFPexp_IsCounting is set.
        If AFPexp_IsCounting Then
            AFPexp_UpdateFileInfo()
        End If

    End Sub

    Private Sub upLabel_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles upLabel.MouseDown
        Dim Button As Short = eventArgs.Button \ &H100000
        ' Modifier keys divide the same way: Shift &H10000 gives 1, Control 2 and Alt 4.
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000

        ' This flag keeps the loop below running until upLabel_MouseUp clears it.
        AFPexp_MouseScrolling = True

        ' The field detail boxes are emptied while scrolling; upLabel_MouseUp fills them again
        ' through AFPexp_SetCurrField.
        fiTextSize.Text = ""
        fiTextOffset.Text = ""
        fiTextType.Text = ""
        fiTextCode.Text = ""
        fiTextCode2.Text = ""
        fiTextOnPage.Text = ""
        fiLabelDesc.Text = ""
        fiTextChained.Text = ""

        Do
            ' Holding the button at the top of the list ends the loop on its own and clears the
            ' flag.
            If AFPexp_TopFieldNum = 0 Then
                AFPexp_MouseScrolling = False
                Exit Do
            End If
            AFPexp_DisplayFields(AFPexp_TopFieldNum - 1, -1)
            If AFPexp_FileFieldCount > 0 Then
                ' Places the thumb in pixels by the same proportion as dragging, e.g. top field 40
                ' of 80 scrollable, track 200 and thumb 20: 40 / 80 * 180 = 90 pixels below the
                ' track top.
                ScrollPosLabel.Top = scrollLabel.Top + (AFPexp_TopFieldNum / (AFPexp_FileFieldCount - AFPexp_VisLines)) * (scrollLabel.Height - ScrollPosLabel.Height)
            End If
            ' DoEvents lets the MouseUp event run inside this loop; without it the flag could
            ' never be cleared and the list would scroll to the top regardless.
            System.Windows.Forms.Application.DoEvents()
            If Not AFPexp_MouseScrolling Then Exit Sub
        Loop 

    End Sub

    Private Sub upLabel_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles upLabel.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000

        ' Ends the scrolling loop started by upLabel_MouseDown at its next DoEvents.
        AFPexp_MouseScrolling = False

        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)
    End Sub


    Private Sub ScrollPosLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScrollPosLabel.Click

    End Sub

    Private Sub scrollLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles scrollLabel.Click

    End Sub

    Private Sub downLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles downLabel.Click

    End Sub

    Private Sub Frame1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Frame1.MouseUp

        Frame1.Cursor = Cursors.Default
        ' On release the cursor goes back to default and AFPexp_ResizeColumn is set to 0.
        AFPexp_ResizeColumn = 0

    End Sub

    Private Sub Frame1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Frame1.Paint

    End Sub

    Private Sub mnuFile_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFile.DropDownOpening
        ' File commands that need an open file are enabled only while AFPexp_FileName is not
        ' empty; the state is worked out each time the menu opens.
        Dim ItemEnabled As Boolean = Not AFPexp_FileName = ""

        mnuFile_Properties.Enabled = ItemEnabled
        mnuFile_Close.Enabled = ItemEnabled
        mnuFile_SaveAs.Enabled = ItemEnabled

    End Sub

    Private Sub mnuContents_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContents.DropDownOpening
        Dim ItemEnabled As Boolean

        ' Page navigation, the resource lookup and Find need at least one page.
        ItemEnabled = AFPexp_FilePageCount > 0

        mnuContents_FirstPage.Enabled = ItemEnabled
        mnuContents_PrevPage.Enabled = ItemEnabled
        mnuContents_NextPage.Enabled = ItemEnabled
        mnuContents_LastPage.Enabled = ItemEnabled
        mnuContents_GoToPage.Enabled = ItemEnabled
        ToolStripMenuItem1.Enabled = ItemEnabled
        mnuContents_Find.Enabled = ItemEnabled

        ' Extract is offered only for files whose type string is "AFP"; any other type disables it
        ' even with pages loaded.
        If AFPexp_FileTypeString = "AFP" Then mnuContents_Extract.Enabled = ItemEnabled Else mnuContents_Extract.Enabled = False
        ItemEnabled = AFPexp_FileFieldCount > 0

        mnuContents_GoToField.Enabled = ItemEnabled

        ' Going to an offset needs loaded bytes, not fields or pages.
        ItemEnabled = AFPexp_BytesLoaded > 0

        mnuContents_GoToOffset.Enabled = ItemEnabled

    End Sub

    Private Sub mnuView_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuView.DropDownOpening
        Dim ItemEnabled As Boolean = Not AFPexp_FileName = ""

        mnuView_FieldData.Enabled = ItemEnabled
    End Sub

    Private Sub mnuFile_OpenRecent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd

        Dim i As Integer
        ' The header fills Frame1 minus the scroll track's width, and each created data text box
        ' is given the same width.
        HLabel3.Width = Frame1.Width - HLabel3.Left - scrollLabel.Width
        For i = 0 To aFDtext.Length - 1
            If aFDtext(i).Created Then
                Dim orig As Integer
                ' The border style is saved and put back after the width is set, so resizing
                ' leaves each box's style as it was.
                orig = aFDtext(i).BorderStyle
                aFDtext(i).BorderStyle = BorderStyle.None

                aFDtext(i).Width = HLabel3.Width

                aFDtext(i).BorderStyle = orig
            End If
        Next i

    End Sub


    Private Sub Frame2_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Frame2.DragDrop

        Dim filenames(0) As String
        Dim numfiles As Integer = 0

        ' Only the first dropped path is kept; any further files in the same drop are ignored.
        filenames = e.Data.GetData(Windows.Forms.DataFormats.FileDrop)
        numfiles = filenames.Length

        ' The file is not opened inside the drag event; TimerOLEdrop_Tick picks up this name.
        AFPexp_DropFN = filenames(0)

    End Sub

    Private Sub Frame2_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Frame2.DragEnter

        ' Only file drops are accepted, shown with the Copy cursor; other data gets no effect and
        ' cannot be dropped.
        If e.Data.GetDataPresent(Windows.Forms.DataFormats.FileDrop) Then
            e.Effect = Windows.Forms.DragDropEffects.Copy
        Else
            e.Effect = Windows.Forms.DragDropEffects.None
        End If

    End Sub

    Private Sub Frame2_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Frame2.Paint

    End Sub

    Private Sub TimerOLEdrop_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerOLEdrop.Tick

        If AFPexp_DropFN <> "" Then

            Dim tmpFN As String = AFPexp_DropFN
            ' The name is cleared before opening, so each dropped file is opened once even if
            ' later ticks come while it loads.
            AFPexp_DropFN = ""
            AFPexp_OpenFile(tmpFN)

        End If

    End Sub

    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click

        Dim inReference As String
        ' InputBox returns an empty string on Cancel, so cancelling and an empty entry both end
        ' here after trimming.
        inReference = InputBox("Enter a resource name:", "AFPexplorer")
        inReference = Trim(inReference)
        If inReference = "" Then Exit Sub

        Dim offset As Long
        Dim fieldNum As Integer
        ' The lookup fills offset with the resource's position in the file; below 1 means no
        ' position was found.
        modAFP.AFPread_GetResourceInfo_ASCII(AFPexp_FileName, inReference, "", offset, 0, "", False, 0)
        If offset < 1 Then Exit Sub
        If offset < 0 Or offset >= AFPexp_BytesLoaded Then Exit Sub
        ' The field number becomes the top field shown.
        fieldNum = AFPexp_FindFieldNumber(offset)
        AFPexp_DisplayFields(fieldNum, -1)
        ' The resource's field is now the top row, so row 0 is selected.
        AFPexp_SetCurrField(0, AFPexp_SelColumn)

    End Sub

    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

        ' Both editing items are disabled whenever the open file is read-only; the remaining items
        ' are shown or hidden by the right-clicked field's type.
        MakeNOPToolStripMenuItem.Enabled = Not AFPexp_FileIsReadOnly
        InsertFieldBeforeToolStripMenuItem.Enabled = Not AFPexp_FileIsReadOnly

        Dim fieldOffset As Long
        Dim FieldType As String
        ' The row's Tag holds the field's file offset, read as a number with Val.
        fieldOffset = Val(aFStext(AFPexp_SelLine).Tag)
        FieldType = AFPexp_RightClick_FieldType

        ' Rendering is offered only for these eight begin-object field types; the type text is
        ' trimmed before comparing.
        If Trim(FieldType) = "BPG" Or Trim(FieldType) = "BIM" Or Trim(FieldType) = "BII" Or Trim(FieldType) = "BMO" Or Trim(FieldType) = "BPS" Or Trim(FieldType) = "BGR" Or Trim(FieldType) = "BBC" Or Trim(FieldType) = "BOC" Then
            RenderObjectToolStripMenuItem.Visible = True
        Else
            RenderObjectToolStripMenuItem.Visible = False
        End If

        'FONT DATA

        If Trim(FieldType) = "BFN" Then

            Dim FontName As String = ""
            Dim FamilyLength As Integer
            Dim nameLen As Integer
            Dim FontType As Byte
            Dim nameNdx As Integer
            Dim FaceType As Integer
            Dim PitchType As Integer
            Dim antialias As Integer
            Dim FontDataOffset As Long
            Dim pointSize As Integer
            Dim Family As String = ""
            Dim orientation As Integer
            Dim LineSpacing As Double
            Dim ReferenceMapType As Integer
            Dim CharShift As Integer
            Dim AlphaL As Double
            Dim RegistrationNumber As Integer
            Dim DBCSCharSet As Integer
            Dim CharSetNum As Integer
            Dim CodePageNum As Integer
            Dim MaxAscender As Integer
            Dim MaxDescender As Integer
            Dim MaxWidth As Integer
            Dim FontCheck As Boolean

            ' Many values are filled from the BFN field, but only FontType decides which font
            ' items appear.
            modAFP.AFPread_GetObjectInfo_BFN(AFPexp_FileName, fieldOffset, FontName, FamilyLength, nameLen, FontType, nameNdx, FaceType, PitchType, antialias, FontDataOffset, pointSize, Family, orientation, LineSpacing, ReferenceMapType, CharShift, AlphaL, RegistrationNumber, DBCSCharSet, CharSetNum, CodePageNum, MaxAscender, MaxDescender, MaxWidth, AFPexp_FileNumber, FontCheck)

            FontName = Trim(modAFP.AFP_ebcdic2ascii_String(FontName))

            ' For a font of any other FontType, both font items are hidden.
            If FontType = 5 Then
                ' FontType 5 offers viewing the font's pattern bytes, and 31 offers saving the
                ' font as PFB/PFM files.
                ViewFontDataToolStripMenuItem.Visible = True
                mnuExtractFontToPFMPFBToolStripMenuItem.Visible = False
            ElseIf FontType = 31 Then
                ViewFontDataToolStripMenuItem.Visible = False
                mnuExtractFontToPFMPFBToolStripMenuItem.Visible = True
            Else
                ViewFontDataToolStripMenuItem.Visible = False
                mnuExtractFontToPFMPFBToolStripMenuItem.Visible = False
            End If
        Else
            ViewFontDataToolStripMenuItem.Visible = False
            mnuExtractFontToPFMPFBToolStripMenuItem.Visible = False
        End If

        'END FONT DATA

        Dim filePageNumber As Integer = 0
        ' Adding resources needs a writable file and a BDT field; the resources are inserted at
        ' that field's offset.
        If Not AFPexp_FileIsReadOnly AndAlso Trim(FieldType) = "BDT" Then
            AddResourcesToolStripMenuItem.Visible = True
        Else
            AddResourcesToolStripMenuItem.Visible = False
        End If

        Dim filePageNumber1 As Integer = 0
        ' Changing the medium map needs a writable file and an IMM field.
        If Not AFPexp_FileIsReadOnly AndAlso Trim(FieldType) = "IMM" Then
            ChangeMediumMapToolStripMenuItem.Visible = True
        Else
            ChangeMediumMapToolStripMenuItem.Visible = False
        End If

        ' Extraction to a file is offered for BOC fields whether or not the file is read-only.
        If Trim(FieldType) = "BOC" Then
            ExtractOCDToFileToolStripMenuItem.Visible = True
        Else
            ExtractOCDToFileToolStripMenuItem.Visible = False
        End If

    End Sub

    Private Sub MakeNOPToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MakeNOPToolStripMenuItem.Click

        Dim inReference As String
        Dim offset As Long
        Dim response As Integer
        Dim AFPfile As String = AFPexp_FileName
        Dim tempFile As String = TempFile_GetTempFile()
        Dim tmpByte(0) As Byte
        ' The change is written straight into the open file, so only OK goes on.
        response = MsgBox("Are you sure you want to permanently convert this field to a NOP?", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation, "Confirm Edit")
        If response <> vbOK Then Exit Sub
        offset = Val(aFStext(AFPexp_SelLine).Tag)
        ' The field's first byte decides where its three-byte type code sits: at offset + 3 when
        ' it is "Z", otherwise at offset + 2.
        Call FileNum_Binary_GetByte(AFPexp_FileNumber, offset, tmpByte(0))
        If tmpByte(0) = Asc("Z") Then
            ' The three fixed bytes are written over the type code in place; the field keeps its
            ' length and position.
            Call FileNum_Binary_PutString(AFPexp_FileNumber, offset + 3, Chr(211) & Chr(238) & Chr(238))
        Else
            Call FileNum_Binary_PutString(AFPexp_FileNumber, offset + 2, Chr(211) & Chr(238) & Chr(238))
        End If
        inReference = aFTtext(AFPexp_SelLine).Text
        ' The Mid statement overwrites the last three characters of the row's type text, so the
        ' list shows NOP without reloading the file.
        Mid(inReference, Len(inReference) - 2, 3) = "NOP"
        aFTtext(AFPexp_SelLine).Text = inReference
        Call AFPexp_SetFieldColor("NOP", AFPexp_SelLine)
        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)

    End Sub

    Private Sub InsertFieldBeforeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertFieldBeforeToolStripMenuItem.Click

        Dim offset As Long
        offset = Val(aFStext(AFPexp_SelLine).Tag)


        ' The add-field dialog is shown modally.
        frmAddField.ShowDialog()


    End Sub

    Private Sub ViewFieldDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewFieldDataToolStripMenuItem.Click

        HEXvwr_FileName = AFPexp_FileName
        HEXvwr_RangeStart = Val(aFStext(AFPexp_SelLine).Tag)
        ' The row's Text holds the field's size in bytes; trimmed and read with Val, it sets how
        ' many bytes are shown.
        HEXvwr_RangeSize = Val(Trim(aFStext(AFPexp_SelLine).Text))
        ' Offsets are 1-based, so an offset or size of zero or less is not shown.
        If HEXvwr_RangeStart <= 0 Or HEXvwr_RangeSize <= 0 Then Exit Sub
        ShowFieldDataRange()

    End Sub

    ' Shows the bytes from HEXvwr_RangeStart in the Field Data window, then the field list again.
    Private Sub ShowFieldDataRange()

        ' The hex viewer's lines are prepared from HEXvwr_RangeStart before its dialog opens; the
        ' caller sets the file name and range first.
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
        ' TopMost is cleared while the modal dialog is open and then set back to the View menu's
        ' On Top choice.
        Me.TopMost = False
        frmFieldData.ShowDialog()
        Me.TopMost = Me.mnuView_OnTop.Checked

        Dim topFieldCopy As Integer
        topFieldCopy = AFPexp_TopFieldNum
        ' AFPexp_TopFieldNum is set to -1, a value no row index takes, before the saved top field
        ' is displayed again.
        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields(topFieldCopy, -1)

    End Sub

    Private Sub ViewFontDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewFontDataToolStripMenuItem.Click

        ' The selected raster font's patterns: its font pattern (FNG) fields, from the first to the
        ' end of the last.
        Dim fngOffset As Long = Val(aFStext(AFPexp_SelLine).Tag)
        Dim fngData() As Byte = Nothing, fngLength As Integer, fngBytesRead As Integer
        ' The search moves fngOffset forward to the first field of that type; -1 means none was
        ' found and nothing is shown.
        If modAFP.AFPfile_FindFieldByType(AFPexp_FileName, &HD3EE89, fngOffset, AFPexp_FileNumber) = -1 Then Exit Sub
        ' Reads the run of fields starting there; the bytes read become the viewed range's size.
        modAFP.AFP_GetBlockOfFields_Bytes(AFPexp_FileName, fngOffset, fngData, fngLength, 0, fngBytesRead, AFPexp_FileNumber)
        HEXvwr_FileName = AFPexp_FileName
        HEXvwr_RangeStart = fngOffset
        HEXvwr_RangeSize = fngBytesRead
        ShowFieldDataRange()

    End Sub

    Private Sub RenderObjectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenderObjectToolStripMenuItem.Click

        Dim fieldOffset As Long
        fieldOffset = Val(aFStext(AFPexp_SelLine).Tag)

        ' The object at the selected field's offset is loaded before the render dialog opens, so
        ' the dialog shows that object.
        ObjRender_AFP_LoadImage(fieldOffset)

        Me.TopMost = False
        frmRender.ShowDialog()
        Me.TopMost = Me.mnuView_OnTop.Checked

    End Sub

    Private Sub AddResourcesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddResourcesToolStripMenuItem.Click
        Dim checkFlag As Boolean
        Dim fileCount As Integer
        Dim i As Integer
        Dim dirName As String = ""
        Dim dirNames(0) As String

        ' dirName receives the chosen folder and dirNames the selected file names, fileCount of
        ' them, with multiple selection allowed.
        checkFlag = CmDlgDLL_ShowOpen("AFP Resource Files (*.*)", "*.*", Me, dirName, dirNames, fileCount, True, "")
        ' A trailing backslash is added if missing, so each name joins to a full path.
        If Microsoft.VisualBasic.Right(dirName, 1) <> "\" Then dirName = dirName & "\"
        For i = 0 To fileCount - 1
            dirNames(i) = dirName & dirNames(i)
        Next i

        Dim resourceOffset As Long
        Dim tmpFN As String
        Dim OrigFN As String

        resourceOffset = Val(aFStext(AFPexp_SelLine).Tag)
        tmpFN = modFileAPI.TempFile_GetTempFile
        ' The resources are written into a new copy at tmpFN; the open file is replaced only when
        ' this reports success.
        checkFlag = modAFP.AFPfile_AddResources(AFPexp_FileName, resourceOffset, dirNames, fileCount, tmpFN)
        OrigFN = AFPexp_FileName
        If checkFlag Then
            ' The open file is closed first so it can be deleted and replaced by the copy, then
            ' opened again to reload the list.
            Call AFPexp_CloseFile()
            System.IO.File.Delete(OrigFN)
            System.IO.File.Move(tmpFN, OrigFN)
            AFPexp_OpenFile(OrigFN)
        End If
    End Sub

    Private Sub ChangeMediumMapToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChangeMediumMapToolStripMenuItem.Click

        Dim fieldLength As Integer = Val(aFStext(AFPexp_SelLine).Text)
        Dim fieldOffset As Long = Val(aFStext(AFPexp_SelLine).Tag)
        Dim fieldBuffer(0) As Byte
        Dim bufSuccess As Boolean
        Dim replaceBuff As String = ""
        Dim origFN As String = AFPexp_FileName
        Dim tmpFN As String = modFileAPI.TempFile_GetTempFile
        ' The buffer is sized to the field's length as shown in the row's Text.
        ReDim fieldBuffer(fieldLength - 1)
        bufSuccess = modFileAPI.FileNum_Binary_GetBytes(AFPexp_FileNumber, fieldOffset, fieldLength, fieldBuffer)
        Dim fieldFID As Long
        Dim Ref2 As String = ""
        modAFP.AFP_GetIMMinfo_Bytes(fieldBuffer, Ref2)
        ' The reference name is stored in EBCDIC and converted to ASCII to be shown as the default
        ' answer.
        Ref2 = modAFP.AFP_ebcdic2ascii_String(Ref2)
        Dim inRef1 As String = ""
        inRef1 = InputBox("Enter a new reference name for this MediumMap.", "Change IMM", Ref2)
        ' Cancel returns an empty string, and an unchanged name needs no edit; in both cases the
        ' file is left alone.
        If inRef1 <> Ref2 And inRef1 <> "" Then
            inRef1 = modAFP.AFP_ascii2ebcdic_String(inRef1)
            ' The copy is built in three steps: the bytes before the field (positions 1 to
            ' fieldOffset - 1), the new IMM written at fieldOffset, then the original bytes from
            ' just after the old field onward.
            modFileAPI.FileNum_AppendFileWithFile(tmpFN, origFN, 1, fieldOffset - 1, -1)
            replaceBuff = modAFP.AFP_BuildIMMstring(inRef1)
            modFileAPI.FileNum_OpenBINARY(tmpFN, fieldFID)
            ' The copy's prefix is exactly fieldOffset - 1 bytes long, so the new field starts at
            ' the same offset it had in the original.
            modFileAPI.FileNum_Binary_PutString(fieldFID, fieldOffset, replaceBuff)
            modFileAPI.FileNum_Close(fieldFID)
            modFileAPI.FileNum_AppendFileWithFile(tmpFN, origFN, fieldOffset + fieldLength, -1, -1)
            If bufSuccess Then
                AFPexp_CloseFile()
                System.IO.File.Delete(origFN)
                System.IO.File.Move(tmpFN, origFN)
                AFPexp_OpenFile(origFN)
            End If
        End If

    End Sub

    Private Sub HLabel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HLabel1.Click

    End Sub

    Private Sub btnRender_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRender.Click

        Dim objOffset As Long
        objOffset = Val(aFStext(AFPexp_SelLine).Tag)
        ' Does the same as the Render Object menu item for the selected row's object.
        ObjRender_AFP_LoadImage(objOffset)

        'FIRE FORM
        Me.TopMost = False
        frmRender.ShowDialog()
        Me.TopMost = Me.mnuView_OnTop.Checked

    End Sub

    Private Sub ExtractOCDToFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtractOCDToFileToolStripMenuItem.Click

        Dim saveDialog As String
        ' The suggested name is "Object from" plus the file's name without extension and ".obj",
        ' in the file's own folder; an empty result means the dialog was cancelled.
        saveDialog = CmDlgDLL_ShowSave("All Files  (*.*)", "*.*", Me, System.IO.Path.GetDirectoryName(AFPexp_FileName), "Object from " & System.IO.Path.GetFileNameWithoutExtension(AFPexp_FileName) & ".obj", True, "Save As...")
        If saveDialog = "" Then Exit Sub

        Dim bocOffset As Long
        bocOffset = Val(aFStext(AFPexp_SelLine).Tag)

        Dim success As Boolean
        ' Copies the object found at the BOC field's offset into the chosen file.
        success = modAFP.AFPfile_ExtractBOCtoFile(AFPexp_FileName, bocOffset, saveDialog)


    End Sub


    Private Sub mnuExtractFontToPFMPFBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExtractFontToPFMPFBToolStripMenuItem.Click

        ' The selected Type 1 font character set keeps its PFB in its font pattern (FNG) fields; it is saved
        ' as a .PFB, with the .PFM and .PFA built from it beside it.
        Dim bfnOffset As Long = Val(aFStext(AFPexp_SelLine).Tag)
        ' The BFN field is read whole, its length taken from the row's Text, to get the font's
        ' name.
        Dim bfnBytes(Val(aFStext(AFPexp_SelLine).Text) - 1) As Byte
        Dim fontName As String = ""
        FileNum_Binary_GetBytes(AFPexp_FileNumber, bfnOffset, -1, bfnBytes)
        modAFP.AFP_GetBFNinfo_Bytes(bfnBytes, fontName)
        ' The name is converted from EBCDIC and trimmed so it can serve as the default file name.
        fontName = Trim(modAFP.AFP_ebcdic2ascii_String(fontName))

        Dim fngOffset As Long = bfnOffset
        Dim fngData() As Byte = Nothing, fngLength As Integer, fngBytesRead As Integer
        ' The search for the font's pattern fields starts at the BFN field; if none is found,
        ' nothing is saved.
        If modAFP.AFPfile_FindFieldByType(AFPexp_FileName, &HD3EE89, fngOffset, AFPexp_FileNumber) = -1 Then Exit Sub
        modAFP.AFP_GetBlockOfFields_Bytes(AFPexp_FileName, fngOffset, fngData, fngLength, 0, fngBytesRead, AFPexp_FileNumber)
        ' The buffer is cut to exactly fngLength bytes before the PFB is taken from it.
        ReDim Preserve fngData(fngLength - 1)
        Dim pfbBytes() As Byte = PFB_GetFromFontObjects(fngData)
        ' An empty array means no PFB was found in the pattern data, and no dialog is shown.
        If pfbBytes.Length = 0 Then Exit Sub

        Dim pfbFile As String = CmDlgDLL_ShowSave("Type 1 Font Files  (*.PFB)", "*.PFB", Me, System.IO.Path.GetDirectoryName(AFPexp_FileName), fontName & ".PFB", True, "Save As...")
        If pfbFile = "" Then Exit Sub
        ' The PFM and PFA files reuse the chosen path without its extension, so all three share
        ' one folder and base name.
        Dim baseName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(pfbFile), System.IO.Path.GetFileNameWithoutExtension(pfbFile))
        System.IO.File.WriteAllBytes(pfbFile, pfbBytes)
        ' PFBfile_BuildPFMfile closes both streams.
        PFBfile_BuildPFMfile(New System.IO.FileStream(pfbFile, System.IO.FileMode.Open, System.IO.FileAccess.Read), New System.IO.FileStream(baseName & ".PFM", System.IO.FileMode.Create))
        ' The PFB file just written is opened again for reading, and the PFA is created beside it;
        ' Using closes both streams.
        Using pfbStream As New System.IO.FileStream(pfbFile, System.IO.FileMode.Open, System.IO.FileAccess.Read), pfaStream As New System.IO.FileStream(baseName & ".PFA", System.IO.FileMode.Create)
            PFBfile_ConvertToPFAfile(pfbStream, pfaStream, False)
        End Using

    End Sub


    Private Sub mnuRecentFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRecentFiles.Click

    End Sub


    Private Sub DonateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DonateToolStripMenuItem.Click
        System.Diagnostics.Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_donations&business=donations%40mail%2eexample&lc=US&item_name=AFPexplorer&currency_code=USD&bn=PP%2dDonationsBF%3abtn_donateCC_LG%2egif%3aNonHosted")
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click

    End Sub

    Private Sub mnuHelp_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHelp.DropDownOpening

        Dim username As String = ""
        username = System.Environment.UserDomainName
        ' The donation item is hidden each time the Help menu opens.
        DonateToolStripMenuItem.Visible = False

    End Sub

    Private Sub MainMenu1_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MainMenu1.ItemClicked

    End Sub
End Class
