' Event handlers for the main browsing form. They turn mouse, keyboard, menu and drag-and-drop
' input into calls on the shared AFPexp_ routines: DisplayFields fills the visible rows and
' SetCurrField then highlights a row and column. Call sites pass either a field number with -1 or
' -1 with a byte offset. Held-button scrolling runs a loop on AFPexp_MouseScrolling that keeps
' pumping messages with DoEvents, so the matching MouseUp handler can clear the flag and end the
' loop. Header labels HLabel1 to HLabel3 set the column geometry, and every row's text boxes copy
' it.
Option Strict Off
Option Explicit On
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub downLabel_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles downLabel.MouseDown
        ' Integer division by &H100000 maps the MouseButtons flags to VB6-style codes: Left
        ' becomes 1, Right 2 and Middle 4. The Shift line maps Shift, Control and Alt the same way
        ' to 1, 2 and 4.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim loopStart As Integer

        Debug.Print("scrollDown")

        AFPexp_MouseScrolling = True

        ' The per-field detail boxes are blanked while scrolling, because the selection is not
        ' re-applied until the button is released.
        fiTextSize.Text = ""
        fiTextOffset.Text = ""
        fiTextType.Text = ""
        fiTextCode.Text = ""
        fiTextCode2.Text = ""
        fiTextOnPage.Text = ""
        fiLabelDesc.Text = ""
        fiTextChained.Text = ""


        Do

            ' Scrolling stops once the last full screen is showing. With 100 fields and 20 visible
            ' lines, the loop exits when the top field reaches 80.
            If AFPexp_TopFieldNum > AFPexp_FileFieldCount - AFPexp_VisLines - 1 Then

                AFPexp_MouseScrolling = False
                Exit Sub

            Else

                ' The top row's Tag plus the number in its size cell, read from the second
                ' character on, gives the offset just past the top field. It goes with field
                ' number TopFieldNum + 1 so the view moves down one field per pass.
                loopStart = CInt(Val(aFStext(0).Tag) + Val(Mid(aFStext(0).Text, 2)))
                AFPexp_DisplayFields(AFPexp_TopFieldNum + 1, loopStart)

            End If

            If AFPexp_FileFieldCount > 0 Then

                ' The thumb is placed in proportion along the track. With top field 40, 100 fields
                ' and 20 visible, 40 / 80 puts it halfway down the free travel.
                ScrollPosLabel.Top = scrollLabel.Top + (AFPexp_TopFieldNum / (AFPexp_FileFieldCount - AFPexp_VisLines) * (scrollLabel.Height - ScrollPosLabel.Height))

            End If

            ' Without DoEvents the MouseUp event that clears AFPexp_MouseScrolling could never
            ' run, and this loop would spin forever with a frozen window.
            System.Windows.Forms.Application.DoEvents()

        Loop Until Not AFPexp_MouseScrolling

    End Sub

    Private Sub downLabel_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles downLabel.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000

        ' Clearing the flag ends the loop still running inside the MouseDown handler. Re-selecting
        ' the field refills the detail boxes that the loop blanked.
        AFPexp_MouseScrolling = False
        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)

    End Sub

    Private Sub frmMain_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        ' A bare PageUp or PageDown is left alone here. Only the Ctrl combinations are handled.
        If eventArgs.Control Then
            ' PageUp, PageDown, End and Home act only with Ctrl held.
            If KeyCode = Keys.PageDown Then
                mnuContents_NextPage_Click(mnuContents_NextPage, New System.EventArgs())
                ' Zeroing KeyCode keeps this keystroke from matching any of the later key tests.
                KeyCode = 0
                Shift = 0
            End If
            If KeyCode = Keys.PageUp Then
                mnuContents_PrevPage_Click(mnuContents_PrevPage, New System.EventArgs())
                KeyCode = 0
                Shift = 0
            End If
            If KeyCode = Keys.Home Then
                AFPexp_DisplayFields(0, 1)
                AFPexp_SetCurrField(0, AFPexp_SelColumn)
            End If
            ' Ctrl+End shows the last full screen and selects its bottom row. With 100 fields and
            ' 20 lines the top is 80 and row 19 is selected. With only 5 fields, the view starts
            ' at 0 and row 4 is selected.
            If KeyCode = Keys.End Then
                If AFPexp_FileFieldCount - AFPexp_VisLines > -1 Then
                    AFPexp_DisplayFields(AFPexp_FileFieldCount - AFPexp_VisLines, -1)
                    AFPexp_SetCurrField(AFPexp_VisLines - 1, AFPexp_SelColumn)
                Else
                    AFPexp_DisplayFields(0, -1)
                    AFPexp_SetCurrField(AFPexp_FileFieldCount - 1, AFPexp_SelColumn)
                End If
            End If
        End If
    End Sub

    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        AFPexp_Initialize()
    End Sub

    Private Sub frmMain_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim X As Short

        ' The window position is saved before End, which stops the whole process, including any
        ' other forms still open.
        Form_SavePosition(Me, "AFPexplorer", "")


        For X = AFPexp_MaxLines - 1 To 1 Step -1
        Next X
        For X = AFPexp_MaxMRU - 1 To 1 Step -1
        Next X

        End
    End Sub



    Private Sub Frame1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Frame1.DragDrop

        Dim s() As String = New String(0) {}

        Dim DropCount As Integer = 0

        ' Only the first dropped path is kept, and extra files in the same drop are ignored. The
        ' handler only stores the name and opens nothing.
        s = e.Data.GetData(DataFormats.FileDrop)

        DropCount = s.Length

        AFPexp_DropFN = s(0)

    End Sub

    Private Sub Frame1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Frame1.DragEnter

        ' Any drag other than a file list gets no effect, so DragDrop only ever receives FileDrop
        ' data.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            e.Effect = DragDropEffects.Copy

        Else

            e.Effect = DragDropEffects.None

        End If

    End Sub

    Private Sub Frame1_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Frame1.MouseDown
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        Dim pickLine As Integer
        Dim pickColumn As Integer

        ' A click in the header band is ignored, because that area is used for column resizing.
        If Y < VB6.PixelsToTwipsY(HLabel1.Top) + VB6.PixelsToTwipsY(HLabel1.Height) Then

            Exit Sub

        End If

        ' The row is counted from the bottom edge of row 0, one row pitch at a time, and the
        ' Integer assignment rounds the quotient. Take row 0 at top 300, height 285, with a pitch
        ' of 300. A click at Y 760 gives 175 / 300 ≈ 0.58, which rounds to row 1.
        pickLine = Fix(Y - VB6.PixelsToTwipsY(aFTtext(0).Top) - VB6.PixelsToTwipsY(aFTtext(0).Height)) / (VB6.PixelsToTwipsY(aFTtext(1).Top) - VB6.PixelsToTwipsY(aFTtext(0).Top))

        ' A click above the first row or below the last one is clamped to the visible rows.
        If pickLine < 0 Then

            pickLine = 0

        End If

        If pickLine > AFPexp_VisLines - 1 Then

            pickLine = AFPexp_VisLines - 1

        End If

        ' The column is chosen by comparing X with the left edges of the data and size cells: 2
        ' for data, 1 for size, 0 otherwise.
        If X >= VB6.PixelsToTwipsX(aFDtext(0).Left) Then

            pickColumn = 2

        ElseIf X >= VB6.PixelsToTwipsX(aFStext(0).Left) Then

            pickColumn = 1

        Else

            pickColumn = 0

        End If

        AFPexp_SetCurrField(pickLine, pickColumn)

    End Sub

    Private Sub Frame1_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Frame1.MouseMove
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        ' With no button down, hovering picks which column a drag would resize. The choice stays
        ' set through a later left-button drag, because it is only recomputed while no button is
        ' held.
        If Button = 0 Then

            ' The resize cursor shows anywhere over the first two header labels, not just on their
            ' borders.
            If Y >= VB6.PixelsToTwipsY(HLabel1.Height) + VB6.PixelsToTwipsY(HLabel1.Top) Then

                Frame1.Cursor = System.Windows.Forms.Cursors.Default
                AFPexp_ResizeColumn = 0

            ElseIf X < VB6.PixelsToTwipsX(HLabel3.Left) And X > VB6.PixelsToTwipsX(HLabel1.Left) Then

                Frame1.Cursor = System.Windows.Forms.Cursors.SizeWE

                If X < VB6.PixelsToTwipsX(HLabel2.Left) Then

                    AFPexp_ResizeColumn = 1

                ElseIf X < VB6.PixelsToTwipsX(HLabel3.Left) Then

                    AFPexp_ResizeColumn = 2

                Else

                    AFPexp_ResizeColumn = 0

                End If

            Else

                Frame1.Cursor = System.Windows.Forms.Cursors.Default
                AFPexp_ResizeColumn = 0

            End If

        End If

        If Button = VB6.MouseButtonConstants.LeftButton Then

            If AFPexp_ResizeColumn = 0 Then

                Exit Sub

            ElseIf AFPexp_ResizeColumn = 1 Then

                ' HLabel1.Left is used as a standard margin. Column 1 may grow only while it keeps
                ' at least two margins, and while HLabel2 at its current width plus four margins
                ' still fits before the scroll track.
                If X > VB6.PixelsToTwipsX(HLabel1.Left) + VB6.PixelsToTwipsX(HLabel1.Left) And X < VB6.PixelsToTwipsX(scrollLabel.Left) - VB6.PixelsToTwipsX(HLabel2.Width) - VB6.PixelsToTwipsX(HLabel1.Left) * 4 Then

                    ' With a margin of 60 and X at 1500, column 1 becomes 1440 wide and HLabel2
                    ' starts at 1560. HLabel3 then follows HLabel2 after one margin and stretches
                    ' to the scroll track.
                    HLabel1.Width = VB6.TwipsToPixelsX(X - VB6.PixelsToTwipsX(HLabel1.Left))
                    HLabel2.Left = VB6.TwipsToPixelsX(X + VB6.PixelsToTwipsX(HLabel1.Left))
                    HLabel3.Left = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(HLabel2.Left) + VB6.PixelsToTwipsX(HLabel2.Width) + VB6.PixelsToTwipsX(HLabel1.Left))
                    HLabel3.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(scrollLabel.Left) - VB6.PixelsToTwipsX(HLabel3.Left))

                End If

            ElseIf AFPexp_ResizeColumn = 2 Then

                ' Column 2 may grow while it stays at least one margin wide and ends at least
                ' three margins before the scroll track.
                If X > VB6.PixelsToTwipsX(HLabel2.Left) + VB6.PixelsToTwipsX(HLabel1.Left) And X < VB6.PixelsToTwipsX(scrollLabel.Left) - VB6.PixelsToTwipsX(HLabel1.Left) - VB6.PixelsToTwipsX(HLabel1.Left) * 2 Then

                    HLabel2.Width = VB6.TwipsToPixelsX(X - VB6.PixelsToTwipsX(HLabel2.Left))
                    HLabel3.Left = VB6.TwipsToPixelsX(X + VB6.PixelsToTwipsX(HLabel1.Left))
                    HLabel3.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(scrollLabel.Left) - VB6.PixelsToTwipsX(HLabel3.Left))

                End If

            End If

            System.Windows.Forms.Application.DoEvents()

            Dim size As Integer
            Dim i As Short

            ' Every row's size and data cells copy the header widths and positions. The first
            ' column's cells copy only the width, because their left edge never moves.
            For i = 0 To AFPexp_MaxLines - 1
                size = aFTtext(i).BorderStyle
                aFTtext(i).Width = HLabel1.Width
                aFStext(i).Width = HLabel2.Width
                aFStext(i).Left = HLabel2.Left
                aFDtext(i).Width = HLabel3.Width
                aFDtext(i).Left = HLabel3.Left
            Next i

        End If

    End Sub

    Public Sub mnuContents_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents.Click

    End Sub

    Public Sub mnuContents_Extract_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_Extract.Click

        ' TopMost is dropped while the modal dialog is open, so this form cannot cover it. It is
        ' then restored from the Always-on-top menu check.
        Me.TopMost = False

        frmExtractResources.ShowDialog()

        Me.TopMost = mnuView_OnTop.Checked

    End Sub

    Public Sub mnuContents_Find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_Find.Click

        Me.TopMost = False

        frmFind.ShowDialog()

        Me.TopMost = mnuView_OnTop.Checked

    End Sub

    Public Sub mnuContents_FirstPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_FirstPage.Click
        ' With no pages recorded there is no offset table to index, so nothing happens.
        If AFPexp_FilePageCount < 1 Then Exit Sub
        AFPexp_DisplayFields(-1, AFPexp_FilePageOffsets(0))
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuContents_GoToField_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_GoToField.Click
        If AFPexp_FileFieldCount < 1 Then Exit Sub
        ' Cancelling or typing non-numeric text gives Val 0, which the range check rejects. A
        ' valid entry of 25 puts field 24 at the top, since field numbers are 0-based internally.
        Dim Response As Integer = CInt(Val(Trim(InputBox("Enter a field number between 1 and " & CStr(AFPexp_FileFieldCount) & ".", , "1"))))
        If Response < 1 Or Response > AFPexp_FileFieldCount Then Exit Sub
        Response = Response - 1
        AFPexp_DisplayFields(Response, -1)
        AFPexp_SetCurrField(0, AFPexp_SelColumn)

    End Sub

    Public Sub mnuContents_GoToOffset_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_GoToOffset.Click
        ' If nothing is loaded, the range 0 to -1 is empty, so every input is rejected.
        Dim Response As Long = CLng(Val(Trim(InputBox("Enter a field offset between 0 and " & CStr(AFPexp_BytesLoaded - 1) & ".", , "0"))))
        If Response < 0 Or Response >= AFPexp_BytesLoaded Then Exit Sub
        ' The user's 0-based offset is passed to FindFieldNumber as a 1-based position. Typing 0
        ' passes 1.
        Response = Response + 1
        Dim fNum As Integer = AFPexp_FindFieldNumber(Response)

        AFPexp_DisplayFields(fNum, -1)
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuContents_GoToPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_GoToPage.Click
        If AFPexp_FilePageCount < 1 Then Exit Sub
        Dim Response As Integer = CInt(Val(Trim(InputBox("Enter a page number between 1 and " & CStr(AFPexp_FilePageCount) & ".", , "1"))))
        If Response < 1 Or Response > AFPexp_FilePageCount Then Exit Sub
        Response = Response - 1
        ' The 1-based page number is turned into an index into the page offset table. Page 1 uses
        ' FilePageOffsets(0).
        AFPexp_DisplayFields(-1, AFPexp_FilePageOffsets(Response))
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuContents_LastPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_LastPage.Click
        If AFPexp_FilePageCount < 1 Then Exit Sub

        AFPexp_DisplayFields(-1, AFPexp_FilePageOffsets(AFPexp_FilePageCount - 1))
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuContents_NextPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_NextPage.Click
        If AFPexp_FileName = "" Then Exit Sub
        ' The current page comes from the number shown in the detail box. Page N's offset sits at
        ' index N - 1, so pageNo - 1 after the increment is the next page. If the box is blank,
        ' for example after scrolling cleared it, Val gives 0 and the first page is shown.
        Dim pageNo As Integer = CInt(Val(fiTextOnPage.Text))
        pageNo = pageNo + 1
        If pageNo > AFPexp_FilePageCount Then Exit Sub
        AFPexp_DisplayFields(-1, AFPexp_FilePageOffsets(pageNo - 1))
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuContents_PrevPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuContents_PrevPage.Click
        If AFPexp_FileName = "" Then Exit Sub
        Dim pageNo As Integer = CInt(Val(Trim(fiTextOnPage.Text)))
        ' Going back from page 3 uses FilePageOffsets(1). From page 1, or when the box is blank,
        ' pageNo drops to 0 or less and the view returns to the first field.
        pageNo = pageNo - 1
        If pageNo > 0 Then
            AFPexp_DisplayFields(-1, AFPexp_FilePageOffsets(pageNo - 1))
        Else
            AFPexp_DisplayFields(0, -1)
        End If
        AFPexp_SetCurrField(0, AFPexp_SelColumn)
    End Sub

    Public Sub mnuFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile.Click
    End Sub

    Public Sub mnuFile_Close_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Close.Click

        AFPexp_CloseFile()

    End Sub

    Public Sub mnuFile_Exit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Exit.Click

        Me.Close()

    End Sub

    Public Sub mnuFile_Open_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Open.Click

        ' The filter names and patterns are paired by index, and both arrays must keep the same
        ' length.
        Dim filterName(3) As String
        Dim filterCode(3) As String
        filterName(0) = "AFP Files   (*.AFP)"
        filterCode(0) = "*.AFP"
        filterName(1) = "PCL Files   (*.PCL)"
        filterCode(1) = "*.PCL"
        filterName(2) = "IPDS Files   (*.IPDS)"
        filterCode(2) = "*.IPDS"
        filterName(3) = "All Files   (*.*)"
        filterCode(3) = "*.*"

        Dim nameOnly As String
        Dim lastDir As String = AFPexp_FilePath
        nameOnly = CmDlgDLL_ShowOpenEx_SingleFile(filterName, filterCode, Me, lastDir)

        ' An empty result means no file was chosen, so the current file stays open.
        If nameOnly = "" Then Exit Sub

        AFPexp_OpenFile(nameOnly)

    End Sub

    Public Sub mnuFile_Properties_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Properties.Click

        Me.TopMost = False

        frmFileProps.ShowDialog()

        Me.TopMost = mnuView_OnTop.Checked

    End Sub

    Public Sub mnuFile_SaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_SaveAs.Click

        Me.TopMost = False

        frmSaveAs.ShowDialog()

        Me.TopMost = mnuView_OnTop.Checked

    End Sub

    Public Sub mnuHelp_About_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelp_About.Click
        ' The About form is shown modeless and kept above other windows, so TopMost is not
        ' restored afterwards.
        frmAbout.Show()

        frmAbout.TopMost = True

    End Sub

    Public Sub mnuView_ASCII_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Ascii.Click
        ' The three encoding items act as radio choices, so exactly one stays checked.
        mnuView_Ascii.Checked = True
        mnuView_Ebcdic.Checked = False
        mnuView_Hex.Checked = False

        Dim topFieldCopy As Integer = AFPexp_TopFieldNum
        ' The global is set to -1 so it no longer equals the requested field. The saved copy is
        ' wrapped in parentheses, so DisplayFields receives it by value.
        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields((topFieldCopy), -1)
    End Sub

    Public Sub mnuView_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView.Click
    End Sub

    Public Sub mnuView_EBCDIC_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Ebcdic.Click
        mnuView_Ebcdic.Checked = True
        mnuView_Ascii.Checked = False
        mnuView_Hex.Checked = False

        Dim topFieldCopy As Integer = AFPexp_TopFieldNum
        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields((topFieldCopy), -1)
    End Sub


    Public Sub mnuView_FieldData_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_FieldData.Click

        HEXvwr_FileName = AFPexp_FileName
        ' The selected row's size cell holds the field's start offset in its Tag and its length in
        ' its text. An empty row gives a length of 0 and the method stops.
        HEXvwr_RangeStart = CLng(Val(aFStext(AFPexp_SelLine).Tag))
        HEXvwr_RangeSize = CInt(Val(Trim(aFStext(AFPexp_SelLine).Text)))

        If HEXvwr_RangeSize < 1 Then Exit Sub

        ' The hex lines are loaded before the modal viewer opens, and the list is redrawn after it
        ' closes.
        HEXvwr_DisplayLines(HEXvwr_RangeStart)

        Me.TopMost = False

        frmFieldData.ShowDialog()

        Me.TopMost = mnuView_OnTop.Checked

        Dim topFieldCopy As Integer = AFPexp_TopFieldNum
        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields((topFieldCopy), -1)


    End Sub

    Public Sub mnuView_Hex_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Hex.Click
        mnuView_Ascii.Checked = False
        mnuView_Ebcdic.Checked = False
        mnuView_Hex.Checked = True

        Dim topFieldCopy As Integer = AFPexp_TopFieldNum
        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields((topFieldCopy), -1)
    End Sub

    Public Sub mnuView_OnTop_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_OnTop.Click
        ' Toggles the check and makes the window's TopMost setting match it.
        If Not mnuView_OnTop.Checked Then
            mnuView_OnTop.Checked = True
        Else
            mnuView_OnTop.Checked = False
        End If
        Me.TopMost = mnuView_OnTop.Checked
    End Sub

    Private Sub scrollLabel_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles scrollLabel.MouseDown
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        Debug.Print("scrollDown")

        AFPexp_MouseScrolling = True
        ' AFPexp_ScrollingY is in the track's own coordinates. MouseMove keeps it updated, so the
        ' loop follows the pointer while the button is held.
        AFPexp_ScrollingY = Y

        fiTextSize.Text = ""
        fiTextOffset.Text = ""
        fiTextType.Text = ""
        fiTextCode.Text = ""
        fiTextCode2.Text = ""
        fiTextOnPage.Text = ""
        fiLabelDesc.Text = ""
        fiTextChained.Text = ""

        Do

            ' The thumb's top relative to the track is compared with the pointer. A press below
            ' the thumb pages down and a press above pages up. Once the thumb reaches the pointer,
            ' neither branch runs and the loop just waits for release.
            If AFPexp_ScrollingY > VB6.PixelsToTwipsY(ScrollPosLabel.Top) + VB6.PixelsToTwipsY(ScrollPosLabel.Height) - VB6.PixelsToTwipsY(scrollLabel.Top) Then

                If AFPexp_TopFieldNum > AFPexp_FileFieldCount - AFPexp_VisLines - 1 Then

                    AFPexp_MouseScrolling = False
                    Exit Do

                End If

                ' Each pass moves 20 fields, clamped to the last full screen. With 500 fields and
                ' 20 visible, a top of 470 moves to 480 instead of 490.
                If AFPexp_TopFieldNum + 20 > AFPexp_FileFieldCount - AFPexp_VisLines Then

                    AFPexp_DisplayFields(AFPexp_FileFieldCount - AFPexp_VisLines, -1)

                Else

                    AFPexp_DisplayFields(AFPexp_TopFieldNum + 20, -1)

                End If


                If AFPexp_FileFieldCount > 0 Then


                    ScrollPosLabel.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(scrollLabel.Top) + (AFPexp_TopFieldNum / (AFPexp_FileFieldCount - AFPexp_VisLines) * (VB6.PixelsToTwipsY(scrollLabel.Height) - VB6.PixelsToTwipsY(ScrollPosLabel.Height))))

                End If

            ElseIf AFPexp_ScrollingY < VB6.PixelsToTwipsY(ScrollPosLabel.Top) - VB6.PixelsToTwipsY(scrollLabel.Top) Then

                If AFPexp_TopFieldNum = 0 Then

                    AFPexp_MouseScrolling = False
                    Exit Do

                End If

                ' Moving up also steps by 20 fields but never goes past field 0.
                If AFPexp_TopFieldNum - 20 < 0 Then

                    AFPexp_DisplayFields(0, -1)

                Else

                    AFPexp_DisplayFields(AFPexp_TopFieldNum - 20, -1)

                End If

                If AFPexp_FileFieldCount > 0 Then

                    ScrollPosLabel.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(scrollLabel.Top) + (AFPexp_TopFieldNum / (AFPexp_FileFieldCount - AFPexp_VisLines) * (VB6.PixelsToTwipsY(scrollLabel.Height) - VB6.PixelsToTwipsY(ScrollPosLabel.Height))))

                End If

            End If

            System.Windows.Forms.Application.DoEvents()

        Loop Until Not AFPexp_MouseScrolling

        ' The loop can also end without a MouseUp, when it hits either end of the file, so the
        ' selection is re-applied here as well.
        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)

    End Sub

    Private Sub scrollLabel_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles scrollLabel.MouseMove
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        ' Only a left-button drag updates the position the scroll loop is chasing.
        If Button <> VB6.MouseButtonConstants.LeftButton Then

            Exit Sub

        End If

        AFPexp_ScrollingY = Y

    End Sub

    Private Sub scrollLabel_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles scrollLabel.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000

        AFPexp_MouseScrolling = False
        AFPexp_SetCurrField(AFPexp_SelLine, AFPexp_SelColumn)

    End Sub

    Private Sub ScrollPosLabel_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles ScrollPosLabel.MouseDown
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        ' Only a left press records its Y, which is in the thumb's own coordinates, into
        ' AFPexp_ScrollingY. No scroll loop starts from the thumb.
        If Button <> VB6.MouseButtonConstants.LeftButton Then

            Exit Sub

        End If

        AFPexp_ScrollingY = Y

    End Sub
End Class
