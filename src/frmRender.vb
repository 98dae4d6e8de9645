''' <summary>
''' Puts the file title, render offset and scaled DPI in the window title.
''' </summary>
Friend Class frmRender
    Inherits System.Windows.Forms.Form

    Private Sub frmRender_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Offset 1 shows as 0.
        Me.Text = "Render - " & AFPexp_FileTitle & "  (offset " & CStr(AFPexp_RenderOffset - 1) & ", " & CStr(AFPexp_RenderScaledDPIx) & " dpi)"
    End Sub

End Class
