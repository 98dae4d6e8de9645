''' <summary>
''' Fills in a default output name and page range from the open file, checks the range and writes
''' the file as text through AFPexp_SaveAsText.
''' </summary>
Friend Class frmSaveAs
    Inherits System.Windows.Forms.Form

    Private Sub frmSaveAs_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Text1.Text = AFPexp_FileName & ".TXT"
        ' A file with no pages gets start 0, the whole-file choice.
        txtStartPage.Text = IIf(AFPexp_FilePageCount > 0, "1", "0")
        txtEndPage.Text = CStr(AFPexp_FilePageCount)
        chkEbcdic.Checked = frmMain.mnuView_Ebcdic.Checked
    End Sub

    ' Start page 0 saves the whole file; otherwise the pages from the start page to the end page.
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' Val reads a leading number, so empty or non-numeric input gives 0 and saves the whole
        ' file.
        Dim startPage As Integer = CInt(Val(txtStartPage.Text))
        Dim endPage As Integer = CInt(Val(txtEndPage.Text))
        Dim noFieldTypes(0) As Integer
        If AFPexp_FileName = "" Or Trim(Text1.Text) = "" Then Exit Sub
        ' The end page is checked only when start is above 0; e.g. with 10 pages, start 3 and end
        ' 2 is refused.
        If startPage < 0 Or startPage > AFPexp_FilePageCount Or (startPage > 0 And (endPage < startPage Or endPage > AFPexp_FilePageCount)) Then
            MsgBox("Enter pages between 1 and " & CStr(AFPexp_FilePageCount) & ", or 0 for the whole file.", MsgBoxStyle.Exclamation, "Save As")
            Exit Sub
        End If
        If AFPexp_SaveAsText(Trim(Text1.Text), startPage, endPage, chkResources.Checked, chkEbcdic.Checked, noFieldTypes, 0) Then
            ' The form closes only after a successful write and reports OK to its caller.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Unable to write '" & Trim(Text1.Text) & "'.", MsgBoxStyle.Exclamation, "Save As")
        End If
    End Sub

End Class
