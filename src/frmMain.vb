' Navigation, right-click and drag-and-drop handlers for the main form's field list, where each
' visible row has three boxes: aFTtext (column 0), aFStext (column 1) and aFDtext (column 2).
' Enter events select a row and column through AFPexp_SetCurrField. Key, wheel and mouse events on
' the other boxes are redirected to the same row's aFTtext box, so HandleEvent_FTtext_KeyDown does
' all line, scroll and page movement. That movement works from the shared window state
' AFPexp_SelLine, AFPexp_SelColumn, AFPexp_TopFieldNum, AFPexp_VisLines and AFPexp_FileFieldCount.
' AFPexp_KeyScrolling is set on KeyDown and cleared on every KeyUp and at the end of KeyDown, so
' auto-repeated key presses are dropped.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Designer-style control fields; WithEvents lets handlers be attached to their events.
    ''' </summary>
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents Label12 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents Label14 As System.Windows.Forms.Label
    Public WithEvents fiLabelDesc As System.Windows.Forms.Label
    Public WithEvents Label16 As System.Windows.Forms.Label
    Public WithEvents fiTextSize As System.Windows.Forms.TextBox
    Public WithEvents fiTextOffset As System.Windows.Forms.TextBox
    Public WithEvents fiTextType As System.Windows.Forms.TextBox
    Public WithEvents fiTextCode As System.Windows.Forms.TextBox
    Public WithEvents fiTextCode2 As System.Windows.Forms.TextBox
    Public WithEvents fiTextOnPage As System.Windows.Forms.TextBox
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents fiTextChained As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents fiTextIndex As System.Windows.Forms.TextBox
    Public WithEvents Frame2 As System.Windows.Forms.Panel


    '-----------------------------------------------------------------------------------------------------
    'main form part 5
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    'FTtext_MouseWheel [EVENT]
    'rescue the mouse wheel and pass it on
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FTtext_MouseWheel(ByVal eventSender As Object, eventArgs As System.Windows.Forms.MouseEventArgs)
        ' Val reads the leading digits of the box's Name, so each box's Name must begin with its
        ' row number; "7" gives 7, and a Name with no leading digits gives row 0.
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Each wheel event becomes one Up or Down key press: a positive Delta moves up, and zero
        ' or negative moves down.
        Dim ko As New System.Windows.Forms.KeyEventArgs(Keys.Up)
        Dim kn As New System.Windows.Forms.KeyEventArgs(Keys.Down)
        If eventArgs.Delta > 0 Then
            HandleEvent_FTtext_KeyDown(aFTtext(Index), ko)
        Else
            HandleEvent_FTtext_KeyDown(aFTtext(Index), kn)
        End If
        ko = Nothing : kn = Nothing

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FDtext_Enter [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FDtext_Enter(ByVal eventSender As Object, eventArgs As EventArgs)
        ' Column 2 is the data column; the T and S boxes select columns 0 and 1.
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' changed to change the seltext/line when clicking on the Data field
        AFPexp_SetCurrField(Index, 2)

    End Sub
    '-----------------------------------------------------------------------------------------------------
    'FDtext_KeyDown [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FDtext_KeyDown(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        ' Dividing KeyData by &H10000 leaves the modifier bits as Shift=1, Control=2, Alt=4;
        ' Alt+F4 is &H40073, giving 4, while Alt+Shift gives 5 and does not match.
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Alt alone with F4 closes the form; the handler has no Exit, so it carries on below.
        If KeyCode = System.Windows.Forms.Keys.F4 And Shift = 4 Then
            Me.Close()
        End If

        ' When the data box is taller than a normal line, its height is converted to twips for the
        ' comparison and keys stay inside that box instead of moving between fields.
        If CInt(VB6.PixelsToTwipsY(aFDtext(Index).Height)) > AFPexp_NormalLineHeight Then Exit Sub 'for overflowing data...

        ' Passing the same row's T box as sender sends the key to the shared navigation handler
        ' for this row.
        HandleEvent_FTtext_KeyDown(aFTtext(Index), eventArgs)
        KeyCode = 0

    End Sub
    Public Sub HandleEvent_FDtext_KeyUp(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Clearing the flag on key release lets the next KeyDown be processed.
        AFPexp_KeyScrolling = False

        If KeyCode = System.Windows.Forms.Keys.Up Or KeyCode = System.Windows.Forms.Keys.Down Then KeyCode = 0
    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FStext_Enter [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FStext_Enter(ByVal eventSender As Object, eventArgs As EventArgs)
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Column 1 is selected for the S box.
        AFPexp_SetCurrField(Index, 1)

    End Sub
    '-----------------------------------------------------------------------------------------------------
    'FStext_KeyDown [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FStext_KeyDown(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Unlike the data box, the S box forwards every key with no height check.
        HandleEvent_FTtext_KeyDown(aFTtext(Index), eventArgs)

    End Sub
    Public Sub HandleEvent_FStext_KeyUp(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        AFPexp_KeyScrolling = False

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FStext_MouseDown [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FStext_MouseDown(ByVal eventSender As Object, eventArgs As System.Windows.Forms.MouseEventArgs)
        ' MouseButtons values divided by &H100000 give Left=1, Right=2, Middle=4; for example,
        ' Right (&H200000) gives 2.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)
        ' Routes the click to the T box of the same row, so a right-click on an S box opens the
        ' same menu.
        HandleEvent_FTtext_MouseDown(aFTtext(Index), eventArgs)

    End Sub
    Public Sub HandleEvent_FTtext_MouseDown(ByVal eventSender As Object, eventArgs As System.Windows.Forms.MouseEventArgs)
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' A right-click moves the selection to this row and keeps the current column, then opens
        ' the field menu with the row's T text; other buttons do nothing here.
        If Button = 2 Then
            AFPexp_SetCurrField(Index, AFPexp_SelColumn)
            AFPexp_ShowRCMenu_Field(aFTtext(Index).Text)
            Button = 0
        End If

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FTtext_KeyUp [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FTtext_KeyUp(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        AFPexp_KeyScrolling = False

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FTtext_KeyDown [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FTtext_KeyDown(ByVal eventSender As Object, eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)


        'skip auto-repeat
        If AFPexp_KeyScrolling Then Exit Sub
        ' The flag is set before any work. Repeated KeyDowns that arrive before a KeyUp, or while
        ' this handler runs, exit at the check above.
        AFPexp_KeyScrolling = True

        If KeyCode = System.Windows.Forms.Keys.Up Then 'UP
            ' Index is replaced by the selected visible line, so Up and Down move from the
            ' selection, not from the box that received the key.
            Index = AFPexp_SelLine
            If Index > 0 Then
                AFPexp_SetCurrField(Index - 1, AFPexp_SelColumn)
            Else
                If AFPexp_TopFieldNum > 0 Then
                    AFPexp_DisplayFields(AFPexp_TopFieldNum - 1)
                    AFPexp_SetCurrField(Index, AFPexp_SelColumn)
                End If
            End If
        End If

        If KeyCode = System.Windows.Forms.Keys.Down Then 'DOWN
            Index = AFPexp_SelLine
            If Index < AFPexp_VisLines - 1 And Index < AFPexp_FileFieldCount - 1 Then
                AFPexp_SetCurrField(Index + 1, AFPexp_SelColumn)
            Else
                If AFPexp_TopFieldNum + AFPexp_VisLines < AFPexp_FileFieldCount Then
                    AFPexp_DisplayFields(AFPexp_TopFieldNum + 1, Val(aFStext(0).Tag) + Val(Mid(aFStext(0).Text, 2)))
                    AFPexp_SetCurrField(Index, AFPexp_SelColumn)
                End If
            End If
        End If


        'used PgUp/PgDn rather than Up/Down if deemed necessary
        Dim LineNo As Integer
        ' Each loop pass scrolls two fields. The loop runs for LineNo 0 to VisLines-3; with
        ' VisLines=10 that is passes 0, 2, 4 and 6, so a page moves at most 8 fields.
        Dim ScrollStep As Integer = 2
        If KeyCode = System.Windows.Forms.Keys.PageUp Then
            For LineNo = 0 To AFPexp_VisLines - 3 Step ScrollStep
                ' The loop stops early if the flag has been cleared during the scroll.
                If Not AFPexp_KeyScrolling Then Exit For
                ' Requiring TopFieldNum>1 keeps TopFieldNum-2 at zero or above; when TopFieldNum
                ' is 1, the window goes straight to 0 and the loop ends.
                If AFPexp_TopFieldNum > 1 Then
                    AFPexp_DisplayFields(AFPexp_TopFieldNum - ScrollStep)
                Else
                    If AFPexp_TopFieldNum > 0 Then AFPexp_DisplayFields(0)
                    Exit For
                End If
            Next LineNo
            ' For PageUp and PageDown, Index is still the row of the sender box, so the selection
            ' stays on that visible line.
            AFPexp_SetCurrField(Index, AFPexp_SelColumn)
            ' DoEvents lets pending messages, such as repaints, run before the flag is cleared at
            ' the end.
            System.Windows.Forms.Application.DoEvents()
        End If
        If KeyCode = System.Windows.Forms.Keys.PageDown Then
            For LineNo = 0 To AFPexp_VisLines - 3 Step ScrollStep
                If Not AFPexp_KeyScrolling Then Exit For
                ' With FileFieldCount=50 and VisLines=10, TopFieldNum=38 steps to 40. Then 50<49
                ' and 50<50 both fail, so the loop stops; TopFieldNum=39 instead jumps to the last
                ' page at 40.
                If AFPexp_TopFieldNum + AFPexp_VisLines < AFPexp_FileFieldCount - 1 Then
                    AFPexp_DisplayFields(AFPexp_TopFieldNum + 2, CInt(Val(aFStext(ScrollStep - 1).Tag) + Val(Mid(aFStext(ScrollStep - 1).Text, 2))))
                Else
                    If AFPexp_TopFieldNum + AFPexp_VisLines < AFPexp_FileFieldCount Then AFPexp_DisplayFields(AFPexp_FileFieldCount - AFPexp_VisLines)
                    Exit For
                End If
            Next LineNo
            AFPexp_SetCurrField(Index, AFPexp_SelColumn)
            System.Windows.Forms.Application.DoEvents()
        End If

        ' Clearing the flag here also lets wheel steps, which have no KeyUp, keep working.
        AFPexp_KeyScrolling = False
    End Sub

    '---------------------------------------
    ' Drag and Drop code
    '---------------------------------------

    Public Sub HandleEvent_FrmMain_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        ' Note - I don't intercept the ModifierKey usage
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Only file lists are accepted, with the Copy effect; any other data shows the no-drop
            ' cursor.
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Public Sub HandleEvent_FrmMain_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        ' Again, I don't intercept modifier bits
        Dim fnames(0) As String
        Dim cnt As Integer = 0

        ' GetData returns the dropped paths as an array, which replaces the one-element array
        ' declared above.
        fnames = e.Data.GetData(DataFormats.FileDrop)
        cnt = fnames.Length

        ' Only the first dropped path is kept in AFPexp_DropFN; any others are ignored.
        AFPexp_DropFN = fnames(0) 'just the First one

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'FTtext_Enter [EVENT]
    '-----------------------------------------------------------------------------------------------------
    Public Sub HandleEvent_FTtext_Enter(ByVal eventSender As Object, eventArgs As EventArgs)
        Dim Index As Short = Val(CType(eventSender, TextBox).Name)

        ' Column 0 is selected for the T box.
        AFPexp_SetCurrField(Index, 0)

    End Sub


    '-----------------------------------------------------------------------------------------------------
    'end main form part 5
    '-----------------------------------------------------------------------------------------------------


End Class
