Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Public WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp_Sep1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuHelp_About As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
End Class
