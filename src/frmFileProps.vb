''' <summary>
''' Fills the text box with the open file's name, folder, type, size, modification time and field,
''' page and document counts from the shared AFPexp_ state.
''' </summary>
Friend Class frmFileProps
    Inherits System.Windows.Forms.Form

    Private Sub frmFileProps_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' An empty file name stands for no open file and skips every other line.
        If AFPexp_FileName = "" Then
            Text1.Text = "No file is open."
            Exit Sub
        End If
        ' The counts use thousands separators, e.g. 1234567 shows as 1,234,567.
        Text1.Text = "File:  " & AFPexp_FileTitle & vbCrLf &
            "Folder:  " & AFPexp_FilePath & vbCrLf &
            "Type:  " & AFPexp_FileTypeString & IIf(AFPexp_FileIsReadOnly, "  (read-only)", "") & vbCrLf &
            "Size:  " & Format(AFPexp_FileSize, "###,###,##0") & " bytes" & vbCrLf &
            "Modified:  " & AFPexp_GetFileModifiedDateTime(AFPexp_FileName) & vbCrLf &
            "Fields:  " & Format(AFPexp_FileFieldCount, "###,###,##0") & vbCrLf &
            "Pages:  " & Format(AFPexp_FilePageCount, "###,###,##0") & vbCrLf &
            "Documents:  " & Format(AFPexp_FileDocumentCount, "###,###,##0")
    End Sub

End Class
