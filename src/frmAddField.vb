' Appends an empty field of a chosen type to the loaded AFP file, then reloads the file. On load
' the combo lists every type in a numeric range that AFPexp_GetFieldExplanation names or explains.
' Each entry is padded so the type number sits at its end, where the click handler reads it back
' from the last 15 characters.
Imports AFPexplorer.modAFPexplorer
Imports AFPexplorer.modAFPexplorer.modAFP
Imports AFPexplorer.modFileAPI

Public Class frmAddField
	Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
		
		'Add a field to the end of the loaded AFPtext object.
		'This function adds X5A's and CrLF's as directed.
		Dim rec_start As Long
		Dim field_type As Integer, field_bytes As Integer
		Dim add_x5A As Boolean, add_crlf As Boolean
		Dim InputFile As String
		Dim TempFile As String
		
		rec_start = Val(frmMain.aFStext(AFPexp_SelLine).Tag)
		field_type = Val(Trim(Microsoft.VisualBasic.Right(Combo1.Text, 15)))
		field_bytes = Val(TextBox1.Text)
		
		add_x5A = CheckBox1.Checked
		add_crlf = CheckBox2.Checked
		
		InputFile = AFPexp_FileName
		TempFile = TempFile_GetTempFile
		
		If AFPfile_AddEmptyField(AFPexp_FileName, rec_start, field_type, field_bytes, add_x5A, add_crlf, TempFile) = True Then
			' The file is closed first so it can be deleted, and it is deleted before the move
			' because File.Move fails when the target exists.
			AFPexp_CloseFile()
			IO.File.Delete(InputFile)
			IO.File.Move(TempFile, InputFile)
			AFPexp_OpenFile(InputFile)
		Else
			'  Nothing to report
		End If

		
	End Sub
	
	Private Sub frmAddField_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		
		' More than one item means the list was built on an earlier load.
		If Me.Combo1.Items.Count > 1 Then Exit Sub
		
		Me.Combo1.Items.Clear()
		
		Dim field_type As Integer
		Dim field_name As String = ""
		Dim field_explan As String = ""
		
		Me.Combo1.BeginUpdate()
		For field_type = 13828096 To 13893632
			AFPexp_GetFieldExplanation(field_type, "", field_name, field_explan, 0, 0)
			If field_name <> "" Or field_explan <> "" Then
				Me.Combo1.Items.Add(field_name & "   (" & field_explan & ")" & Space(100) & field_type)
			End If
		Next
		Me.Combo1.EndUpdate()
		
	End Sub
	
End Class
