' Searches the open file forward from the selected field for the first later field whose decoded
' text holds the entered string (PTX and NOP choices) or whose type matches the one chosen in
' Combo2. Check1 works as a push button: checking it runs the whole search, and the handler
' unchecks it again. Combo1 picks the search kind, and its change handler shows only the inputs
' that kind uses. Load fills both lists, Combo2's key handlers give it letter-by-letter
' type-ahead, and a hit is handed to the main window's field display.
Option Strict Off
Option Explicit On
Friend Class frmFind
	Inherits System.Windows.Forms.Form
	
	Private Sub Check1_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check1.CheckStateChanged
		Dim s_match As String
		Dim s_search_e As String
		Dim s_search_a As String
		
		Dim l_searchaddress As Long
		Dim l_foundaddress As Long
		Dim l_bytesread As Integer
		
		Dim AFP As clsAFP
		
		Dim s_text As String
		Dim l_hinx As Integer
		Dim l_findfieldnum As Integer
		Dim buffer_s As String
		Dim buffer_b() As Byte
		Dim l_fieldsize As Integer
		Dim l_length As Integer
		Dim s_find As String
		Dim i_findtype As Short
		Dim l_tempaddr As Long
		
		Dim i_index As Short


        ' Unchecking the box at the end of this handler raises this event again, and this early
        ' exit makes that second call do nothing.
        If Check1.CheckState = System.Windows.Forms.CheckState.Unchecked Then Exit Sub

        s_text = ""
        ReDim buffer_b(0)

        s_match = Text1.Text
        ' When the search ignores case, both the pattern and every decoded text are upper-cased,
        ' so the binary InStr calls then match without regard to case. A text is upper-cased as
        ' ASCII and, read as EBCDIC, as text again in EBCDIC after a NUL.
        If (Check2.CheckState = System.Windows.Forms.CheckState.Unchecked) Then
            s_match = UCase(s_match)
        End If

        s_search_e = AFPexp_ASCIItoEBCDIC(s_match)
        s_search_a = AFPexp_ASCIItoEBCDIC(s_match)

        ' -1 is the "nothing found" marker. FindFieldByType also returns -1 when no further field
        ' of the type exists, which ends each loop below.
        l_foundaddress = -1

        ' The search starts just past the selected field, whose Tag holds its address and whose
        ' Text holds its size. A Tag of 1000 and a Text of 20 start the search at 1020.
        l_searchaddress = Val(frmMain.aFStext(AFPexp_SelLine).Tag)
        l_fieldsize = Val(frmMain.aFStext(AFPexp_SelLine).Text)
        l_searchaddress = l_searchaddress + l_fieldsize

        AFP = New clsAFP

        l_bytesread = 0

        ' The branch is chosen by Combo1's displayed text, so these case labels must match the
        ' strings added in frmFind_Load exactly.
        Select Case Combo1.Text

            Case "Find PTX Text"
                ' Each pass finds the next field of the type, decodes its text and tests it. On a
                ' miss the start moves past that field, and the loop ends on a hit or when no
                ' further field is found.
                Do
                    l_tempaddr = AFP.AFPfile_FindFieldByType(AFPexp_FileName, &HD3EE9B, l_searchaddress, AFPexp_FileNumber, 0, False)
                    If l_tempaddr <> -1 Then
                        '   read the data in to the buffer
                        AFP.AFPfile_ReadFieldData_Segmented(AFPexp_FileName, l_searchaddress, buffer_b, l_length, 0, l_bytesread, AFPexp_FileNumber)
                        '   decode the text
                        AFP.AFP_GetPTXinfo_Text_String(buffer_b, l_length, s_text, False)
                        If (Check2.CheckState = System.Windows.Forms.CheckState.Unchecked) Then
                            s_text = UCase(s_text) & vbNullChar & AFPexp_ASCIItoEBCDIC(UCase(AFPexp_EBCDICtoASCII(s_text)))
                        End If
                        If InStr(1, s_text, s_match, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        If InStr(1, s_text, s_search_e, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        If InStr(1, s_text, s_search_a, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        ' The byte count from the segmented read sets how far the next search
                        ' jumps from this field.
                        l_searchaddress = l_tempaddr + l_bytesread
                    End If
                    If l_tempaddr = -1 Then
                        Exit Do
                    End If
                Loop

            Case "Find NOP Text"
                '   a NOP may contain a COPYRIGHT statement
                '   or even some of the AMS flags
                Do
                    l_tempaddr = AFP.AFPfile_FindFieldByType(AFPexp_FileName, &HD3EEEE, l_searchaddress, AFPexp_FileNumber, 0, False)
                    If l_tempaddr <> -1 Then
                        '   read the data in to the buffer
                        AFP.AFPfile_ReadField(AFPexp_FileName, l_tempaddr, 0, l_length, AFPexp_FileNumber, False)
                        ' The buffer is sized to the field length returned by AFPfile_ReadField
                        ' before the raw bytes are copied into it.
                        ReDim buffer_b(l_length - 1)
                        FileNum_Binary_GetBytes(AFPexp_FileNumber, l_tempaddr, -1, buffer_b)
                        '   decode the text
                        AFP.AFP_GetNOPinfo_Bytes(buffer_b, l_length, s_text)
                        If (Check2.CheckState = System.Windows.Forms.CheckState.Unchecked) Then
                            s_text = UCase(s_text) & vbNullChar & AFPexp_ASCIItoEBCDIC(UCase(AFPexp_EBCDICtoASCII(s_text)))
                        End If
                        If InStr(1, s_text, s_match, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        If InStr(1, s_text, s_search_e, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        If InStr(1, s_text, s_search_a, CompareMethod.Binary) Then
                            l_foundaddress = l_tempaddr
                            Exit Do
                        End If
                        ' The next search starts after the whole field just tested, so it cannot
                        ' return that field again.
                        l_searchaddress = l_tempaddr + l_length
                    End If
                    If l_tempaddr = -1 Then
                        Exit Do
                    End If
                Loop

            Case "Find Field by Field Data (hex)"

            Case "Find Field by Field Type"
                ' Each Combo2 entry ends with its decimal type number after 100 spaces. The
                ' largest number added in Load has 8 digits, so the last 15 characters are only
                ' padding plus the number, and Trim then Val recover it.
                l_findfieldnum = Val(Trim(Strings.Right(Combo2.Text, 15)))
                ' This is a single lookup that returns the first field of the chosen type after
                ' the start address, or -1.
                l_foundaddress = AFP.AFPfile_FindFieldByType(AFPexp_FileName, l_findfieldnum, l_searchaddress, AFPexp_FileNumber, 0, False)

            Case Else
                MsgBox("Unknown search type")

        End Select

        '   display the found field
        If l_foundaddress = -1 Then
            MsgBox("Search complete.")
        Else
            ' The found address is turned into a field number so the main window can list fields
            ' from there and select it. DoEvents lets that window repaint before Activate brings
            ' this form back to the front for another search.
            l_findfieldnum = AFPexp_FindFieldNumber(l_foundaddress)
            AFPexp_DisplayFields(l_findfieldnum, -1)
            AFPexp_SetCurrField(0, AFPexp_SelColumn)
            System.Windows.Forms.Application.DoEvents()
            Me.Activate()
        End If

        Check1.CheckState = System.Windows.Forms.CheckState.Unchecked

        AFP = Nothing

    End Sub
	
	Private Sub Combo1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.SelectedIndexChanged
		Select Case Combo1.Text
			Case "Find PTX Text"
				Text1.Visible = True
				Check2.Visible = True
				Combo2.Visible = False
			Case "Find NOP Text"
				Text1.Visible = True
				Check2.Visible = True
				Combo2.Visible = False
			Case "Find Field by Field Data (hex)"
				Text1.Visible = True
				Check2.Visible = False
				Combo2.Visible = False
			Case "Find Field by Field Type"
				Text1.Visible = False
				Check2.Visible = False
				Combo2.Visible = True
			Case Else
				MsgBox("Unknown search type")
		End Select
		
	End Sub
	
	Private Sub frmFind_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		' Escape (27) closes the form.
		If KeyAscii = 27 Then
			Me.Close()
		End If
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	Private Sub frmFind_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim i As Integer
		Dim s_name As String
		Dim s_description As String
		
		
		Me.Icon = frmMain.Icon
		
		' The form is centred in the working area of its screen, and only when it is neither
		' minimized nor maximized.
		If (Me.WindowState = System.Windows.Forms.FormWindowState.Normal) Then
			Me.Left = (System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Width \ 2) - (Me.Width \ 2)
			Me.Top = (System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Height \ 2) - (Me.Height \ 2)
		End If

        Combo1.Items.Clear()
        Combo1.Items.Add("Find PTX Text")
        Combo1.Items.Add("Find NOP Text")
        Combo1.Items.Add("Find Field by Field Type")
        Combo1.SelectedIndex = 0

        ' Combo2 is filled only once. When it already has entries, the rest of Load is skipped,
        ' including focusing Text1.
        If Combo2.Items.Count > 1 Then
            Exit Sub
        End If
		
		Combo2.BeginUpdate()
		Combo2.Items.Clear()
		s_name = ""
		s_description = ""
		
		' Every type number from &HD30000 through &HD40000 inclusive is looked up, and only those
		' with a name or description get an entry. BeginUpdate and EndUpdate stop the list from
		' redrawing on each add.
		For i = &HD30000 To &HD40000
			AFPexp_GetFieldExplanation(i, "", s_name, s_description, 0, 0)
			If s_name <> "" Or s_description <> "" Then
				' The padding pushes the number out of view to the right, while the search still
				' reads it back from the end of the entry.
				Combo2.Items.Add(s_name & "   (" & s_description & ")" & Space(100) & i)
			End If
		Next i
		Combo2.EndUpdate()
		
		Text1.Focus()
		
	End Sub
	
	Private Sub Text1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Text1.TextChanged
		
	End Sub
	
	Private Sub Combo2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Combo2.GotFocus
		' The typed prefix is cleared each time the list gets focus, so type-ahead starts fresh.
		Combo2.Tag = ""
	End Sub
	
	Private Sub Combo2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Combo2.KeyUp
		Dim s_key As String
		Dim s_tmp As String
		Dim s_tag As String
		
		Dim i As Integer
		
		' Tag holds the letters typed so far. A letter key appends its name ("A" to "Z"), and any
		' other key clears the prefix.
		s_tag = ""
		If Not IsNothing(Combo2.Tag) Then
			s_tag = Combo2.Tag.ToString
		End If
		
		s_tmp = ""
		Select Case e.KeyCode
			Case System.Windows.Forms.Keys.A To System.Windows.Forms.Keys.Z
				s_tmp = e.KeyCode.ToString
				s_tag = s_tag & s_tmp
			Case Else
				s_tag = ""
		End Select
		
        ' FindString selects the first entry that starts with the prefix, ignoring case. With no
        ' match, the selection is cleared and the prefix restarts from the last letter alone, so
        ' typing B, E, X with no "BEX" entry leaves "X" for the next key.
        i = -1
		If s_tag <> "" Then
			i = Combo2.FindString(s_tag)
			Combo2.SelectedIndex = i
			If i = -1 Then s_tag = s_tmp
		End If
		
		Combo2.Tag = s_tag
		
	End Sub
	
	Private Sub Combo2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Combo2.SelectedIndexChanged
		
	End Sub
	
	Private Sub Check1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Check1.CheckedChanged
		
	End Sub
End Class
