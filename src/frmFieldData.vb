' Shows the bytes of one range of an open file in a grid and lets the user change how they are
' shown, pick a font, set the row length, copy selected cells, jump to an offset and overwrite
' single bytes. The View menu items act as a radio group: each handler clears the others, adjusts
' column widths if needed, and calls HEXvwr_DisplayLines(HEXvwr_RangeStart) to rebuild the grid
' from the shared HEXvwr_ state. Column widths are taken from the hidden invisLabel after its text
' is set to a sample string of zeros. Edits are written straight to the file through
' AFPexp_FileNumber and then mirrored in the clicked cell. Positions passed to the file write are
' one greater than the offsets shown to the user.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class frmFieldData
	Inherits System.Windows.Forms.Form
	
	Private Sub frmFieldData_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
 
	End Sub
	
	Private Sub frmFieldData_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		
	End Sub
	
	''' <summary>
	''' Already checked means nothing to do, so no redraw happens. Only binary view uses wider
	''' columns, so widths go back to three characters only when leaving binary.
	''' </summary>
	Public Sub mnuView_ASCII_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ASCII.Click
		If mnuView_ASCII.Checked Then Exit Sub
		If mnuView_Binary.Checked Then
			invisLabel.Text = "000"
			Dim N As Integer
			For N = 0 To (DataGridView1.Columns.Count - 1)
				DataGridView1.Columns.Item(N).Width = invisLabel.Width
			Next 
		End If
		mnuView_Hex.Checked = False
		mnuView_ASCII.Checked = True
		mnuView_EBCDIC.Checked = False
		mnuView_Binary.Checked = False
        mnuView_ByteValues.Checked = False
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub
	
	''' <summary>
	''' Binary cells hold eight digits, so every column is widened to the label's width for nine
	''' zeros before the redraw.
	''' </summary>
	Public Sub mnuView_Binary_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Binary.Click
		If mnuView_Binary.Checked Then Exit Sub
		invisLabel.Text = "000000000"
		Dim N As Integer
		For N = 0 To (DataGridView1.Columns.Count - 1)
			DataGridView1.Columns.Item(N).Width = invisLabel.Width
		Next 
		mnuView_Hex.Checked = False
		mnuView_ASCII.Checked = False
		mnuView_EBCDIC.Checked = False
        mnuView_Binary.Checked = True
        mnuView_ByteValues.Checked = False
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub

    ''' <summary>
    ''' Byte values reach three digits (255), so columns are sized to four zeros. Switching from
    ''' here to ASCII, EBCDIC or hex does not reset the width, because those handlers only check for
    ''' binary.
    ''' </summary>
    Public Sub mnuView_ByteValues_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ByteValues.Click
        If mnuView_ByteValues.Checked Then Exit Sub
        invisLabel.Text = "0000"
        Dim N As Integer
        For N = 0 To (DataGridView1.Columns.Count - 1)
            DataGridView1.Columns.Item(N).Width = invisLabel.Width
        Next
        mnuView_Hex.Checked = False
        mnuView_ASCII.Checked = False
        mnuView_EBCDIC.Checked = False
        mnuView_Binary.Checked = False
        mnuView_ByteValues.Checked = True
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
    End Sub

    ''' <summary>
    ''' Name and size are taken from the hidden label before the font dialog opens, and a False
    ''' result from the dialog leaves everything unchanged.
    ''' </summary>
    Public Sub mnuView_ChooseFont_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ChooseFont.Click
		Dim okClicked As Boolean
		Dim nFontSizePts As Double
		Dim sFontName, sNewFontFace As String
		Dim bIsBold, bIsItalic, bIsStrikeout, bIsUnderline As Boolean
		Dim lFontColor As Integer
		
		sFontName = invisLabel.Font.Name
		nFontSizePts = invisLabel.Font.SizeInPoints
				
		okClicked = CmDlgDLL_ShowFont(Me, sFontName, nFontSizePts, bIsBold, bIsItalic, bIsUnderline, bIsStrikeout, lFontColor, True)
		If okClicked = False Then Exit Sub
		
		' Decode the choices
		Dim myfontstyle As FontStyle = CType(0, FontStyle)
		' Only bold and italic go into the new style; the underline, strikeout and colour values
		' the dialog returns are not applied.
		If bIsBold Then myfontstyle = myfontstyle Or FontStyle.Bold
		If bIsItalic Then myfontstyle = myfontstyle Or FontStyle.Italic
		' Only the hidden label's font is replaced here; the grid is then rebuilt from the current
		' range start.
		invisLabel.Font = New System.Drawing.Font(sFontName, CSng(nFontSizePts), myfontstyle)
		
		' Redraw the window
		HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub
	
	Public Sub mnuView_EBCDIC_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_EBCDIC.Click
		If mnuView_EBCDIC.Checked Then Exit Sub
		If mnuView_Binary.Checked Then
			invisLabel.Text = "000"
			Dim N As Integer
			For N = 0 To (DataGridView1.Columns.Count - 1)
				DataGridView1.Columns.Item(N).Width = invisLabel.Width
			Next 
		End If
		mnuView_Hex.Checked = False
		mnuView_ASCII.Checked = False
		mnuView_EBCDIC.Checked = True
		mnuView_Binary.Checked = False
        mnuView_ByteValues.Checked = False
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub
	
	Public Sub mnuView_Hex_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Hex.Click
		If mnuView_Hex.Checked Then Exit Sub
		Dim selectedCells As DataGridViewSelectedCellCollection = DataGridView1.SelectedCells
		If mnuView_Binary.Checked Then
			invisLabel.Text = "000"
			Dim N As Integer
			For N = 0 To (DataGridView1.Columns.Count - 1)
				DataGridView1.Columns.Item(N).Width = invisLabel.Width
			Next 
		End If
		mnuView_Hex.Checked = True
		mnuView_ASCII.Checked = False
		mnuView_EBCDIC.Checked = False
		mnuView_Binary.Checked = False
        mnuView_ByteValues.Checked = False
        HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub
	
	Public Sub mnuView_RowLength_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_RowLength.Click
		Dim newRowLength As Integer
		Dim strMsg As String
		Dim lngOldStart As Integer
		
		' Cancel returns an empty string and Val gives 0 for it and for non-numeric text, so both
		' fail the range check below. With Option Strict Off a decimal answer is rounded on
		' assignment, so "20.7" becomes 21.
		newRowLength = Val(InputBox("Enter a new value for the number of bytes to display on one row (1 to 128, default = 16)"))
		If newRowLength < 1 Or newRowLength > 128 Then
			' User clicked 'Cancel' or entered an invalid value, Don't change anything
			Exit Sub
		End If
		
		' Save current position
		lngOldStart = HEXvwr_LineLength
		
		' The range start is kept, so the redraw shows the same bytes wrapped at the new width.
		HEXvwr_LineLength = newRowLength
		' Process the new value of Row Length
		
		' Force form to redraw itself
		HEXvwr_DisplayLines(HEXvwr_RangeStart)
	End Sub
	
	''' <summary>
	''' The form is centred only when not maximised or minimised, using the working area of the
	''' screen it is on.
	''' </summary>
	Private Sub frmFieldData_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Me.Icon = frmMain.Icon
        If Me.WindowState = FormWindowState.Normal Then
            Me.Left = (Screen.FromControl(Me).WorkingArea.Width \ 2) - (Me.Width \ 2)
            Me.Top = (Screen.FromControl(Me).WorkingArea.Height \ 2) - (Me.Height \ 2)
        End If

        ' The shown offset is zero-based, one less than HEXvwr_RangeStart.
        Label2.Text = "Double-Click on a byte to edit the value.  Offset = " & CStr(HEXvwr_RangeStart - 1)

    End Sub

    ''' <summary>
    ''' Cells are scanned row by row and left to right, so the clipboard text follows byte order,
    ''' not the order in which cells were selected.
    ''' </summary>
    Private Sub mnuContents_Copy_Click(sender As Object, e As EventArgs) Handles mnuContents_Copy.Click
        Dim RowCount As Integer
        Dim ColCount As Integer
        Dim ByteOffset As Integer
        Dim cellValue As String
        Dim CopyString As String

        CopyString = ""

        ' Concatenate the selected values into a string
        For RowCount = 0 To (HEXvwr_RangeLineCount - 1)
            For ColCount = 0 To (HEXvwr_LineLength - 1)
                If DataGridView1(ColCount, RowCount).Selected Then
                    ' The position is counted from the range start. With 16 bytes per row and a
                    ' 20-byte range, row 1 column 3 is byte 19 and is copied, while row 1 column 4
                    ' would be byte 20 and is skipped as padding past the end.
                    ByteOffset = (RowCount * HEXvwr_LineLength) + (ColCount)
                    If ByteOffset <= (HEXvwr_RangeSize - 1) Then
                        cellValue = DataGridView1(ColCount, RowCount).Value.ToString
                        CopyString = CopyString & cellValue & " "
                    End If
                End If
            Next
        Next

        ' Trim extra trailing space character
        If CopyString <> "" Then
            ' Values are joined by single spaces; the last one is dropped, and nothing goes to the
            ' clipboard when no cell is selected.
            CopyString = Strings.Left(CopyString, Len(CopyString) - 1)
            Clipboard.SetText(CopyString)
        End If
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs)

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub
    ''' <summary>
    ''' Exactly one View item is checked at a time, so only one of the per-mode blocks below runs.
    ''' Cancel or an empty answer in any mode exits without writing.
    ''' </summary>
    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        ' Modify a byte
        Dim lngCurrentOffset As Long
        Dim strCurrentValue As String
        Dim strNewValue As String
        Dim lngNewValue As Integer
        Dim bytNewValue As Byte

        ' The read-only flag blocks every edit before any prompt appears.
        If AFPexp_FileIsReadOnly Then
            MsgBox("Cannot edit field data - File is READ ONLY.", vbExclamation, "Cannot Edit")
            Exit Sub
        End If

        ' Get the value of the cell that was clicked on.
        lngCurrentOffset = HEXvwr_RangeStart + (e.RowIndex * DataGridView1.Columns.Count) + e.ColumnIndex
        ' With a range start of 101, 16 columns, row 2 and column 5, the position is 101 + 32 + 5
        ' = 138, shown as offset 137. A 40-byte range ends at 140, so this click is accepted,
        ' while padding cells past the end are ignored. The row width used here is the grid's
        ' column count.
        If lngCurrentOffset > (HEXvwr_RangeStart + (HEXvwr_RangeSize) - 1) Then
            Exit Sub
        End If
        strCurrentValue = DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value.ToString
        strNewValue = ""

        ' Get a new value from the user
        If mnuView_Hex.Checked Then
            strNewValue = InputBox("Enter a new HEX value (00-FF) for this byte.  (offset " & CStr(lngCurrentOffset - 1) & ")" & vbNewLine & vbNewLine & _
                "Warning:  If you do not know what you are doing, you will probably corrupt your AFP file!", "Modify Byte", strCurrentValue)
            ' Input is trimmed and upper-cased before it is compared with the cell text, so "  ff
            ' " counts as FF.
            strNewValue = Trim(UCase(strNewValue))
            If strNewValue = "" Then Exit Sub

            If Len(strNewValue) = 2 Then ' Valid length
                If strNewValue <> strCurrentValue Then ' New value is different
                    ' Two characters are required and an unchanged value is skipped, so the file
                    ' is written only when a different valid hex pair is entered.
                    If AFPexp_IsStringHex(strNewValue) Then  ' Valid HEX value
                        lngNewValue = AFPexp_ConvertHexToLong(strNewValue)
                        bytNewValue = CByte(lngNewValue)
                        FileNum_Binary_PutByte(AFPexp_FileNumber, lngCurrentOffset, bytNewValue)
                        ' Update the DataGridView value
                        DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value = strNewValue
                    Else
                        MsgBox("Invalid HEX Data.  No Changes Made.", vbOKOnly + vbCritical, "Error")
                    End If
                End If
            Else
                MsgBox("Invalid Length (must be two characters).  No Changes Made.", vbOKOnly + vbCritical, "Error")
            End If
        End If

        If mnuView_Binary.Checked Then
            strNewValue = InputBox("Enter a new BINARY value for this byte.  (offset " & CStr(lngCurrentOffset - 1) & ")" & vbNewLine & vbNewLine & _
                "Warning:  If you do not know what you are doing, you will probably corrupt your AFP file!", "Modify Byte", strCurrentValue)
            strNewValue = Trim(UCase(strNewValue))
            If strNewValue = "" Then Exit Sub

            ' All eight bits must be given; a shorter form such as "101" is rejected instead of
            ' being padded.
            If Len(strNewValue) = 8 Then ' Valid length
                If strNewValue <> strCurrentValue Then ' New value is different
                    If AFPexp_IsStringBinary(strNewValue) Then  ' Valid BINARY value
                        lngNewValue = AFPexp_ConvertBinToLong(strNewValue, False)
                        bytNewValue = CByte(lngNewValue)
                        FileNum_Binary_PutByte(AFPexp_FileNumber, lngCurrentOffset, bytNewValue)
                        ' Update the DataGridView value
                        DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value = strNewValue
                    Else
                        MsgBox("Invalid BINARY Data.  No Changes Made.", vbOKOnly + vbCritical, "Error")
                    End If
                End If
            Else
                MsgBox("Invalid Length (must be eight bits).  No Changes Made.", vbOKOnly + vbCritical, "Error")
            End If
        End If

        If mnuView_ASCII.Checked Then
            strNewValue = InputBox("Enter a new ASCII value for this byte.  (offset " & CStr(lngCurrentOffset - 1) & ")" & vbNewLine & vbNewLine & _
                "Warning:  If you do not know what you are doing, you will probably corrupt your AFP file!", "Modify Byte", strCurrentValue)
            ' ASCII input is neither trimmed nor upper-cased, so a single space or a lower-case
            ' letter is a valid new byte.
            If strNewValue = "" Then Exit Sub

            If Len(strNewValue) = 1 Then ' Valid length
                If strNewValue <> strCurrentValue Then ' New value is different
                    ' Any printable character is considered valid for ASCII
                    bytNewValue = CByte(Asc(Strings.Left(strNewValue, 1)))
                    FileNum_Binary_PutByte(AFPexp_FileNumber, lngCurrentOffset, bytNewValue)
                    ' Update the DataGridView value
                    DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value = strNewValue
                End If
            Else
                MsgBox("Invalid Length (must be one character).  No Changes Made.", vbOKOnly + vbCritical, "Error")
            End If
        End If

        If mnuView_EBCDIC.Checked Then
            strNewValue = InputBox("Enter a new EBCDIC value for this byte.  (offset " & CStr(lngCurrentOffset - 1) & ")" & vbNewLine & vbNewLine & _
                "Warning:  If you do not know what you are doing, you will probably corrupt your AFP file!", "Modify Byte", strCurrentValue)
            If strNewValue = "" Then Exit Sub

            If Len(strNewValue) = 1 Then ' Valid length
                If strNewValue <> strCurrentValue Then ' New value is different
                    ' Any printable character is considered valid for EBCDIC
                    Dim strEBCDIC As String
                    ' The typed character is translated to its EBCDIC code before writing, but the
                    ' cell keeps the character as typed.
                    strEBCDIC = AFPexp_ASCIItoEBCDIC(strNewValue)
                    bytNewValue = CByte(Asc(Strings.Left(strEBCDIC, 1)))
                    FileNum_Binary_PutByte(AFPexp_FileNumber, lngCurrentOffset, bytNewValue)
                    ' Update the DataGridView value
                    DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value = strNewValue
                End If
            Else
                MsgBox("Invalid Length (must be one character).  No Changes Made.", vbOKOnly + vbCritical, "Error")
            End If
        End If

        If mnuView_ByteValues.Checked Then
            strNewValue = InputBox("Enter a new BYTE value (0-255) for this byte.  (offset " & CStr(lngCurrentOffset - 1) & ")" & vbNewLine & vbNewLine & _
                "Warning:  If you do not know what you are doing, you will probably corrupt your AFP file!", "Modify Byte", strCurrentValue)
            strNewValue = Trim(UCase(strNewValue))
            If strNewValue = "" Then Exit Sub

            ' The range is tested before the integer check, so "300" gets the out-of-range message
            ' and "12.5" gets the invalid-data message.
            If Val(strNewValue) >= 0 And Val(strNewValue) <= 255 Then ' Valid byte value
                If AFPexp_IsStringInteger(strNewValue) Then  ' Valid data
                    ' The comparison is on text, so "007" differs from "7" and is written, even
                    ' though both give the same byte.
                    If strNewValue <> strCurrentValue Then ' New value is different
                        bytNewValue = CByte(Val(strNewValue))
                        FileNum_Binary_PutByte(AFPexp_FileNumber, lngCurrentOffset, bytNewValue)
                        ' Update the DataGridView value
                        DataGridView1.Item(e.ColumnIndex, e.RowIndex).Value = strNewValue
                    End If
                Else
                    MsgBox("Invalid BYTE Data.  No Changes Made.", vbOKOnly + vbCritical, "Error")
                End If
            Else
                MsgBox("Out-of-range byte value (must be between 0 and 255).  No Changes Made.", vbOKOnly + vbCritical, "Error")
            End If
        End If

    End Sub

    ''' <summary>
    ''' The entered offset is zero-based, like the one shown in the label, and only moves the grid's
    ''' current cell inside the range on display.
    ''' </summary>
    Private Sub GoToOffsetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GoToOffsetToolStripMenuItem.Click
        Dim lngNewOffset As Long
        Dim lngOldOffset As Long
        Dim lngBytesToNew As Long
        Dim intBytesToNew As Integer
        Dim intNewRow As Integer
        Dim intNewColumn As Integer
        Dim strNewOffset As String

        strNewOffset = InputBox("Enter an offset to go to:", "")
        If strNewOffset = "" Then Exit Sub

        lngOldOffset = HEXvwr_RangeStart - 1
        lngNewOffset = Val(strNewOffset)
        lngBytesToNew = lngNewOffset - lngOldOffset
        intBytesToNew = CInt(lngBytesToNew)
        ' Offsets before the first shown byte, including non-numeric input that Val turns into 0,
        ' are ignored without a message.
        If lngBytesToNew < 0 Then
            Exit Sub
        End If

        If intBytesToNew >= HEXvwr_RangeSize Then
            MsgBox("Offset is outside of the current field.")
            Exit Sub
        End If

        ' Row and column come from dividing by the grid's column count. With the first byte at
        ' offset 100, entering 137 on 16 columns gives 37 bytes, so column 5 and row 2.
        intNewColumn = intBytesToNew Mod DataGridView1.ColumnCount
        intNewRow = (intBytesToNew - intNewColumn) \ DataGridView1.ColumnCount
        DataGridView1.CurrentCell = DataGridView1.Item(intNewColumn, intNewRow)
    End Sub
End Class
