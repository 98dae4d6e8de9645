''' <summary>
''' An about box that closes on a click, on Escape, or when it loses focus, and paints its own
''' content. Load copies frmMain's icon and, in normal window state, centres the form in its
''' screen's working area before setting the height to 195, so the centring uses the earlier height.
''' Each paint draws a silver-to-alice-blue gradient and then text at fixed offsets. The version
''' string splits the text of 512 into its first character and the rest, giving "Version 5.12". The
''' last line is drawn only when the uppercased user domain name differs from a fixed value.
''' </summary>
Friend Class frmAbout
	Inherits System.Windows.Forms.Form
	
	Private Sub frmAbout_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Click
		Me.Close()
	End Sub
	
	
	Private Sub frmAbout_KeyPress(ByVal eventSender As Object, ByVal eventArgs As KeyPressEventArgs) Handles MyBase.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		
		If KeyAscii = 27 Then
			Me.Close()
		End If
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	
	Private Sub frmAbout_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
		
		
		Me.Icon = frmMain.Icon
		
		If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
			Me.Left = (Screen.FromControl(Me).WorkingArea.Width \ 2) - (Me.Width \ 2)
			Me.Top = (Screen.FromControl(Me).WorkingArea.Height \ 2) - (Me.Height \ 2)
		End If
		Me.Height = 195
		
	End Sub
	
	
	''' <summary>
	''' Losing focus closes the box, so clicking another window dismisses it. A box being disposed
	''' is not closed again: disposing it takes its focus once more.
	''' </summary>
	Private Sub frmAbout_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
		If Not Me.Disposing Then Me.Close()
	End Sub
	
	
	Private Sub frmAbout_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		
		modForms.Control_DrawGradient(Me, e, System.Drawing.Color.Silver, System.Drawing.Color.AliceBlue, True)
		
		Dim myFont As New Font("Tahoma", 32, FontStyle.Bold)
		Dim myString As String = ""
		
		myString = "AFPexplorer"
		modForms.Control_DrawText(Me, e, myFont, myString, Color.Black, 7, 4)
		
		
		myString = "Version " & Mid(Trim(512), 1, 1) & "." & Mid(Trim(512), 2)
		modForms.Control_DrawText(Me, e, myFont, myString, Color.Black, 7, 54)
		
		
		myFont.Dispose()
		myFont = New Font("Tahoma", 12, FontStyle.Bold)
		myString = "Written by Sam Sample"
		modForms.Control_DrawText(Me, e, myFont, myString, Color.Black, 7, 145)
		
		Dim s As String = Environment.UserDomainName().ToString
		If UCase(s) <> "DDC" Then
			myString = "www.sampleapps.example"
			modForms.Control_DrawText(Me, e, myFont, myString, Color.Black, 7, 165)
		End If
		myFont.Dispose()
	End Sub
End Class
