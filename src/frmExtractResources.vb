''' <summary>
''' Lists the open file's resources when the form loads, then passes the chosen names and the form's
''' option settings to AFPexp_ExtractResources. The close button only raises the shared
''' AFPexp_StopExtract flag.
''' </summary>
Friend Class frmExtractResources
    Inherits System.Windows.Forms.Form

    Private Sub frmExtractResources_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        AFPexp_PopulateExtractResources()
    End Sub

    ' The selected resources are extracted, or all of them when none is selected.
    Private Sub btnExtract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExtract.Click
        ' Grows one slot per collected name with ReDim Preserve, so it holds exactly resCount
        ' names.
        Dim resNames(0) As String
        Dim resCount As Integer = 0
        Dim item As ListViewItem
        For Each item In ListView1.Items
            ' With nothing selected every item counts, e.g. three unselected items collect all
            ' three names.
            If item.Selected Or ListView1.SelectedItems.Count = 0 Then
                ReDim Preserve resNames(resCount)
                resNames(resCount) = item.Text
                resCount = resCount + 1
            End If
        Next
        If resCount = 0 Then Exit Sub
        ' The group name goes through trimmed only when its box is checked, otherwise as an empty
        ' string.
        AFPexp_ExtractResources(resNames, resCount, optPrompt.Checked, optResName.Checked, optResNamePlus.Checked, txtExtension.Text, Text1.Text, Me, IIf(chkResGroup.Checked, Trim(txtResGroup.Text), ""))
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        AFPexp_StopExtract = True
    End Sub

End Class
